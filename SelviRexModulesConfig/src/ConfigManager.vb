Imports System.IO
Imports System.Xml.Serialization
Imports SelviRex.Modules.Logging

''' <summary>
''' Reads the typed config T from the file UserConfig.xml (XML as XmlSerializer writes it) in the
''' first of the given folders that holds one: the user folder, then the computer folder, then the
''' assembly folder. With IgnoreUserConfig True the user folder is skipped. Where no folder holds
''' the file, Config is a new T with its default values.
''' </summary>
Public Class ConfigManager(Of T As New)

    Public Const CONFIG_FILE_NAME As String = "UserConfig.xml"

    Public ReadOnly Property Config As T

    Public Sub New(LogConfig As LogConfig, UserConfigPath As String, ComputerConfigPath As String, AssemblyPath As String, IgnoreUserConfig As Boolean)
        Dim oLogger As Logger = LogConfig.GetLogger()
        Dim oFolders As New List(Of String) From {UserConfigPath, ComputerConfigPath, AssemblyPath}
        If IgnoreUserConfig Then oFolders.RemoveAt(0)

        For Each oFolder As String In oFolders
            Dim oFile As String = Path.Combine(oFolder, CONFIG_FILE_NAME)
            If File.Exists(oFile) Then
                oLogger.Info("Loading config from [{0}]", oFile)
                Using oStream As FileStream = File.OpenRead(oFile)
                    _Config = DirectCast(New XmlSerializer(GetType(T)).Deserialize(oStream), T)
                End Using
                Exit Sub
            End If
        Next

        oLogger.Warn("No config file {0} found, using defaults", CONFIG_FILE_NAME)
        _Config = New T()
    End Sub

End Class
