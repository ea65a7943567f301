-- The regular expressions of the indexer functions. WIDigConsoleApp reads the REGEX of
-- FUNCTION_NAME 'WM-INDEXER-INDEX_GROUP'; its third group is the index value.
CREATE TABLE [TBDD_FUNCTION_REGEX] (
    [FUNCTION_NAME] NVARCHAR(100) NOT NULL PRIMARY KEY,
    [REGEX] NVARCHAR(1000) NOT NULL
);
INSERT INTO [TBDD_FUNCTION_REGEX] VALUES ('WM-INDEXER-INDEX_GROUP', '^(([^=]+)=)(.*)$');
