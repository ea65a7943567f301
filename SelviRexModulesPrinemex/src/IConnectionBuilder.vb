Imports Microsoft.Win32
Imports WMCNNCTDLLLib
Imports WMOBRWSLib

''' <summary>
''' Each With method returns the builder so settings chain, and Connect ends the chain by
''' returning the Prinemex connection.
''' </summary>
Public Interface IConnectionBuilder
    Function WithSessionReconnect() As IConnectionBuilder
    Function WithDriveLetter(driveLetter As String) As IConnectionBuilder
    Function WithPrinemexObjects() As IConnectionBuilder
    Function WithPrinemexObjects(BasePath As String) As IConnectionBuilder
    Function WithPrinemexObjectsOrDriveLetter(BasePath As String, DriveLetter As String) As IConnectionBuilder
    Function With64BitSupport() As IConnectionBuilder
    Function WithServerName(serverName As String) As IConnectionBuilder
    Function WithImpersonation(userName As String, password As String, domain As String) As IConnectionBuilder
    Function Connect() As Prinemex
End Interface
