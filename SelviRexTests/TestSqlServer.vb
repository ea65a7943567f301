Imports System.Diagnostics
Imports System.Net
Imports System.Net.Sockets

''' <summary>
''' Runs the SQL Server stand-in (stubs/SqlServer, built beside the tests) on a loopback port
''' with a new SQLite file, after the given SQL files; stopped on Dispose.
''' </summary>
Public Class TestSqlServer
    Implements IDisposable

    ''' <summary>
    ''' The dotnet process that serves the SQLite file; Dispose kills it, and the constructor leaves
    ''' it running once the port answers.
    ''' </summary>
    Private ReadOnly _Process As Process
    Public ReadOnly Property Port As Integer

    Public Sub New(Folder As TestFolder, Port As Integer, ParamArray SqlFiles As String())
        Me.Port = Port
        Dim oDll = Path.Combine(TestFolder.BuildOutput(Path.Combine("stubs", "SqlServer"), "net10.0"), "SqlServerStub.dll")
        ' The order is fixed: DLL path, port, database file in the test folder, then each SQL
        ' file; every argument is wrapped in double quotes so that temp paths with blanks stay one
        ' argument.
        Dim oArguments = {oDll, Port.ToString(), Folder.Combine("db.sqlite")}.Concat(SqlFiles).Select(Function(a) """" & a & """")
        _Process = Process.Start(New ProcessStartInfo("dotnet", String.Join(" ", oArguments)) With {.UseShellExecute = False})
        Dim oStarted = Now
        ' Connects every 200 ms until the server accepts TCP on the port, since Process.Start
        ' returns before it listens.
        Do
            Try
                Using oClient As New TcpClient("127.0.0.1", Port)
                    ' Leaving the Using also closes this probe connection.
                    Exit Do
                End Using
            Catch ex As SocketException When Now - oStarted < TimeSpan.FromSeconds(30)
                Threading.Thread.Sleep(200)
            End Try
        Loop
    End Sub

    Public ReadOnly Property ConnectionString As String
        Get
            Return ConnectionStringFor(Port)
        End Get
    End Property

    Public Shared Function ConnectionStringFor(Port As Integer) As String
        Return $"Server=127.0.0.1,{Port};Database=MyECM;User Id=sa;Password=stub;Encrypt=False"
    End Function

    ''' <summary>
    ''' Binding port 0 makes the system choose an unused loopback port, which is read back and
    ''' released; it is only known to be free at the moment of the call.
    ''' </summary>
    Public Shared Function FreePort() As Integer
        Dim oListener As New TcpListener(IPAddress.Loopback, 0)
        oListener.Start()
        Dim oPort = CType(oListener.LocalEndpoint, IPEndPoint).Port
        oListener.Stop()
        Return oPort
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' WaitForExit makes sure the process has ended before the caller goes on, for example to
        ' delete the folder holding db.sqlite.
        _Process.Kill()
        _Process.WaitForExit()
    End Sub

End Class
