Imports SelviRex.Modules.Logging

''' <summary>
''' Collects the settings of a connection; Connect creates the Prinemex with them. Without a With…
''' call a setting stays off or empty: no drive letter, no base path, the client's server and the
''' process's own account.
''' </summary>
Public Class ConnectionBuilder
    Implements IConnectionBuilder

    Private ReadOnly _logConfig As LogConfig
    Private _sessionReconnect As Boolean = False
    Private _driveLetter As String = String.Empty
    Private _basePath As String = String.Empty
    Private _support64Bit As Boolean = False
    Private _serverName As String = Nothing
    Private _userName As String = Nothing
    Private _password As String = Nothing
    Private _domain As String = Nothing

    Public Sub New(LogConfig As LogConfig)
        _logConfig = LogConfig
    End Sub

    Public Function WithSessionReconnect() As IConnectionBuilder Implements IConnectionBuilder.WithSessionReconnect
        _sessionReconnect = True
        Return Me
    End Function

    Public Function WithDriveLetter(driveLetter As String) As IConnectionBuilder Implements IConnectionBuilder.WithDriveLetter
        _driveLetter = driveLetter
        Return Me
    End Function

    ''' <summary>
    ''' Paths are Prinemex object paths: no drive letter is stripped.
    ''' </summary>
    Public Function WithPrinemexObjects() As IConnectionBuilder Implements IConnectionBuilder.WithPrinemexObjects
        Return WithPrinemexObjectsOrDriveLetter(String.Empty, String.Empty)
    End Function

    Public Function WithPrinemexObjects(BasePath As String) As IConnectionBuilder Implements IConnectionBuilder.WithPrinemexObjects
        Return WithPrinemexObjectsOrDriveLetter(BasePath, String.Empty)
    End Function

    Public Function WithPrinemexObjectsOrDriveLetter(BasePath As String, DriveLetter As String) As IConnectionBuilder Implements IConnectionBuilder.WithPrinemexObjectsOrDriveLetter
        _basePath = BasePath
        _driveLetter = DriveLetter
        Return Me
    End Function

    Public Function With64BitSupport() As IConnectionBuilder Implements IConnectionBuilder.With64BitSupport
        _support64Bit = True
        Return Me
    End Function

    Public Function WithServerName(serverName As String) As IConnectionBuilder Implements IConnectionBuilder.WithServerName
        _serverName = serverName
        Return Me
    End Function

    Public Function WithImpersonation(userName As String, password As String, domain As String) As IConnectionBuilder Implements IConnectionBuilder.WithImpersonation
        _userName = userName
        _password = password
        _domain = domain
        Return Me
    End Function

    ''' <summary>
    ''' Throws SessionException when no session can be logged in.
    ''' </summary>
    Public Function Connect() As Prinemex Implements IConnectionBuilder.Connect
        Return New Prinemex(_logConfig, _sessionReconnect, _driveLetter, _basePath, _support64Bit, _serverName, _userName, _password, _domain)
    End Function

End Class
