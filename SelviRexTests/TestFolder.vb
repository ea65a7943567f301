''' <summary>
''' A new empty folder below the system temp folder, removed again on Dispose.
''' </summary>
Public Class TestFolder
    Implements IDisposable

    Public ReadOnly Property Path As String = IO.Path.Combine(IO.Path.GetTempPath(), "selvirex-" & Guid.NewGuid().ToString("N"))

    Public Sub New()
        Directory.CreateDirectory(Path)
    End Sub

    Public Function Combine(ParamArray Parts As String()) As String
        Return IO.Path.Combine({Path}.Concat(Parts).ToArray())
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Path, True)
    End Sub

End Class
