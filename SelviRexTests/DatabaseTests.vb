Imports SelviRex.Modules.Database

Public Class DatabaseTests

    <Fact>
    Public Sub MSSQLServer_ReadsAScalarValueThroughTheStandIn_AndLogsAFailedStatement()
        Using oStore As New TestStore()
            Dim oSql = oStore.Combine("seed.sql")
            File.WriteAllText(oSql, "CREATE TABLE [T] ([NAME] TEXT, [VALUE] TEXT, [N] INTEGER); INSERT INTO [T] VALUES ('a', 'first', 1), ('b', 'second', 2);")
            Using oServer As New TestSqlServer(oStore, TestSqlServer.FreePort(), oSql)
                ' A timeout of 10 seconds bounds the first connection. DBInitialized turns True
                ' only when that Open succeeds.
                Dim oDatabase As New MSSQLServer(oStore.LogConfig, oServer.ConnectionString, 10)
                Assert.True(oDatabase.DBInitialized)
                Assert.Equal("second", oDatabase.GetScalarValue("SELECT [VALUE] FROM [T] WHERE NAME = 'b'", 10))
                ' The maximum is expected as the Long 2L, because Assert.Equal on a boxed Long
                ' would not match an Integer 2.
                Assert.Equal(2L, oDatabase.GetScalarValue("SELECT MAX([N]) FROM [T]", 10))
                ' A query with no row makes ExecuteScalar return Nothing. A failing query is
                ' caught, logged with the exception text, and also yields Nothing.
                Assert.Null(oDatabase.GetScalarValue("SELECT [VALUE] FROM [T] WHERE NAME = 'z'", 10))

                Assert.Null(oDatabase.GetScalarValue("SELECT [VALUE] FROM [MISSING]", 10))
                NLog.LogManager.Flush()
                Assert.Contains("no such table: MISSING", File.ReadAllText(oStore.Combine("log", "Tests.log")))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub MSSQLServer_IsNotInitialized_WhenNothingListens()
        Using oStore As New TestStore()
            ' Nothing listens on the free port, so Open fails inside the constructor's Try and
            ' DBInitialized stays False; no exception reaches the test.
            Assert.False(New MSSQLServer(oStore.LogConfig, TestSqlServer.ConnectionStringFor(TestSqlServer.FreePort()), 5).DBInitialized)
        End Using
    End Sub

End Class
