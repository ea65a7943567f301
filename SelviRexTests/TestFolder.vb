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

    ''' <summary>
    ''' The build output folder of another project of the repository, in the configuration that the
    ''' tests were built in (the tests run from SelviRexTests/bin/CONFIGURATION/net48).
    ''' </summary>
    Public Shared Function BuildOutput(ProjectFolder As String, Framework As String) As String
        Dim oBin = New DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c, "\"c)).Parent
        Return IO.Path.Combine(oBin.Parent.Parent.Parent.FullName, ProjectFolder, "bin", oBin.Name, Framework)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Directory.Delete(Path, True)
    End Sub

End Class
