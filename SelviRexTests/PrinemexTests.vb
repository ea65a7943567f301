Imports SelviRex.Modules.Prinemex

''' <summary>
''' Most tests take a logged-in Prinemex from TestStore.Connect, then check results through the
''' store's files and metadata as well as through the API.
''' </summary>
Public Class PrinemexTests

    <Fact>
    Public Sub Connect_LogsInThroughConstructorAndBuilder_AndRefusesAnUnknownUser()
        Using oStore As New TestStore()
            ' The arguments are LogConfig, session reconnect, drive letter, base path, 64-bit
            ' support, server, user, password and domain, the same order ConnectionBuilder.Connect
            ' passes them.
            Dim oPrinemex As New Prinemex(oStore.LogConfig, False, "W", "", True, "localhost", "tester", "pw", "DOMAIN")
            Assert.True(oPrinemex.SessionLoggedin)
            Assert.NotNull(oPrinemex.NewSession())
            Assert.True(oStore.Connect().SessionLoggedin)
            ' The unknown user makes Connect throw SessionException. Assert.Throws(Of T) requires
            ' exactly that type, and the lambda delays the call until Assert runs it.
            Assert.Throws(Of Exceptions.SessionException)(Function() New ConnectionBuilder(oStore.LogConfig).WithImpersonation("nobody", "", "").Connect())
        End Using
    End Sub

    <Fact>
    Public Sub Definitions_AreReadFromTheServer()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            Assert.Equal({"Standard", "Invoice", "Contract"}, oPrinemex.ObjectTypes)
            ' One object type, two orders: GetIndiciesByObjecttype is expected sorted by name,
            ' GetTypeIndiciesByObjecttype in definition order.
            Assert.Equal({"Booked", "DocNo", "Numbers", "Tags", "Title"}, oPrinemex.GetIndiciesByObjecttype("Invoice"))
            Assert.Equal({"Title", "DocNo", "Booked", "Tags", "Numbers"}, oPrinemex.GetTypeIndiciesByObjecttype("Invoice"))
            ' 4098 is the vector flag 4096 plus base type 2, the Integer type that Helpers
            ' converts with CInt.
            Assert.Equal(4098, oPrinemex.GetIndexType("Numbers"))
            Assert.Equal({"Colors"}, oPrinemex.GetChoiceLists())
            Assert.Equal({"red", "green", "blue"}, oPrinemex.GetChoiceListItems("Colors"))
            Assert.True(oPrinemex.TestUserExists("tester"))
            Assert.False(oPrinemex.TestUserExists("nobody"))
            Assert.True(oPrinemex.TestGroupExists("Admins"))
            ' Tags carries the vector flag and Title does not.
            Assert.True(oPrinemex.TestIndexNameIsVectorIndex("Tags"))
            Assert.False(oPrinemex.TestIndexNameIsVectorIndex("Title"))
        End Using
    End Sub

    <Fact>
    Public Sub NewFileStream_ImportsTheContent_AndExportsGiveItBack()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            oStore.Import(oPrinemex, "W:\Invoices\2024\a.pdf", "PDF-1")
            Assert.True(oPrinemex.TestFolderExists("W:\Invoices\2024"))
            ' Path lookup ignores case, so w:\invoices\2024\A.PDF finds the imported a.pdf.
            Assert.True(oPrinemex.TestFileExists("w:\invoices\2024\A.PDF"))
            Assert.Equal("PDF-1", File.ReadAllText(oStore.StoreFile("Invoices", "2024", "a.pdf")))

            Dim oOut = oStore.Combine("out")
            Directory.CreateDirectory(oOut)
            Dim oDocument = oPrinemex.GetFileByPath("W:\Invoices\2024\a.pdf")
            ' Export never overwrites. The second export of a.pdf writes a_2.pdf and the next
            ' Export_WMFile writes a_3.pdf. Export_WMFile_DocID names its copy after the document
            ' id, 1.pdf. A missing target folder returns False.
            Assert.True(oPrinemex.ExportFile(oDocument, oOut))
            Assert.True(oPrinemex.ExportFile(oDocument, oOut))
            Assert.False(oPrinemex.Export_WMFile("W:\Invoices\2024\a.pdf", oStore.Combine("missing")))
            Assert.True(oPrinemex.Export_WMFile("W:\Invoices\2024\a.pdf", oOut))
            Assert.True(oPrinemex.Export_WMFile_DocID("W:\Invoices\2024\a.pdf", oOut, 1))
            For Each oName In {"a.pdf", "a_2.pdf", "a_3.pdf", "1.pdf"}
                Assert.Equal("PDF-1", File.ReadAllText(Path.Combine(oOut, oName)))
            Next
        End Using
    End Sub

    <Fact>
    Public Sub NewFileStream_OfAMissingSource_RemovesTheHalfMadeDocument()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            Assert.True(oPrinemex.NewFolder("W:\In\x.pdf", ".pdf"))
            ' NewFolder with an extension creates only W:\In. Importing from a missing source then
            ' fails and must leave neither a document entry nor a file in the store.
            Assert.False(oPrinemex.NewFileStream(oStore.Combine("missing.pdf"), "W:\In\x.pdf"))
            Assert.False(oPrinemex.TestFileExists("W:\In\x.pdf"))
            Assert.False(File.Exists(oStore.StoreFile("In", "x.pdf")))
        End Using
    End Sub

    <Fact>
    Public Sub NewFolder_StopsAtTheSegmentWithTheExtension()
        Using oStore As New TestStore()
            ' The first segment ending in the given extension, c.pdf, is taken as the file name,
            ' so folders are made only for A and B.
            Assert.True(oStore.Connect().NewFolder("W:\A\B\c.pdf", ".pdf"))
            Assert.True(Directory.Exists(oStore.StoreFile("A", "B")))
            Assert.False(Directory.Exists(oStore.StoreFile("A", "B", "c.pdf")))
        End Using
    End Sub

    <Fact>
    Public Sub SetFileIndex_OnAStandardDocument_TakesTheObjectType_AndWritesSingleListAndVectorValues()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            oStore.Import(oPrinemex, "W:\In\a.pdf")
            ' The document starts as Standard, so the first write gives it the object type
            ' Invoice. Later calls naming Contract leave that type unchanged, as the metadata
            ' check below requires.
            Assert.True(oPrinemex.SetFileIndex("W:\In\a.pdf", "DocNo", "42", "Invoice"))
            Assert.True(oPrinemex.SetFileIndex("W:\In\a.pdf", "Title", "Contract of May", "Contract"))
            Assert.True(oPrinemex.SetFileIndex("W:\In\a.pdf", "Tags", New List(Of String) From {"x", "y"}, "Contract"))
            ' A list write to the integer vector Numbers fails on the non-number x, while the
            ' single string 7 is accepted for the same index.
            Assert.False(oPrinemex.SetFileIndex("W:\In\a.pdf", "Numbers", New List(Of String) From {"x"}, "Contract"))
            Assert.True(oPrinemex.SetFileIndex("W:\In\a.pdf", "Numbers", "7", "Contract"))

            Assert.Contains("ObjectType=Invoice", oStore.Meta("In", "a.pdf"))
            Assert.Equal({"42"}, oPrinemex.GetIndexValue("W:\In\a.pdf", "DocNo"))
            Assert.Equal({"Contract of May"}, oPrinemex.GetIndexValue("W:\In\a.pdf", "Title"))
            Assert.Equal({"x", "y"}, oPrinemex.GetIndexValue("W:\In\a.pdf", "Tags"))
            Assert.Equal({"7"}, oPrinemex.GetIndexValue("W:\In\a.pdf", "Numbers"))
            ' A value that does not convert to DocNo's type and a missing file both give False.
            Assert.False(oPrinemex.SetFileIndex("W:\In\a.pdf", "DocNo", "not a number", "Invoice"))
            Assert.False(oPrinemex.SetFileIndex("W:\In\missing.pdf", "DocNo", "1", "Invoice"))
        End Using
    End Sub

    <Fact>
    Public Sub RemoveVectorIndexValue_RemovesOnlyTheValue_FromStringAndIntegerVectors_AndRefusesAScalarIndex()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            oStore.Import(oPrinemex, "W:\In\a.pdf")
            oPrinemex.SetFileIndex("W:\In\a.pdf", "Tags", New List(Of String) From {"A", "B", "A", "C"}, "Invoice")
            oPrinemex.SetFileIndex("W:\In\a.pdf", "Numbers", New List(Of String) From {"1", "2", "3"}, "Invoice")
            oPrinemex.SetFileIndex("W:\In\a.pdf", "Title", "T", "Invoice")

            ' Only the given value goes: removing B turns {A, B, A, C} into {A, A, C}, keeping the
            ' duplicate A. The integer vector drops 2 by its text, and the scalar Title refuses
            ' the removal.
            Assert.True(oPrinemex.RemoveVectorIndexValue("W:\In\a.pdf", "Tags", "B"))
            Assert.Equal({"A", "A", "C"}, oPrinemex.GetIndexValue("W:\In\a.pdf", "Tags"))
            Assert.True(oPrinemex.RemoveVectorIndexValue("W:\In\a.pdf", "Numbers", "2"))
            Assert.Equal({"1", "3"}, oPrinemex.GetIndexValue("W:\In\a.pdf", "Numbers"))
            Assert.False(oPrinemex.RemoveVectorIndexValue("W:\In\a.pdf", "Title", "T"))
        End Using
    End Sub

    <Fact>
    Public Sub GetVektorData_Combined_AppendsNewValues_WithAndWithoutTheDuplicateCheck()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            oStore.Import(oPrinemex, "W:\In\a.pdf")
            Dim oDocument = oPrinemex.GetFileByPath("W:\In\a.pdf")
            ' The new values hold a Nothing and a duplicate C, to show what each mode drops.
            Dim oNew As Object() = {"B", Nothing, "C", "C"}

            ' With the check on and Tags empty, Nothing and the second C are dropped, giving {B,
            ' C}. With the check off and only Nothing given, the result is Nothing, not an empty
            ' array.
            Assert.Equal(New Object() {"B", "C"}, oPrinemex.GetVektorData_Combined(oDocument, "Tags", oNew, True))
            Assert.Null(oPrinemex.GetVektorData_Combined(oDocument, "Tags", New Object() {Nothing}, False))

            oPrinemex.SetFileIndex("W:\In\a.pdf", "Tags", New List(Of String) From {"A", "B"}, "Invoice")
            oDocument = oPrinemex.GetFileByPath("W:\In\a.pdf")
            Assert.Equal(New Object() {"A", "B", "C"}, oPrinemex.GetVektorData_Combined(oDocument, "Tags", oNew, True))
            ' The stored {A, B} comes first. With the check, only C is added, once. Without it,
            ' every non-Nothing value is appended as given, giving A, B, B, C, C.
            Assert.Equal(New Object() {"A", "B", "B", "C", "C"}, oPrinemex.GetVektorData_Combined(oDocument, "Tags", oNew, False))
        End Using
    End Sub

    <Fact>
    Public Sub Versions_AreKept_AndVersionWMFilenameFindsTheNextFreeName()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            ' With no file yet, the name comes back unchanged, drive included. Once a.pdf and then
            ' a~2.pdf exist, the next free name is returned as a store path without drive: first
            ' a~2, then a~3.
            Assert.Equal("W:\In\a.pdf", oPrinemex.VersionWMFilename("W:\In\a.pdf", ".pdf"))
            oStore.Import(oPrinemex, "W:\In\a.pdf", "one")
            Assert.Equal("In\a~2.pdf", oPrinemex.VersionWMFilename("W:\In\a.pdf", ".pdf"))
            oStore.Import(oPrinemex, "W:\In\a~2.pdf")
            Assert.Equal("In\a~3.pdf", oPrinemex.VersionWMFilename("W:\In\a.pdf", ".pdf"))

            ' NewFileVersion keeps the previous content as a.pdf.wmv1 and records the comment
            ' under Version.1 in the metadata.
            Assert.True(oPrinemex.NewFileVersion("W:\In\a.pdf", "first"))
            Assert.Contains("Version.1=first", oStore.Meta("In", "a.pdf"))
            Assert.Equal("one", File.ReadAllText(oStore.StoreFile("In", "a.pdf.wmv1")))
            Assert.False(oPrinemex.NewFileVersion("W:\In\missing.pdf", "first"))
        End Using
    End Sub

    <Fact>
    Public Sub Lifecycle_SetsTheArchiveEndAndArchives()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            oStore.Import(oPrinemex, "W:\In\a.pdf")
            oStore.Import(oPrinemex, "W:\In\b.pdf")

            ' #1/15/2025# is month/day/year. Six "m" units give an archive end of 2025-07-15, and
            ' the document is archived.
            Assert.True(oPrinemex.NewLifecycle_Period("W:\In\a.pdf", #1/15/2025#, 6, "m"))
            Assert.Contains("Archived=True", oStore.Meta("In", "a.pdf"))
            Assert.Contains("PeriodEnd.2=2025-07-15T00:00:00.0000000", oStore.Meta("In", "a.pdf"))

            ' The unit "months" is refused, while NewLifecycle_PeriodTEST takes the end date
            ' directly as text.
            Assert.False(oPrinemex.NewLifecycle_Period("W:\In\b.pdf", #1/15/2025#, 6, "months"))
            Assert.True(oPrinemex.NewLifecycle_PeriodTEST("W:\In\b.pdf", "2099-01-31"))
            Assert.Contains("Archived=True", oStore.Meta("In", "b.pdf"))
            Assert.Contains("PeriodEnd.2=2099-01-31T00:00:00.0000000", oStore.Meta("In", "b.pdf"))
            Assert.False(oPrinemex.NewLifecycle_Period("W:\In\missing.pdf", #1/15/2025#, 6, "m"))
        End Using
    End Sub

    <Fact>
    Public Sub GetSearchDocuments_RunsQuickIndexAndObjectTypeProfiles()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            oStore.Import(oPrinemex, "W:\In\invoice-a.pdf")
            oStore.Import(oPrinemex, "W:\In\b.pdf")
            oPrinemex.SetFileIndex("W:\In\b.pdf", "DocNo", "42", "Invoice")
            oStore.Import(oPrinemex, "W:\Profiles\quick.wdf", "TargetProgID=WMOSrch.WMQuickSearch" & vbLf & "Text=INVOICE-")
            oStore.Import(oPrinemex, "W:\Profiles\index.wdf", "TargetProgID=WMOSrch.WMIndexSearch" & vbLf & "Index.DocNo=42")
            oStore.Import(oPrinemex, "W:\Profiles\type.wdf", "TargetProgID=WMOSrch.WMObjectTypeSearch" & vbLf & "ObjectType=Invoice")

            ' The quick search text INVOICE- matches the lower-case name invoice-a.pdf. Document
            ' ids follow import order, so invoice-a.pdf is 1 and b.pdf is 2.
            Dim oQuick = oPrinemex.GetSearchDocuments("W:\Profiles\quick.wdf", "dwDocID")
            Assert.Equal("\In\invoice-a.pdf", oQuick.Rows.Cast(Of DataRow).Single()("PATH"))
            Assert.Equal(1, oQuick.Rows(0)("DOCID"))
            Assert.Equal("\In\b.pdf", oPrinemex.GetSearchDocuments("W:\Profiles\index.wdf", "dwDocID").Rows.Cast(Of DataRow).Single()("PATH"))
            ' The object type search finds only b.pdf, the one document given the Invoice type. A
            ' missing profile gives an empty table, not Nothing.
            Assert.Equal(2, oPrinemex.GetSearchDocuments("W:\Profiles\type.wdf", "dwDocID").Rows.Cast(Of DataRow).Single()("DOCID"))
            Assert.Equal(0, oPrinemex.GetSearchDocuments("W:\Profiles\missing.wdf", "dwDocID").Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RemoveFile_AndSetFolderObjecttype()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            oStore.Import(oPrinemex, "W:\In\a.pdf")
            Assert.True(oPrinemex.RemoveFile("W:\In\a.pdf"))
            Assert.False(oPrinemex.TestFileExists("W:\In\a.pdf"))
            ' Removing a file that no longer exists still returns True.
            Assert.True(oPrinemex.RemoveFile("W:\In\a.pdf"))

            Assert.True(oPrinemex.SetFolderObjecttype("W:\In", "Contract"))
            Assert.Contains("ObjectType=Contract", oStore.Meta("In"))
            ' An unknown object type or a missing folder returns False.
            Assert.False(oPrinemex.SetFolderObjecttype("W:\In", "Unknown"))
            Assert.False(oPrinemex.SetFolderObjecttype("W:\Missing", "Contract"))
        End Using
    End Sub

    <Fact>
    Public Sub GetNormalizedPath_StripsDriveLetterAndBasePath_AndALeftoverDrive()
        Using oStore As New TestStore()
            ' With drive W and base path W:\DMS, GetNormalizedPath strips the drive, the base path
            ' (ignoring case), any other leftover drive such as X:, and the characters ? and *.
            ' GetCleanedPath drops < and > but keeps the drive.
            Dim oPrinemex As New Prinemex(oStore.LogConfig, False, "W", "W:\DMS", False, "localhost", Nothing, Nothing, Nothing)
            Assert.Equal("Invoices\a.pdf", oPrinemex.GetNormalizedPath("W:\Invoices\a.pdf"))
            Assert.Equal("Invoices\a.pdf", oPrinemex.GetNormalizedPath("w:\dms\Invoices\a.pdf"))
            Assert.Equal("Invoices\a.pdf", oPrinemex.GetNormalizedPath("X:\Invoices\a.pdf"))
            Assert.Equal("Invoices\ab.pdf", oPrinemex.GetNormalizedPath("X:\Invoices\a?b*.pdf"))
            Assert.Equal("W:\In\ab.pdf", oPrinemex.GetCleanedPath("W:\In\a<b>.pdf"))
        End Using
    End Sub

    <Fact>
    Public Sub Helpers_ConvertByTheBaseType_AndDetectVectors()
        ' The vector test is a bit test: 4098 And 4096 is nonzero, while 2 And 4096 is zero.
        Assert.True(Helpers.IsVectorIndex(4098))
        Assert.False(Helpers.IsVectorIndex(2))
        ' Base types 2, 4 and 5 go to CInt, CBool and CDate. Type 1 falls to Case Else and stays a
        ' string.
        Assert.Equal(5, Helpers.ConvertIndexValue(2, "5"))
        Assert.Equal(True, Helpers.ConvertIndexValue(4, "True"))
        Assert.Equal(#1/5/2024#, Helpers.ConvertIndexValue(5, "2024-01-05"))
        Assert.Equal("5", Helpers.ConvertIndexValue(1, "5"))
        ' ConvertVectorType first keeps the low twelve bits. 4098 gives 2, the Integer 5; 4099
        ' gives 3, which the CDbl branch turns into 2.5.
        Assert.Equal(5, Helpers.ConvertVectorType(4098, "5"))
        Assert.Equal(2.5, Helpers.ConvertVectorType(4099, "2.5"))
        ' CInt of x throws, and ThrowsAny accepts any exception type derived from Exception.
        Assert.ThrowsAny(Of Exception)(Function() Helpers.ConvertIndexValue(2, "x"))
    End Sub

End Class
