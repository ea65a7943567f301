' Holds the logger, config, Prinemex session and parse results that Main, ParseArgs and
' StreamIndexFile all read and write.
Imports SelviRex.Modules

Module Runtime
    Public LOGCONFIG As Logging.LogConfig
    Public LOGGER As Logging.Logger
    Public PRINEMEX As Prinemex.Prinemex
    Public CONFIG As Config.ConfigManager(Of ClassConfig)


    Public oErrorParse As Boolean = False
    Public oErrorMessage As String
    ''' <summary>
    ''' Starts True, so only a successful import clears it.
    ''' </summary>
    Public oErrorImport As Boolean = True


    Public oSourceFile As String
    Public oTargetPath As String
    Public oWMObjecttype As String
    Public oIndexArr As String()
    Public WMIndices As List(Of String)
    Public oExtension As String
    Public oMode As String = "IMPV"

End Module
