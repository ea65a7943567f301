Imports SelviRex.Modules.Prinemex

''' <summary>
''' Prinemex_alt is built without a LogConfig, from drive letter W and server localhost, and
''' optionally a user, password and domain. Each test first opens a TestStore in a Using block.
''' </summary>
Public Class PrinemexAltTests

    <Fact>
    Public Sub Constructor_AndBothNewSessionOverloads_LogIn()
        Using oStore As New TestStore()
            Dim oAlt As New Prinemex_alt("W", False, False, "localhost", "tester", "pw", "DOMAIN")
            Assert.True(oAlt.LoggedInSession)
            Assert.True(oAlt.NewSession("localhost").aLoggedin)
            Assert.True(oAlt.NewSession(Nothing, "tester", "pw", "DOMAIN").aLoggedin)
            ' An unknown user gives Nothing from NewSession and an object whose LoggedInSession is
            ' False. The ConnectionBuilder path of Prinemex throws SessionException instead.
            Assert.Null(oAlt.NewSession("localhost", "nobody", "pw", "DOMAIN"))
            Assert.False(New Prinemex_alt("W", False, False, "localhost", "nobody", "pw", "DOMAIN").LoggedInSession)
        End Using
    End Sub

    <Fact>
    Public Sub Definitions_AndExistenceChecks()
        Using oStore As New TestStore()
            Dim oAlt As New Prinemex_alt("W", False, False, "localhost")
            Assert.Equal({"Standard", "Invoice", "Contract"}, oAlt.GetObjecttypeNames())
            Assert.Equal({"Colors"}, oAlt.GetChoiceLists())
            Assert.Equal({"red", "green", "blue"}, oAlt.GetChoicelistItems("Colors"))
            Assert.Null(oAlt.GetChoicelistItems("Missing"))
            ' Indices come back in definition order here, while Prinemex.GetIndiciesByObjecttype
            ' lists the same names sorted.
            Assert.Equal({"Title", "DocNo", "Booked", "Tags", "Numbers"}, oAlt.GetIndicesByObjecttype("Invoice"))
            ' 4097 is the vector flag 4096 plus base type 1 of the Tags strings. An unknown index
            ' yields 0 rather than an error.
            Assert.Equal(4097, oAlt.GetTypeOfIndexAsInt("Tags"))
            Assert.Equal(0, oAlt.GetTypeOfIndexAsInt("Missing"))
            Assert.True(oAlt.TestWMUSerExists("tester"))
            Assert.True(oAlt.TestWMGroupExists("Admins"))
            Assert.False(oAlt.TestWMGroupExists("Nobody"))
        End Using
    End Sub

    <Fact>
    Public Sub NewFolder_CreatesNestedFolders_AndNewObjecttypeForFolderSetsTheTypeOnce()
        Using oStore As New TestStore()
            Dim oAlt As New Prinemex_alt("W", False, False, "localhost")
            Assert.True(oAlt.NewFolder("W:\A\B"))
            Assert.True(Directory.Exists(oStore.StoreFile("A", "B")))
            Assert.True(oAlt.TestFolderExists("W:\A\B"))
            Assert.False(oAlt.TestFolderExists("W:\B"))

            Assert.True(oAlt.NewObjecttypeForFolder("W:\A\B", "Invoice"))
            Assert.Contains("ObjectType=Invoice", oStore.Meta("A", "B"))
            ' The object type is set only once. A second type for the same folder, a missing
            ' folder and an unknown type all return False.
            Assert.False(oAlt.NewObjecttypeForFolder("W:\A\B", "Contract"))
            Assert.False(oAlt.NewObjecttypeForFolder("W:\Missing", "Contract"))
            Assert.False(oAlt.NewObjecttypeForFolder("W:\A", "Unknown"))
            ' A fresh session checks that folder A is left unlocked after these edits.
            Assert.False(oStore.Connect().Session.GetWMObjectByPath(LorleTia.WMEntity.WMEntityFolder, "A").aLocked)
        End Using
    End Sub

    <Fact>
    Public Sub NewIndexFile_WritesScalarAndVectorValues_AndRemoveVektorLinkDropsOne()
        Using oStore As New TestStore()
            oStore.Import(oStore.Connect(), "W:\In\a.pdf")
            Dim oAlt As New Prinemex_alt("W", False, False, "localhost")
            Assert.True(oAlt.TestWMFileExists("W:\In\a.pdf"))
            ' The value "1 250" is expected back as "1250" when read.
            Assert.True(oAlt.NewIndexFile("W:\In\a.pdf", "DocNo", {"1 250"}))
            Assert.False(oAlt.NewIndexFile("W:\In\a.pdf", "Missing", {"x"}))
            ' Tags is written A, then B and A, then A again, yet reads back only A and B: values
            ' already in the vector are not added twice.
            Assert.True(oAlt.NewIndexFile("W:\In\a.pdf", "Tags", {"A"}))
            Assert.True(oAlt.NewIndexFile("W:\In\a.pdf", "Tags", {"B", "A"}))
            Assert.True(oAlt.NewIndexFile("W:\In\a.pdf", "Tags", {"A"}))
            ' Amount is not among the Invoice indices, but the write still succeeds and lands in
            ' the store metadata as Index.Amount=12. An empty Title value or a missing file
            ' returns False.
            Assert.True(oAlt.NewIndexFile("W:\In\a.pdf", "Amount", {"12"}))
            Assert.True(oAlt.NewIndexFile("W:\In\a.pdf", "Numbers", {"7"}))
            Assert.True(oAlt.NewIndexFile("W:\In\a.pdf", "Numbers", {"8"}))
            Assert.False(oAlt.NewIndexFile("W:\In\a.pdf", "Title", {""}))
            Assert.False(oAlt.NewIndexFile("W:\In\missing.pdf", "Title", {"x"}))

            Assert.Equal({"1250"}, oAlt.GetValueforIndex("W:\In\a.pdf", "DocNo").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
            Assert.Equal({"A", "B"}, oAlt.GetValueforIndex("W:\In\a.pdf", "Tags").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
            Assert.Contains("Index.Amount=12", oStore.Meta("In", "a.pdf"))
            Assert.Equal(New Object() {"A", "B", "C"}, oAlt.Return_VektorArray(oAlt.GetWMObjectForFile("W:\In\a.pdf"), "Tags", New Object() {"B", "C"}, 4097))
            ' Return_VektorArray merges the stored vector with the new values. Tags {A, B} plus
            ' {B, C} gives {A, B, C}. For type 4098, stored {7, 8} plus "8" and "9" gives the
            ' Integers 7, 8, 9, converted through base type 2.
            Assert.Equal(New Object() {7, 8, 9}, oAlt.Return_VektorArray(oAlt.GetWMObjectForFile("W:\In\a.pdf"), "Numbers", New Object() {"8", "9"}, 4098))

            Assert.True(oAlt.REMOVE_VEKTOR_LINK("W:\In\a.pdf", "Tags", "A"))
            Assert.Equal({"B"}, oAlt.GetValueforIndex("W:\In\a.pdf", "Tags").Rows.Cast(Of DataRow).Select(Function(r) r(0)))
            ' Removing a value from the scalar DocNo index is refused with False.
            Assert.False(oAlt.REMOVE_VEKTOR_LINK("W:\In\a.pdf", "DocNo", "1250"))
        End Using
    End Sub

    <Fact>
    Public Sub NewVersion_GetSearchDocuments_AndRemFileWithItsVersions()
        Using oStore As New TestStore()
            Dim oPrinemex = oStore.Connect()
            oStore.Import(oPrinemex, "W:\In\a.pdf")
            oPrinemex.SetFileIndex("W:\In\a.pdf", "DocNo", "42", "Invoice")
            ' The profile names its target ProgID in mixed case, yet it still runs as an index
            ' search.
            oStore.Import(oPrinemex, "W:\Profiles\Open.wdf", "TargetProgID=WMOSrch.WMIndexSearch" & vbLf & "Index.DocNo=42")
            Dim oAlt As New Prinemex_alt("W", False, False, "localhost")
            ' A failed NewSession leaves the object's own session usable for the calls below.
            Assert.Null(oAlt.NewSession("localhost", "nobody", "pw", "DOMAIN"))

            ' The profile path is passed without a drive letter, and this class returns its result
            ' in the columns DOC_ID and PATH.
            Dim oFound = oAlt.GetSearchDocuments("\Profiles\Open.wdf", "dwDocID").Rows.Cast(Of DataRow).Single()
            Assert.Equal(1, oFound("DOC_ID"))
            Assert.Equal("\In\a.pdf", oFound("PATH"))

            Assert.True(oAlt.NewVersion("W:\In\a.pdf", "first"))
            Assert.True(File.Exists(oStore.StoreFile("In", "a.pdf.wmv1")))
            Assert.True(oAlt.RemFile("W:\In\a.pdf"))
            ' RemFile removes the document together with its version file a.pdf.wmv1, leaving no
            ' files in the In folder. A second RemFile and a NewVersion on the removed document
            ' both return False.
            Assert.Empty(Directory.GetFiles(oStore.StoreFile("In")))
            Assert.False(oAlt.RemFile("W:\In\a.pdf"))
            Assert.False(oAlt.NewVersion("W:\In\a.pdf", "again"))
        End Using
    End Sub

End Class
