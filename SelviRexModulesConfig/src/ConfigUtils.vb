' Moves the contents of an old configuration directory into a new one, keeping a backup in a
' "Migrate" folder inside the source. MigrateConfig only acts when the target directory does not
' exist yet, the same condition TestMigrationNeeded reports, so callers can check before
' migrating. It creates the target and migration folders, then copies each top-level file matching
' the pattern to the target and moves the original into the migration folder. Each top-level
' subdirectory is copied to both places through the Filesystem helper and then deleted from the
' source. A failure on one file or directory is logged and the loop goes on; only failing to
' create either folder stops the migration.
Option Strict On
Option Explicit On
Imports SelviRex.Modules.Logging
Imports SelviRex.Modules.Filesystem
Imports System.IO

Public Class ConfigUtils

    ''' <summary>
    ''' Logger and file helper both come from the one LogConfig given to the constructor, so copy
    ''' errors inside the helper and the messages here use the same logging setup.
    ''' </summary>
    Private _Logger As Logger
    Private _File As Filesystem.File
    ''' <summary>
    ''' Folder name created under SourceDirectory, not under the target, to hold the backup of the
    ''' old configuration.
    ''' </summary>
    Const MIGRATE_DIRECTORY As String = "Migrate"

    Public Sub New(LogConfig As LogConfig)

        _Logger = LogConfig.GetLogger

        _File = New Filesystem.File(LogConfig)

    End Sub

    ''' <summary>
    ''' Any existing directory counts, even an empty one: if "Config" is missing the result is True,
    ''' and once it has been created it is False.
    ''' </summary>
    Public Function TestMigrationNeeded(TargetDirectory As String) As Boolean
        If IO.Directory.Exists(TargetDirectory) Then
            Return False
        Else
            Return True
        End If
    End Function

    Public Sub MigrateConfig(SourceDirectory As String, TargetDirectory As String, Optional FilePattern As String = "*.*")

        ' An existing target, even an empty one, ends the call with only a warning; nothing is
        ' created, copied or moved.
        If Directory.Exists(TargetDirectory) Then
            _Logger.Warn("Config Migration aborted because new config directory [{0}] already exists!", TargetDirectory)
        Else
            _Logger.Debug("Creating TargetDirectory [{0}]", TargetDirectory)
            Try
                Directory.CreateDirectory(TargetDirectory)
            Catch ex As Exception
                _Logger.Warn("Config Migration aborted because new config directory [{0}] could not be created!", TargetDirectory)
                _Logger.Error(ex)
                ' Leaving here means no source file has been touched yet, so a failed run can
                ' simply be retried.
                Exit Sub
            End Try

            ' Because this folder lies inside SourceDirectory, the subdirectory loop below also
            ' finds it and has to skip it.
            Dim gMigrationDirectory As String = Path.Combine(SourceDirectory, MIGRATE_DIRECTORY)
            _Logger.Debug("Creating MigrationDirectory [{0}]", gMigrationDirectory)
            Try
                Directory.CreateDirectory(gMigrationDirectory)
            Catch ex As Exception
                _Logger.Warn("Config Migration aborted because migration directory [{0}] could not be created!", gMigrationDirectory)
                _Logger.Error(ex)
                Exit Sub
            End Try


            'Copy files directly in SourceDirectory
            For Each fFile As String In Directory.EnumerateFiles(SourceDirectory, FilePattern)

                Dim gFileInfo As New FileInfo(fFile)

                _Logger.NewBlock($"File {gFileInfo.Name}")
                _Logger.Debug("Processing file [{0}]", gFileInfo.Name)

                _Logger.Debug("Copying [{0}] to TargetDirectory..", gFileInfo.Name)

                Try
                    ' File.Copy without the overwrite flag throws if a file of that name already
                    ' exists in the target; the error is logged and the move below still runs.
                    IO.File.Copy(fFile, Path.Combine(TargetDirectory, gFileInfo.Name))
                Catch ex As Exception
                    _Logger.Warn("Could not move old config file {0} to new config location {1}", gFileInfo.Name, TargetDirectory)
                    _Logger.Error(ex)
                End Try

                _Logger.Debug("Moving [{0}] to MigrationDirectory..", gFileInfo.Name)
                Try
                    ' Moving rather than copying takes the original out of SourceDirectory, so it
                    ' remains only as the backup under Migrate.
                    IO.File.Move(fFile, Path.Combine(gMigrationDirectory, gFileInfo.Name))
                Catch ex As Exception
                    _Logger.Warn("Could not move old config file {0} to migration directory {1}", gFileInfo.Name, gMigrationDirectory)
                    _Logger.Error(ex)
                End Try
            Next

            'Copy all subdirectories
            For Each gDirectory As String In Directory.EnumerateDirectories(SourceDirectory, "*", SearchOption.TopDirectoryOnly)

                ' Only top-level directories are listed here; their contents are copied as a whole
                ' by CopyDirectory.
                Dim gDirectoryInfo As New DirectoryInfo(gDirectory)

                _Logger.NewBlock($"Directory {gDirectoryInfo.Name}")

                _Logger.Debug("Processing directory [{0}]", gDirectoryInfo.Name)

                ' Both sides are compared as full paths without regard to case, so a relative or
                ' differently cased SourceDirectory or TargetDirectory is still skipped.
                If String.Equals(gDirectoryInfo.FullName, Path.GetFullPath(TargetDirectory), StringComparison.OrdinalIgnoreCase) Or
                   String.Equals(gDirectoryInfo.FullName, Path.GetFullPath(gMigrationDirectory), StringComparison.OrdinalIgnoreCase) Then
                    'Directory shall not be copied with MigrateConfig function.
                    'Will be handled seperately.
                    _Logger.Debug("Directory [{0}] should not be copied. Skipping.", gDirectoryInfo.Name)
                    Continue For
                End If

                'Copy directory to new Target directory
                Dim gNewDirectoryTarget As String = Path.Combine(TargetDirectory, gDirectoryInfo.Name)
                _Logger.Debug("Copying [{0}] to TargetDirectory..", gDirectoryInfo.Name)
                ' One flag covers both copies, so a success in either place allows the delete
                ' below.
                Dim gCopied As Boolean = False
                Try
                    _File.CopyDirectory(gDirectoryInfo.FullName, gNewDirectoryTarget, True)
                    gCopied = True
                Catch ex As Exception
                    _Logger.Warn("Could not move directory [{0}] to new path [{1}]", gDirectoryInfo.FullName, gNewDirectoryTarget)
                    _Logger.Error(ex)
                End Try

                'Copy directory to migration directory
                _Logger.Debug("Copying [{0}] to MigrationDirectory..", gDirectoryInfo.Name)
                Dim gNewDirectoryMigration As String = Path.Combine(gMigrationDirectory, gDirectoryInfo.Name)
                Try
                    _File.CopyDirectory(gDirectoryInfo.FullName, gNewDirectoryMigration, True)
                    gCopied = True
                Catch ex As Exception
                    _Logger.Error(ex)
                    _Logger.Warn("Could not move directory [{0}] to migration directory [{1}]", gDirectoryInfo.FullName, gNewDirectoryMigration)
                End Try

                'Delete old subdirectory, only when at least one of the two copies above succeeded
                If Not gCopied Then Continue For
                _Logger.Debug("Deleting [{0}]..", gDirectoryInfo.Name)
                Try
                    ' If only one copy worked, the directory now exists only there: for example, a
                    ' failed target copy and a successful migration copy leave it only under
                    ' Migrate.
                    Directory.Delete(gDirectoryInfo.FullName, True)
                Catch ex As Exception
                    _Logger.Error(ex)
                    _Logger.Warn("Could not delete directory [{0}]", gDirectoryInfo.FullName)
                End Try

            Next

        End If


    End Sub

End Class
