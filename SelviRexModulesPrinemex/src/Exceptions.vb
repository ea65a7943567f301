Namespace Exceptions

    ''' <summary>
    ''' Thrown when no logged-in Prinemex session could be created.
    ''' </summary>
    Public Class SessionException
        Inherits Exception

        Public Sub New()
            MyBase.New("No Prinemex session could be created")
        End Sub
    End Class

End Namespace
