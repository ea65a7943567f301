Imports SelviRex.Modules.Logging
Imports SelviRex.Modules.Prinemex

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A Prinemex stand-in store in a test folder, with a definition that the tests share; the
''' environment variable PRINEMEX_STORE points at it while the test runs.
''' </summary>
Public Class TestStore
    Inherits TestFolder

    Public Sub New()
        Directory.CreateDirectory(Combine("store", "files"))
        File.WriteAllLines(Combine("store", "definition.txt"), {
            "server=localhost", "user=" & Environment.UserName, "user=tester", "user=widig", "group=Admins",
            "index=Title;1", "index=DocNo;2", "index=Booked;5", "index=Tags;4097", "index=Numbers;4098", "index=Amount;8",
            "objecttype=Standard;", "objecttype=Invoice;Title,DocNo,Booked,Tags,Numbers", "objecttype=Contract;Title",
            "choicelist=Colors;red,green,blue"})
        Environment.SetEnvironmentVariable("PRINEMEX_STORE", Combine("store"))
    End Sub

    Public ReadOnly Property LogConfig As New LogConfig(LogConfig.PathType.Path, Combine("log"), Nothing, "SelviRex", "Tests")

    Public Function StoreFile(ParamArray Parts As String()) As String
        Return Combine({"store", "files"}.Concat(Parts).ToArray())
    End Function

    ''' <summary>
    ''' The persisted state of a document or folder, one "key=value" a line.
    ''' </summary>
    Public Function Meta(ParamArray Parts As String()) As String()
        Return File.ReadAllLines(StoreFile(Parts) & ".wmmeta")
    End Function

    Public Function Connect() As Prinemex
        Return New ConnectionBuilder(LogConfig).WithPrinemexObjectsOrDriveLetter("", "W").WithServerName("localhost").Connect()
    End Function

    ''' <summary>
    ''' Streams a new local file with Content into the store at Target (a W:\ path), folders first.
    ''' </summary>
    Public Function Import(Connection As Prinemex, Target As String, Optional Content As String = "content") As String
        Dim oSource = Combine(Guid.NewGuid().ToString("N") & IO.Path.GetExtension(Target))
        File.WriteAllText(oSource, Content)
        Assert.True(Connection.NewFolder(Target, IO.Path.GetExtension(Target)))
        Assert.True(Connection.NewFileStream(oSource, Target))
        Return oSource
    End Function

End Class
