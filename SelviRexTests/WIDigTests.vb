Imports System.Diagnostics
Imports SelviRex.Modules.Database
Imports WIDigConsoleApp

''' <summary>
''' Runs WIDigConsoleApp as a user does, against the Prinemex stand-in and the SQL Server stand-in on
''' the port of the program's own connection string.
''' </summary>
Public Class WIDigTests

    ''' <summary>
    ''' The console app's build output lies in WIDigConsoleApp/src, in the same configuration as the
    ''' tests.
    ''' </summary>
    Private Shared ReadOnly ProgramFolder As String = TestFolder.BuildOutput(Path.Combine("WIDigConsoleApp", "src"), "net48")

    Private Shared Function StartSqlServer(Store As TestStore) As TestSqlServer
        ' The port is fixed rather than taken from FreePort, and the SQL file comes from the
        ' program's own output folder, so that the table TBDD_FUNCTION_REGEX exists in the new
        ' database.
        Return New TestSqlServer(Store, 14330, Path.Combine(ProgramFolder, "TBDD_FUNCTION_REGEX.sql"))
    End Function

    ''' <summary>
    ''' The exit code and the console output; config and log folders of the user lie in the test folder.
    ''' </summary>
    Private Shared Function Run(Store As TestStore, ParamArray Args As String()) As (ExitCode As Integer, Output As String)
        ' Each argument is quoted, so an argument like "invoice" stays separate and is not merged
        ' by the shell.
        Dim oStart As New ProcessStartInfo("mono", String.Join(" ", {Path.Combine(ProgramFolder, "WIDigConsoleApp.exe")}.Concat(Args).Select(Function(a) """" & a & """"))) With {
            .UseShellExecute = False, .RedirectStandardInput = True, .RedirectStandardOutput = True}
        ' Lets Mono resolve the Windows-style paths and casing used by the program on this file
        ' system.
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Under Mono the user's config and data folders follow these variables, so settings and
        ' the log (read at data/SelviRex/WIDigCons/Log) land in the test folder.
        oStart.EnvironmentVariables("XDG_CONFIG_HOME") = Store.Combine("config")
        oStart.EnvironmentVariables("XDG_DATA_HOME") = Store.Combine("data")
        Using oProcess = Process.Start(oStart)
            ' Closing input makes any console read in the program end at once instead of waiting.
            oProcess.StandardInput.Close()
            ' Reading all output before WaitForExit keeps a full pipe from blocking the child.
            Dim oOutput = oProcess.StandardOutput.ReadToEnd()
            oProcess.WaitForExit()
            Return (oProcess.ExitCode, oOutput)
        End Using
    End Function

    Private Shared Function Source(Store As TestStore, Content As String) As String
        ' The file name and the text are both Content, so Source(…, "first") gives first.pdf
        ' holding "first".
        Dim oFile = Store.Combine(Content & ".pdf")
        File.WriteAllText(oFile, Content)
        Return oFile
    End Function

    <Fact>
    Public Sub Import_Overwrite_AndIndexOnly_Runs()
        ' Using disposes the server before the store, so the process has exited before its folder
        ' is deleted.
        Using oStore As New TestStore(), oServer = StartSqlServer(oStore)
            Dim oFirst = Source(oStore, "first")
            ' Arguments take the form -Name@value and index entries are split by "#~#"; the lone
            ' "invoice" is joined with a blank onto the previous entry, giving Title "First
            ' invoice". Exit code 1 means success.
            Assert.Equal(1, Run(oStore, "-Source@" & oFirst, "-Target@W:\Invoices\a.pdf", "-WMOT@Invoice", "-index@DocNo=42#~#Title=First", "invoice").ExitCode)
            ' Without a mode, a second import to an existing target is stored as a~2.pdf, and
            ' a.pdf keeps DocNo 42.
            Assert.Equal(1, Run(oStore, "-Source@" & oFirst, "-Target@W:\Invoices\a.pdf", "-WMOT@Invoice", "-index@DocNo=43").ExitCode)
            Assert.Equal({"ObjectType=Invoice", "DocId=1", "Archived=False", "Index.DocNo=42", "Index.Title=First invoice"}, oStore.Meta("Invoices", "a.pdf"))
            Assert.Contains("Index.DocNo=43", oStore.Meta("Invoices", "a~2.pdf"))

            ' IMPO replaces both the content and the index of the existing a.pdf.
            Assert.Equal(1, Run(oStore, "-Mode@IMPO", "-Source@" & Source(oStore, "second"), "-Target@W:\Invoices\a.pdf", "-WMOT@Invoice", "-index@DocNo=44").ExitCode)
            Assert.Equal("second", File.ReadAllText(oStore.StoreFile("Invoices", "a.pdf")))
            Assert.Contains("Index.DocNo=44", oStore.Meta("Invoices", "a.pdf"))

            ' NI only adds index values; the content stays "second".
            Assert.Equal(1, Run(oStore, "-Mode@NI", "-Source@" & oFirst, "-Target@W:\Invoices\a.pdf", "-WMOT@Invoice", "-index@Tags=x").ExitCode)
            Assert.Equal("second", File.ReadAllText(oStore.StoreFile("Invoices", "a.pdf")))
            Assert.Contains("Index.Tags=x", oStore.Meta("Invoices", "a.pdf"))
        End Using
    End Sub

    <Fact>
    Public Sub ErrorRuns_EndWithZero_AndTheirMessage()
        Using oStore As New TestStore(), oServer = StartSqlServer(oStore)
            Dim oSource = Source(oStore, "first")
            ' With no WMOT and no index, the run stops with the argument-count message.
            Dim oResult = Run(oStore, "-Source@" & oSource, "-Target@W:\In\a.pdf")
            Assert.Equal(0, oResult.ExitCode)
            Assert.Contains("Insufficient number of arguments", oResult.Output)

            oResult = Run(oStore, "-Source@" & oStore.Combine("missing.pdf"), "-Target@W:\In\a.pdf", "-WMOT@Invoice", "-index@DocNo=1")
            Assert.Equal(0, oResult.ExitCode)
            Assert.Contains("missing.pdf] is not existing!", oResult.Output)

            oResult = Run(oStore, "-Source@" & oSource, "-Target@W:\In\a.pdf", "-WMOT@Unknown", "-index@DocNo=1")
            Assert.Equal(0, oResult.ExitCode)
            Assert.Contains("WMObjekttype [Unknown] not existing!!", oResult.Output)

            oResult = Run(oStore, "-Source@" & oSource, "-Target@W:\In\a.pdf", "-WMOT@Invoice", "-index@Unknown=1")
            Assert.Equal(0, oResult.ExitCode)
            Assert.Contains("###Error in StreamIndexFile!####", oResult.Output)
            ' The index error text reaches only the log file, not the console, and no document is
            ' left behind.
            Assert.Contains("Transmitted index with name [Unknown] is not existing", File.ReadAllText(oStore.Combine("data", "SelviRex", "WIDigCons", "Log", "WIDigCons.log")))
            Assert.False(File.Exists(oStore.StoreFile("In", "a.pdf")))

            Assert.Equal(0, Run(oStore, "-Mode@IMPV", "-Source@" & oSource, "-Target@W:\In\b.pdf", "-index@DocNo=1").ExitCode)
            Assert.False(File.Exists(oStore.StoreFile("In", "b.pdf")))

            oStore.Import(oStore.Connect(), "W:\In\c.pdf", "old")
            ' Emptying the regex table makes the following IMPO run fail, so the earlier content
            ' "old" remains.
            Call New MSSQLServer(oStore.LogConfig, oServer.ConnectionString, 10).GetScalarValue("DELETE FROM [TBDD_FUNCTION_REGEX]", 10)
            Assert.Equal(0, Run(oStore, "-Mode@IMPO", "-Source@" & oSource, "-Target@W:\In\c.pdf", "-WMOT@Invoice", "-index@DocNo=1").ExitCode)
            Assert.Equal("old", File.ReadAllText(oStore.StoreFile("In", "c.pdf")))
        End Using
    End Sub

    <Fact>
    Public Sub ParseArgs_SplitsEntries_RejoinsBlanks_AndUpperCasesTheMode()
        Using oStore As New TestStore()
            ' No Main runs here, so the test fills the shared Runtime fields itself.
            WIDigConsoleApp.Runtime.LOGGER = oStore.LogConfig.GetLogger()
            WIDigConsoleApp.Runtime.PRINEMEX = oStore.Connect()
            ' The lower-case "ni" comes back upper-cased; "plus" and "b…" are rejoined with
            ' blanks, and the trailing "#~#" gives no empty entry.
            Assert.True(WIDigConsoleApp.Module1.ParseArgs({"-Mode@ni", "-Source@" & Source(oStore, "first"), "-Target@W:\In\a.pdf", "-WMOT@Invoice", "-index@Title=A", "plus", "b#~#DocNo=5#~#"}))
            Assert.Equal("NI", WIDigConsoleApp.Runtime.oMode)
            Assert.Equal({"Title=A plus b", "DocNo=5"}, WIDigConsoleApp.Runtime.oIndexArr)
        End Using
    End Sub

    <Fact>
    Public Sub StreamIndexFile_ImportsNothing_ForAnUnknownMode()
        Using oStore As New TestStore()
            WIDigConsoleApp.Runtime.LOGGER = oStore.LogConfig.GetLogger()
            WIDigConsoleApp.Runtime.PRINEMEX = oStore.Connect()
            ' COPY matches no import mode, so StreamIndexFile returns False and writes nothing to
            ' W:\a.pdf.
            WIDigConsoleApp.Runtime.oMode = "COPY"
            WIDigConsoleApp.Runtime.oSourceFile = Source(oStore, "first")
            WIDigConsoleApp.Runtime.oTargetPath = "W:\a.pdf"
            WIDigConsoleApp.Runtime.oIndexArr = {}
            Assert.False(WIDigConsoleApp.Module1.StreamIndexFile())
            Assert.False(WIDigConsoleApp.Runtime.PRINEMEX.TestFileExists("W:\a.pdf"))
        End Using
    End Sub

End Class
