''' <summary>
''' The program's settings, read by ConfigManager from UserConfig.xml.
''' </summary>
Public Class ClassConfig
    Public Property LOG_DEBUG As Boolean = False
    ''' <summary>
    ''' Drive letter of the Prinemex drive, without colon.
    ''' </summary>
    Public Property WMDrive As String = "W"
    ''' <summary>
    ''' Base path of the Prinemex store on the client, stripped from target paths.
    ''' </summary>
    Public Property WMRelPath As String = ""
    Public Property WMServer As String = ""
    Public Property WMUsername As String = ""
    ''' <summary>
    ''' The password as ClassEncryption encrypts it; empty for none.
    ''' </summary>
    Public Property WMUserPW As String = ""
    Public Property Domain As String = ""
End Class
