Imports NLog
Imports NLog.Config
Imports NLog.Targets

''' <summary>
''' Configures NLog for the whole program: every line, from a Logger or from a plain NLog logger,
''' goes to one log file. Debug lines are written only while Debug is True.
''' </summary>
Public Class LogConfig

    Public Enum PathType
        ''' <summary>
        ''' The log folder is LogPath; without one, LocalApplicationData\CompanyName\ProductName\Log.
        ''' </summary>
        Path
    End Enum

    Private _Debug As Boolean = False

    Public ReadOnly Property LogFile As String

    ''' <summary>
    ''' The file is named ProductName.log, or ProductName-Suffix.log when a suffix is given.
    ''' </summary>
    Public Sub New(LogPathType As PathType, LogPath As String, Suffix As String, CompanyName As String, ProductName As String)
        If String.IsNullOrEmpty(LogPath) Then
            LogPath = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), CompanyName, ProductName, "Log")
        End If
        Dim oFileName As String = If(String.IsNullOrEmpty(Suffix), ProductName, ProductName & "-" & Suffix) & ".log"
        _LogFile = IO.Path.Combine(LogPath, oFileName)
        Configure()
    End Sub

    Public Property Debug As Boolean
        Get
            Return _Debug
        End Get
        Set(value As Boolean)
            _Debug = value
            Configure()
        End Set
    End Property

    Public Function GetLogger() As Logger
        Return New Logger(LogManager.GetLogger(IO.Path.GetFileNameWithoutExtension(LogFile)))
    End Function

    Private Sub Configure()
        Dim oConfig As New LoggingConfiguration()
        Dim oTarget As New FileTarget("file") With {
            .FileName = LogFile,
            .Layout = "${longdate}|${level:uppercase=true}|${logger}|${message}${onexception:${newline}${exception:format=tostring}}"
        }
        oConfig.AddRule(If(_Debug, LogLevel.Debug, LogLevel.Info), LogLevel.Fatal, oTarget)
        LogManager.Configuration = oConfig
    End Sub

End Class
