Imports SelviRex.Modules.Config
Imports SelviRex.Modules.Logging

''' <summary>
''' Serves as the T of ConfigManager. The implicit parameterless constructor meets the New
''' constraint, and the element names SampleConfig, Name and Debug match the XML the tests write.
''' Name starts as "default", so that value stays when no file is found.
''' </summary>
Public Class SampleConfig
    Public Property Name As String = "default"
    Public Property Debug As Boolean
End Class

Public Class ConfigTests

    ''' <summary>
    ''' Suffix Nothing makes LogConfig name the file Tests.log under Folder\log. GetLogger names
    ''' each logger after that file without its extension, which is why log lines read "|Tests|".
    ''' </summary>
    Private Shared Function NewLogConfig(Folder As TestFolder) As LogConfig
        Return New LogConfig(LogConfig.PathType.Path, Folder.Combine("log"), Nothing, "SelviRex", "Tests")
    End Function

    <Fact>
    Public Sub MigrateConfig_MovesFilesAndFolders_KeepingABackup()
        Using oFolder As New TestFolder()
            Dim oSource = oFolder.Combine("old")
            Dim oTarget = oFolder.Combine("new")
            Directory.CreateDirectory(Path.Combine(oSource, "Profiles"))
            File.WriteAllText(Path.Combine(oSource, "a.xml"), "A")
            File.WriteAllText(Path.Combine(oSource, "b.xml"), "B")
            File.WriteAllText(Path.Combine(oSource, "Profiles", "p.wdf"), "P")

            Dim oUtils As New ConfigUtils(NewLogConfig(oFolder))
            ' The target folder has never been created at this point, and TestMigrationNeeded is
            ' expected to say True; after the migration it must say False.
            Assert.True(oUtils.TestMigrationNeeded(oTarget))
            oUtils.MigrateConfig(oSource, oTarget)

            Assert.False(oUtils.TestMigrationNeeded(oTarget))
            Assert.Equal("A", File.ReadAllText(Path.Combine(oTarget, "a.xml")))
            Assert.Equal("B", File.ReadAllText(Path.Combine(oTarget, "b.xml")))
            Assert.Equal("P", File.ReadAllText(Path.Combine(oTarget, "Profiles", "p.wdf")))
            Assert.Equal("A", File.ReadAllText(Path.Combine(oSource, "Migrate", "a.xml")))
            Assert.Equal("P", File.ReadAllText(Path.Combine(oSource, "Migrate", "Profiles", "p.wdf")))
            ' Path.GetFileName cuts each full entry down to its name, so Migrate must be the only
            ' entry left in the source folder.
            Assert.Equal({"Migrate"}, Directory.GetFileSystemEntries(oSource).Select(AddressOf Path.GetFileName).ToArray())
        End Using
    End Sub

    <Fact>
    Public Sub MigrateConfig_KeepsTheBackup_ForARelativeSource_AndAFolderWithALockedFile()
        Using oFolder As New TestFolder()
            Directory.CreateDirectory(oFolder.Combine("old", "Profiles"))
            Directory.CreateDirectory(oFolder.Combine("old", "Locked"))
            File.WriteAllText(oFolder.Combine("old", "a.xml"), "A")
            File.WriteAllText(oFolder.Combine("old", "Locked", "b.xml"), "B")

            Dim oCurrentDirectory = Environment.CurrentDirectory
            ' FileShare.None keeps b.xml open exclusively for the whole migration, so no other
            ' open of that file can succeed until this Using block ends.
            Using oLock As New FileStream(oFolder.Combine("old", "Locked", "b.xml"), FileMode.Open, FileAccess.ReadWrite, FileShare.None)
                ' CurrentDirectory is process-wide. Setting it lets the relative names "old" and
                ' "new" resolve inside the test folder, and the Finally restores it even when
                ' MigrateConfig throws.
                Environment.CurrentDirectory = oFolder.Path
                Try
                    Call New ConfigUtils(NewLogConfig(oFolder)).MigrateConfig("old", "new")
                Finally
                    Environment.CurrentDirectory = oCurrentDirectory
                End Try
            End Using

            ' After the partial migration, a.xml and the empty Profiles folder must be in the
            ' Migrate backup, while the locked b.xml still sits in place with its text.
            Assert.Equal("A", File.ReadAllText(oFolder.Combine("old", "Migrate", "a.xml")))
            Assert.True(Directory.Exists(oFolder.Combine("old", "Migrate", "Profiles")))
            Assert.Equal("B", File.ReadAllText(oFolder.Combine("old", "Locked", "b.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub MigrateConfig_AbortsWhenTargetExists()
        Using oFolder As New TestFolder()
            Dim oSource = oFolder.Combine("old")
            Dim oTarget = oFolder.Combine("new")
            Directory.CreateDirectory(oSource)
            Directory.CreateDirectory(oTarget)
            File.WriteAllText(Path.Combine(oSource, "a.xml"), "A")

            Call New ConfigUtils(NewLogConfig(oFolder)).MigrateConfig(oSource, oTarget)

            ' The target already exists, so nothing moves: the source still holds just a.xml and
            ' the target stays empty.
            Assert.Equal({"a.xml"}, Directory.GetFileSystemEntries(oSource).Select(AddressOf Path.GetFileName).ToArray())
            Assert.Empty(Directory.GetFileSystemEntries(oTarget))
        End Using
    End Sub

    <Fact>
    Public Sub ConfigManager_ReadsTheFirstFolderHoldingAConfigFile()
        Using oFolder As New TestFolder()
            Dim oUser = oFolder.Combine("user")
            Dim oComputer = oFolder.Combine("computer")
            Directory.CreateDirectory(oUser)
            Directory.CreateDirectory(oComputer)
            File.WriteAllText(Path.Combine(oComputer, "UserConfig.xml"), "<SampleConfig><Name>computer</Name><Debug>true</Debug></SampleConfig>")

            ' The user folder exists but lacks UserConfig.xml, so the search falls through to the
            ' computer folder and never reaches the third folder. The values computer and true
            ' must come from that file, not from the defaults.
            Dim oManager As New ConfigManager(Of SampleConfig)(NewLogConfig(oFolder), oUser, oComputer, oFolder.Path, False)

            Assert.Equal("computer", oManager.Config.Name)
            Assert.True(oManager.Config.Debug)
        End Using
    End Sub

    <Fact>
    Public Sub LogConfigDebug_SwitchesDebugLinesOnAndOff()
        Using oFolder As New TestFolder()
            Dim oLogConfig = NewLogConfig(oFolder)
            ' Debug starts False, so Configure built a rule from Info upward and this line is
            ' dropped. Each set of Debug rebuilds the whole NLog configuration.
            oLogConfig.GetLogger().Debug("hidden {0}", 1)
            oLogConfig.Debug = True
            oLogConfig.GetLogger().Debug("shown {0}", 2)
            oLogConfig.Debug = False
            oLogConfig.GetLogger().Debug("hidden {0}", 3)
            oLogConfig.GetLogger().Info("info {0}", 4)
            ' Flush makes NLog write what it holds before the file is read.
            NLog.LogManager.Flush()

            Dim oLog = File.ReadAllText(oFolder.Combine("log", "Tests.log"))
            ' The layout writes date|LEVEL|logger|message with the level upper-cased, which gives
            ' DEBUG|Tests|shown 2; no line containing hidden may appear.
            Assert.Contains("DEBUG|Tests|shown 2", oLog)
            Assert.Contains("INFO|Tests|info 4", oLog)
            Assert.DoesNotContain("hidden", oLog)
        End Using
    End Sub

End Class
