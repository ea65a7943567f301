Imports System.Runtime.InteropServices
Imports LorleTia
Imports SelviRex.Modules.Logging

''' <summary>
''' Collection of methods to interact with prinemex storage system
''' </summary>
''' <remarks></remarks>
Public Class Prinemex_alt
    Inherits Constants
    Private Shared Logger As NLog.Logger = NLog.LogManager.GetCurrentClassLogger()
    Private ServerBrowser As WMOBRWSLib.IServerBrowser
    Private CurrentController As WMOSRCHLib.WMOSearchController
    Private CurrentSession As WMSession
    Private CurrentConnect As WMCNNCTDLLLib.WMConnect
    Private CurrentServer As String
    Private CurrentObjecttypes As WMObjects


    ''' <summary>
    ''' Gets whether the session should be reconnected when a client requires it
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property ReconnectSession As Boolean

    ''' <summary>
    ''' Gets the letter to use for the virtual prinemex drive
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property DriveLetter As String

    ''' <summary>
    ''' Gets whether the underlying wrapper class should support 64bit
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public ReadOnly Property Support64Bit As Boolean

    ''' <summary>
    ''' A flag is set when logging into the session
    ''' </summary>
    ''' <value></value>
    ''' <returns>Boolean flag</returns>
    ''' <remarks>If the login of the session failed, the flag won't have been set to true</remarks>
    Public Property LoggedInSession As Boolean = False

    ''' <summary>
    ''' Initializes a new instance of the <see cref="Prinemex"/> class
    ''' </summary>
    ''' <param name="DriveLetter">A letter to use for the virtual drive</param>
    ''' <param name="ReconnectSession">A flag to set whether the connection should be reconnected</param>
    ''' <param name="Support64Bit">A flag to set whether 64bit should be supported</param>
    ''' <remarks>Needs to be called for the class to work properly as it will create the session and thus allows to access the prinemex storage system</remarks>
    Public Sub New(Optional ByVal DriveLetter As String = "W", Optional ByVal ReconnectSession As Boolean = False, Optional ByVal Support64Bit As Boolean = False, Optional ByVal ServerName As String = Nothing, Optional ByVal UserName As String = Nothing, Optional ByVal UserPass As String = Nothing, Optional ByVal UserDomain As String = Nothing)
        Dim session As LorleTia.WMSession

        Try
            ' The underscore fields back the read-only properties, and the shown code assigns them
            ' only here.
            Me._DriveLetter = DriveLetter
            Me._ReconnectSession = ReconnectSession
            Me._Support64Bit = Support64Bit
            session = NewSession(ServerName, UserName, UserPass, UserDomain)
            ' If NewSession returns Nothing, the exception thrown here is caught and logged
            ' further down, so the instance still exists with CurrentSession left as Nothing.
            ' Every public method then fails its TestLoggedInSession check and returns its failure
            ' value.
            If session Is Nothing Then
                Throw New Exception("Login failed")
            Else
                CurrentSession = session
                LoggedInSession = True
                ' CurrentServer keeps the argument as passed, so it stays Nothing when the server
                ' name came from the client. The four-argument NewSession does not store the
                ' resolved name.
                CurrentServer = ServerName
                ' Object types are read once per instance and cached. GetObjecttypeNames lists
                ' this snapshot, so types added on the server later are not seen until a new
                ' instance is created.
                CurrentObjecttypes = GetObjectTypes()
            End If
        Catch ex As Exception
            Logger.Error(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new WMSession
    ''' </summary>
    ''' <remarks></remarks>
    Public Function NewSession(Optional ByVal serverName As String = Nothing) As LorleTia.WMSession
        Dim svrBrowser As WMOBRWSLib.ServerBrowser
        Dim connect As WMCNNCTDLLLib.WMConnect
        Dim session As LorleTia.WMSession
        Dim idnt As WMOTOOLLib.WMUserIdentity


        'Get necessary objects
        Try
            svrBrowser = New WMOBRWSLib.ServerBrowser
            connect = New WMCNNCTDLLLib.WMConnect
            Logger.Info("Successfully created prinemex objects")
        Catch ex As Exception
            Logger.Error(ex, "Error while creating prinemex objects")
            Return Nothing
        End Try

        'Get servername
        Try
            If (serverName Is Nothing OrElse serverName.Length = 0) Then _
                serverName = svrBrowser.GetCurrentServer()
        Catch ex As Exception
            Logger.Error(ex, "Error while getting current server")
            Return Nothing
        End Try

        'Create prinemex IdentiyObject
        Try
            idnt = New WMOTOOLLib.WMUserIdentity
            idnt.aServerName = serverName
        Catch ex As Exception
            Logger.Error(ex, "Error while creating user identity")
            Return Nothing
        End Try

        Try
            session = connect.Login(idnt)
            ' This overload stores the resolved server in CurrentServer itself, and it returns the
            ' session without switching events or checking aLoggedin.
            Me.CurrentServer = serverName
            Me.CurrentConnect = connect
            Return session
        Catch ex As Exception
            Logger.Error(ex, "Error while logging in")
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Creates a new WMSession
    ''' </summary>
    ''' <remarks></remarks>
    Public Function NewSession(Optional ByVal serverName As String = Nothing,
                               Optional ByVal userName As String = Nothing,
                               Optional ByVal password As String = Nothing,
                               Optional ByVal domain As String = Nothing) _
        As LorleTia.WMSession

        Dim svrBrowser As WMOBRWSLib.ServerBrowser
        Dim connect As WMCNNCTDLLLib.WMConnect
        Dim session As LorleTia.WMSession
        Dim idnt As WMOTOOLLib.WMUserIdentity
        Dim impersonated As Boolean
        Dim serverFromClient As Boolean

        'Get necessary objects
        Try
            svrBrowser = New WMOBRWSLib.ServerBrowser
            connect = New WMCNNCTDLLLib.WMConnect
            Logger.Info("Successfully created prinemex objects")
        Catch ex As Exception
            Logger.Error(ex, "Error while creating prinemex objects")
            Return Nothing
        End Try

        'Get servername
        Try
            If (serverName Is Nothing OrElse serverName.Length = 0) Then
                serverName = svrBrowser.GetCurrentServer()
                serverFromClient = True
            Else
                serverFromClient = False
            End If
        Catch ex As Exception
            Logger.Error(ex, "Error while getting Servername")
            Return Nothing
        End Try

        Logger.Info("Servername: {0}", serverName)
        Logger.Info("Servername aquired from client: {0}", serverFromClient)


        'Create prinemex IdentiyObject
        If (Not userName Is Nothing And Not password Is Nothing And Not domain Is Nothing) Then

            'Set impersonated flag
            impersonated = True

            'Create the new impersonation
            idnt = New WMOTOOLLib.WMUserIdentity
            ' This branch runs only when userName, password and domain are all non-Nothing. If any
            ' one of them is missing, the login falls back to the Windows account the process runs
            ' under.
            idnt.aServerName = serverName
            idnt.aUserName = userName
            idnt.aPassword = password
            idnt.aDomain = domain

            ' ModuleId is changed only for the impersonated login; the plain login leaves the
            ' WMConnect default in place.
            connect.ModuleId = 9

            Logger.Info("Impersonated Login: True")
            Logger.Info("Username: {0}", userName)
            Logger.Info("Domain: {0}", domain)

        Else

            'Set impersonated flag
            impersonated = False

            'Create the new login
            idnt = New WMOTOOLLib.WMUserIdentity
            idnt.aServerName = serverName


            Logger.Info("Impersonated Login: False")
            Logger.Info("Username: {0}", Environment.UserName)
            Logger.Info("Domain: {0}", Environment.UserDomainName)

        End If

        Try
            session = connect.Login(idnt)
        Catch ex As Exception
            Logger.Error(ex, "Error while logging in")
            Return Nothing
        End Try

        Try

            ' Events are switched off right after login. If that call fails, the session is
            ' discarded and Nothing is returned even though Login succeeded.
            session.SwitchEvents(WMCOMEvent.ALL, False)
        Catch ex As Exception
            Logger.Error(ex, "Could not SwitchEvents")
            Return Nothing
        End Try

        ' Login can hand back a session object without a logged-in user, so aLoggedin is checked
        ' before the session is returned.
        If session.aLoggedin = True Then
            ' GetSearchDocuments logs its search sessions in through this connection.
            CurrentConnect = connect
            Return session
        Else

            'logged in but we still could not create a real login
            'So stop here
            Logger.Warn("Session created but user {0} could not be logged in", Environment.UserName)
            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' Gets the defined prinemex object types
    ''' </summary>
    ''' <returns>null if an error occured otherwise all object types</returns>
    ''' <remarks>The object types are important for the creation of new folders inside the prinemex storage.</remarks>
    Private Function GetObjectTypes() As WMObjects
        Try
            ' Only object types of the document entity are loaded.
            Return CurrentSession.GetWMObjectTypes(WMEntity.ENTITY_DOCUMENT)
        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Gets a list containing the object type names
    ''' </summary>
    ''' <returns>null if an error occured</returns>
    ''' <remarks></remarks>
    Public Function GetObjecttypeNames() As List(Of String)
        Dim objtypeNames As List(Of String) = New List(Of String)

        Try

            ' If the cached object types are Nothing, Count throws and the method returns Nothing.
            For i As Integer = 0 To CurrentObjecttypes.Count - 1
                objtypeNames.Add(CurrentObjecttypes.Item(i).aName)
            Next

            Return objtypeNames

        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Normalizes a path for prinemex use
    ''' </summary>
    ''' <param name="path"></param>
    ''' <returns>The normalized path</returns>
    ''' <remarks>A prinemex path usually starts with (and if you are using UNC-names always starts with) the servername. If you use feature 'Prinemex Drive' you have also drives as a part of your path. This should be normalized in order to access prinemex objects directly using the objectcollection.</remarks>
    Private Function NormalizePath(path As String)
        Dim ret As String = path

        ' Strips the drive prefix by position: with DriveLetter "W", "w:\Archive\a.pdf" becomes
        ' "\Archive\a.pdf". Paths that already start with "\", and paths without the letter and
        ' its colon in front, come back unchanged.
        If (Not path.StartsWith("\") And path.ToUpper.StartsWith(DriveLetter.ToUpper & ":")) Then
            ret = path.Substring(2)
        End If

        Return ret
    End Function

    ''' <summary>
    ''' Create new folders in prinemex storage
    ''' </summary>
    ''' <param name="folderpath">Folderpath</param>
    ''' <returns>True if all folders were created (even if they alled ready exist) false if an error occured</returns>
    ''' <remarks></remarks>
    Public Function NewFolder(ByVal folderpath As String)
        Dim folder As String
        Dim subpath As String = ""

        Try
            If (Not TestLoggedInSession()) Then Return False

            folderpath = NormalizePath(folderpath)

            ' Each segment is created below the ones before it.
            For Each folder In folderpath.Split("\")
                subpath &= folder & "\"
                If TestFolderExists(subpath) = False Then

                    Try
                        ' The first segment that cannot be created ends the call with False, and
                        ' segments created before it remain.
                        CurrentSession.GetNewWMObjectFS(WMENTITY.ENTITY_FOLDER, subpath, WMOBJECTEDITMODE.EDIT_NONE)
                    Catch ex As Exception
                        Logger.Error(ex)
                        Return False
                    End Try
                End If
            Next

            Return True

        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates an Indextemplate for an existing prinemex file
    ''' </summary>
    ''' <param name="WMFile">Virtual prinemex file of the file we want to index</param>
    ''' <param name="indexname">Prinemex indexname</param>
    ''' <param name="aValues">The value for the index, always given as an array of strings</param>
    ''' <returns>True if the index was created successfuly, false if an error occured</returns>
    ''' <remarks></remarks>
    Public Function NewIndexFile(ByVal WMFile As String, ByVal indexname As String, ByVal aValues() As String) As Boolean

        If (Not TestLoggedInSession()) Then Return False

        'Check if prinemex object for given file exists and create it
        Dim intWMDoc As LorleTia.WMObject = GetWMObjectForFile(WMFile)
        If (IsNothing(intWMDoc)) Then Return False

        Dim value_index As Integer = 1

        'Check if we can aquire a lock for the prinemex object
        'Usually the write to the object would fail when locked by some other process, but in some cases this may result in an avoidable error
        Try
            ' An object that is already locked is left untouched, and the call returns False
            ' without writing.
            If (intWMDoc.aLocked = False) Then
                intWMDoc.lock()
            Else
                Logger.Info("WMDoc is locked already!")
                Return False
            End If


            'Check if we need indexing for this file. Index won't be set when the value is empty
            If aValues.Length = 1 And aValues(0) = "" Then
                ' And evaluates both operands, so an empty aValues array throws at aValues(0) and
                ' ends in the outer Catch, which saves, unlocks and returns False. A single empty
                ' string counts as nothing to write and also returns False.
                Logger.Info("Indexvalue is empty - No indexing")
                intWMDoc.unlock()
                Return False
            End If

            Logger.Info("Indexing of index '" & indexname)

            'Get the indextype. Will be used to fill the value correctly depending on the indextype
            Dim prinemexIndex As Object, formattedValue As String, newObject As Object
            Dim vectorindex As Boolean

            Try
                prinemexIndex = CurrentSession.GetWMObjectByName(WMENTITY.ENTITY_INDEX, indexname).GetVariableValue("dwAttrType")
            Catch ex As Exception
                Logger.Error(ex)
                intWMDoc.unlock()
                Return False
            End Try


            'Prepare the variables used inside the loop
            ' Scalar index types use only aValues(0); any further elements are ignored.
            formattedValue = aValues(0)
            newObject = Nothing
            vectorindex = False


            Logger.Info("type of prinemexIndex: " + prinemexIndex.ToString)

            Select Case prinemexIndex

                Case Prinemex.WMObjectVariableValueTypeString
                    newObject = formattedValue

                Case Prinemex.WMObjectVariableValueTypeInteger
                    ' Spaces are removed before conversion, so "1 250" becomes 1250. CInt then
                    ' throws on anything non-numeric, and the outer Catch turns that into False.
                    formattedValue = formattedValue.Replace(" ", "")
                    newObject = CInt(formattedValue)

                Case Prinemex.WMObjectVariableValueTypeFloat
                    ' CDbl parses with the current culture, so the decimal separator of the input
                    ' must match it.
                    formattedValue = formattedValue.Replace(" ", "")
                    newObject = CDbl(formattedValue)

                Case Prinemex.WMObjectVariableValueTypeFixedPoint
                    formattedValue = formattedValue.Replace(" ", "")
                    newObject = CDbl(formattedValue)

                Case Prinemex.WMObjectVariableValueTypeBoolean
                    newObject = CBool(formattedValue)

                Case Prinemex.WMObjectVariableValueTypeDate
                    newObject = formattedValue

                Case Prinemex.WMObjectVariableValueTypeTime
                    newObject = CDbl(formattedValue)

                Case Prinemex.WMObjectVariableValueTypeCurrency
                    ' CurrencyWrapper makes COM interop pass the Decimal as a currency variant
                    ' instead of a plain decimal.
                    newObject = New CurrencyWrapper(CDec(formattedValue))

                Case Prinemex.WMObjectVariableValueTypeVariant
                    newObject = formattedValue

                Case INDEX_TYPE_FULLTEXT
                    newObject = formattedValue

                ' Vector types only set the flag here; each element is converted in the vector
                ' branch below.
                Case INDEX_TYPE_VECTOR_STRING, INDEX_TYPE_VECTOR_INTEGER, INDEX_TYPE_VECTOR_FLOAT, INDEX_TYPE_VECTOR_BOOLEAN, INDEX_TYPE_VECTOR_DATE,
                        INDEX_TYPE_VECTOR_DATE_TIME, INDEX_TYPE_VECTOR_INTEGER_64BIT, INDEX_TYPE_HASH
                    vectorindex = True
                Case Else
                    ' Type codes not listed above fall through to here and write an empty string.
                    newObject = ""
            End Select

            'Handle Non-Vector Values
            If vectorindex = False Then

                If Not newObject.ToString Is Nothing Then
                    Logger.Info("Converted value is: " & newObject.ToString)
                End If

                If vectorindex = False Then
                    Try
                        If Not newObject.ToString Is Nothing Then
                            Logger.Info("Now: oWMFile.SetVariableValue(" & indexname & ", " & newObject.ToString & ")")
                            intWMDoc.SetVariableValue(indexname, newObject)

                            intWMDoc.Save()
                            Logger.Info("Index has been written!")
                        Else
                            Logger.Info("No indexvalue exists!")
                        End If
                    Catch ex As Exception
                        Logger.Error(ex)
                        ' On a failed write the object is still saved and then unlocked, so the
                        ' lock taken above is released.
                        intWMDoc.Save()
                        intWMDoc.unlock()
                        Return False
                    End Try
                End If

            Else

                Logger.Info("Vectorfield: Preparing of Array!")


                Dim noval As Integer = aValues.Length
                Dim intVektorValues() As Object

                ' The values of aValues are merged with the values already stored rather than
                ' replacing them.
                If (noval = 1) Then
                    Logger.Info("Vectorfield will be filled with ONE VALUE!")
                    ReDim intVektorValues(0)

                    intVektorValues(0) = Helpers.ConvertVectorType(prinemexIndex, formattedValue)
                    Logger.Info("Converted Value: " & intVektorValues(0).ToString)
                Else
                    intVektorValues = aValues
                End If

                ' Return_VektorArray yields the stored values followed by the new ones that are
                ' not already present, or Nothing on failure, in which case nothing is written
                ' and False is returned.
                Dim intVektorFieldValues() As Object = Return_VektorArray(intWMDoc, indexname, intVektorValues, prinemexIndex)
                If Not intVektorFieldValues Is Nothing Then
                    ReDim intVektorValues(intVektorFieldValues.Length - 1)
                    Array.Copy(intVektorFieldValues, intVektorValues, intVektorFieldValues.Length)
                    intWMDoc.SetVariableValue(indexname, intVektorValues)
                    Logger.Info("Vectorindex has been written!")
                    intWMDoc.Save()
                Else
                    intWMDoc.unlock()
                    Return False
                End If
            End If

            ' Unlock comes after Save, so the written value is persisted while the lock is still
            ' held.
            intWMDoc.unlock()
            Logger.Info("...and unlock")
            Return True

        Catch ex As Exception
            Logger.Error(ex)
            intWMDoc.Save()
            intWMDoc.unlock()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Locks a prinemex object so it doesn't get written.
    ''' </summary>
    ''' <param name="oWMFile">WMObject type File</param>
    ''' <returns>True if the file was locked successfully, false if an error occured</returns>
    ''' <remarks>This avoids multiple processes accessing the same object at the same time.</remarks>
    Private Function NewLockWMFile(ByVal oWMFile As LorleTia.WMObject) As Boolean
        Try
            oWMFile.lock()
            Return True
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Sets an Objecttype for an prinemex folder
    ''' </summary>
    ''' <param name="folderpath">Prinemex Folderpath</param>
    ''' <param name="folderObjecttype">User friendly name for prinemex objecttype</param>
    ''' <returns>True if the object type was set successfully, false if an error occured</returns>
    ''' <remarks></remarks>
    Public Function NewObjecttypeForFolder(ByVal folderpath As String, ByVal folderObjecttype As String) As Boolean
        Dim myfolder As LorleTia.WMObject = Nothing

        Try
            If (Not TestLoggedInSession()) Then Return False

            Dim objTypeSet As Boolean = False

            folderpath = NormalizePath(folderpath)

            'Check if prinemex folder exists
            If TestFolderExists(folderpath) = True Then

                'Get folder from prinemex by path if it exists
                myfolder = CurrentSession.GetWMObjectByPath(WMENTITY.ENTITY_FOLDER, folderpath)

                'Check if we can aquire a lock for the prinemex object
                Try
                    ' A failed lock is ignored, and the change below is attempted without a lock.
                    myfolder.lock()
                Catch ex As Exception
                    'just don't lock. Bad hack but whatever
                End Try


                'check whether an objecttype is already set to use the prinemex logic for the standard prinemex object type
                'If no special type is set, use the standard prinemex object type
                If myfolder.aObjectType.aName = OBJECT_TYPE_DEFAULT Then
                    ' The type is replaced only while the folder still has OBJECT_TYPE_DEFAULT, so
                    ' an existing specific type is never overwritten.
                    myfolder.aObjectType = CurrentSession.GetWMObjectByName(WMENTITY.ENTITY_OBJTYPE, folderObjecttype)
                    Logger.Info("Objecttype has been set")
                    objTypeSet = True
                Else
                    If Not myfolder.aObjectType.aName = OBJECT_TYPE_DEFAULT Then Logger.Warn("An Objecttype has already been set!")
                End If

                'Save changes
                Try
                    ' A failed Save unlocks the folder and returns False without logging.
                    myfolder.Save()
                Catch ex As Exception
                    myfolder.unlock()
                    Return False
                End Try

                'and unlock
                Try
                    myfolder.unlock()
                Catch ex As Exception
                End Try
            End If

            ' True only when the type was changed here. A missing folder, or one that already had
            ' a type, gives False.
            Return objTypeSet

        Catch ex As Exception
            Logger.Error(ex)
            If Not IsNothing(myfolder) AndAlso myfolder.aLocked Then myfolder.unlock()
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Creates a new file version for a prinemex file object
    ''' </summary>
    ''' <param name="WMPath">Prinemex path without servername or drive</param>
    ''' <param name="Comment">Comment that will be saved inside the new version</param>
    ''' <returns>True if the file is versionized, false if an error occured</returns>
    ''' <remarks></remarks>
    Public Function NewVersion(ByVal WMPath As String, ByVal Comment As String)
        Try
            If (Not TestLoggedInSession()) Then Return False

            WMPath = NormalizePath(WMPath)

            Dim myFile As LorleTia.WMObject
            Try
                ' A path that cannot be resolved returns False with a warning rather than an error
                ' log.
                myFile = CurrentSession.GetWMObjectByPath(WMENTITY.ENTITY_DOCUMENT, WMPath)
            Catch ex As Exception
                Logger.Warn("Could not create WMObject in Create_Version for file '" & WMPath & "': " & ex.Message)
                Return False
            End Try

            myFile.CreateVersion2(False, HISTORY_NEW_FROM_VERSION, Comment)
            Return True

        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Gets a collection of all prinemex choicelists
    ''' </summary>
    ''' <returns>A list of all prinemex choicelists names. Null if an error occured.</returns>
    ''' <remarks></remarks>
    Public Function GetChoiceLists() As List(Of String)
        Dim ls_Choicelists = New List(Of String)

        ' Returns an empty list, never Nothing, both without a session and on error.
        If Not (TestLoggedInSession()) Then Return ls_Choicelists

        Try
            Dim vChoicelists As WMObjects = CurrentSession.GetAllObjects(WMEntity.ENTITY_CHOICELIST)
            Dim iChoicelist As IWMObject2
            For Each iChoicelist In vChoicelists
                ls_Choicelists.Add(iChoicelist.aName)
            Next

            Return ls_Choicelists
        Catch ex As Exception
            Logger.Error(ex)
            Return ls_Choicelists
        End Try

    End Function

    ''' <summary>
    ''' Gets all prinemex indices for an objecttype
    ''' </summary>
    ''' <param name="ObjecttypeName">Objecttype name of which the related indices should be collected</param>
    ''' <returns>A list of prinemex indices for an objecttype</returns>
    ''' <remarks></remarks>
    Public Function GetIndicesByObjecttype(ByVal ObjecttypeName As String) As List(Of String)
        Try
            ' Returns Nothing here, not an empty list, when no session is active.
            If (Not TestLoggedInSession()) Then Return Nothing

            Dim idxName As WMObject
            Dim obj As WMObject = CurrentSession.GetWMObjectByName(WMENTITY.ENTITY_OBJTYPE, ObjecttypeName)
            Dim oAttributes As WMObjectRelation = obj.GetWMObjectRelationByName("TypeAttributes")
            Dim oAttribute As WMObject
            Dim ls_indexNames As New List(Of String)

            For i = 0 To oAttributes.Count - 1
                oAttribute = oAttributes.Item(i)
                Dim oAttributRelation As WMObjectRelation = oAttribute.GetWMObjectRelationByName("Attribute")
                ' Only the first object of each "Attribute" relation is taken as the index name
                ' for that type attribute.
                idxName = oAttributRelation.Item(0)
                ls_indexNames.Add(idxName.aName)
            Next

            Return ls_indexNames

        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try
    End Function


    ''' <summary>
    ''' Gets all values of a choicelist
    ''' </summary>
    ''' <param name="NameChoicelist">Name of the choicelist of which we want the values</param>
    ''' <returns>List of values for the given choicelist, Nothing if an error occurs</returns>
    ''' <remarks></remarks>
    Public Function GetChoicelistItems(ByVal NameChoicelist As String) As List(Of String)
        Dim chcListItems = New List(Of String)
        If Not (TestLoggedInSession()) Then Return Nothing

        Dim ivChoicelist As WMObject

        'Choicelist can only be accessed via this double step to avoid problems with objecttype casting
        Try
            Dim session As IWMSession2 = CurrentSession
            ivChoicelist = session.GetWMObjectByName(WMENTITY.ENTITY_CHOICELIST, NameChoicelist)
        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try

        Try
            Dim vListitems = ivChoicelist.GetVariableValue("vItems")
            ' A choicelist without vItems gives an empty list; lookup or read errors give Nothing.
            If vListitems Is Nothing Then Return chcListItems

            For Each sListItem In CType(vListitems, IEnumerable)
                chcListItems.Add(CStr(sListItem))
            Next


        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try

        Return chcListItems

    End Function

    ''' <summary>
    ''' Get all search profiles for a given prinemex file
    ''' </summary>
    ''' <param name="wdfLocation">Prinemex virtual location of the prinemex search profile file</param>
    ''' <param name="NameIndexDocID">Name for the prinemex index containing the DocID</param>
    ''' <returns>List of values for the given choicelist, Nothing if an error occurs</returns>
    ''' <remarks></remarks>
    Public Function GetSearchDocuments(ByVal wdfLocation As String, ByVal NameIndexDocID As String) As DataTable
        ' The same two-column table is returned on every path, including failures, so an error
        ' cannot be told apart from an empty result by the return value.
        Dim dt_prinemexReturnValues As DataTable = New DataTable
        dt_prinemexReturnValues.Columns.Add("DOC_ID", GetType(Integer))
        dt_prinemexReturnValues.Columns.Add("PATH", GetType(String))

        If Not (TestLoggedInSession()) Then Return dt_prinemexReturnValues

        If TestWMFileExists(wdfLocation) = False Then Return dt_prinemexReturnValues

        ' The location is split at its last backslash, so "\Profiles\Open.wdf" gives sharedName
        ' "Open.wdf" and searchProfilePath "\Profiles\", keeping the trailing backslash.
        Try

            'compute shared name of the wdf file
            Dim sharedName = wdfLocation.Substring(wdfLocation.LastIndexOf("\") + 1)
            'compute search profile path by substracting shared name
            Dim searchProfilePath = wdfLocation.Substring(0, wdfLocation.Length - sharedName.Length)

            'Create a new searchcontroller object to be used for all searchtypes
            CurrentController = New WMOSRCHLib.WMOSearchController

            'Loads searchprofile information from db
            CurrentController.CheckSearchProfile(wdfLocation.ToLower)

            'Gets the required search type and searchsettings
            Dim targetProgId = CurrentController.SearchProfileTargetProgID 'Name of the searchtype
            Dim searchProfileSettings = CurrentController.SearchProfileExSettings 'Searchsettings

            If searchProfileSettings = 0 Then searchProfileSettings = 7 'Quicksearch default value from prinemex

            Dim obj_WMSearchObj

            'Create the necessary prinemex objects depending on our searchtype
            Dim obj_quickSearch As WMOSRCHLib.WMQuickSearch = CreateObject("WMOSrch.WMQuickSearch")
            ' All three search objects are created on every call, and only the one matching the
            ' profile's target ProgID is used.
            Dim obj_indexSearch As WMOSRCHLib.WMIndexSearch = CreateObject("WMOSrch.WMIndexSearch")
            Dim obj_objTypeSearch As WMOSRCHLib.WMObjectTypeSearch = CreateObject("WMOSrch.WMObjectTypeSearch")

            'Take appropriate actions depending on our current searchtype
            Dim searchProfileTarget = targetProgId.ToString.ToUpper
            ' The ProgID is upper-cased before matching, so the SEARCH_TYPE constants are compared
            ' against that upper-case form.
            Select Case searchProfileTarget
                'Initialize the prinemex quicksearch object
                Case Constants.SEARCH_TYPE_QUICK_SEARCH
                    'Connect the quicksearch object to the current prinemex session
                    obj_quickSearch.WMSession = CreateObject("Prinemex.WMSession", CurrentServer)
                    'If we would external login the WMSession single signon would not work as it should.
                    'So we manually have to login the WMSession using WMConnect
                    CurrentConnect.LoginSession(obj_quickSearch.WMSession)

                    'Check if there is already an search attached to quicksearch object and clear it
                    obj_quickSearch.ClearSearch()

                    'Set searchprofile properties
                    obj_quickSearch.SearchProfilePath = searchProfilePath
                    obj_quickSearch.LoadSearchProfile(sharedName)

                    'Get the search object from prinemex
                    'Pass it to the next step where the search should be executed
                    'This should not be done inside this case block as it will be used for all searchtypes
                    obj_WMSearchObj = obj_quickSearch.GetSearch

                Case Constants.SEARCH_TYPE_INDEX_SEARCH
                    'Connect the indexsearch object to the current prinemex session
                    obj_indexSearch.WMSession = CreateObject("Prinemex.WMSession", CurrentServer)
                    'If we would external login the WMSession single signon would not work as it should.
                    'So we manually have to login the WMSession using WMConnect
                    CurrentConnect.LoginSession(obj_indexSearch.WMSession)

                    'Check if there is already an search attached to indexsearch object and clear it
                    obj_indexSearch.ClearSearch()

                    'Set searchprofile properties
                    obj_indexSearch.SearchProfilePath = searchProfilePath
                    obj_indexSearch.LoadSearchProfile(sharedName)

                    'Get the search object from prinemex
                    'Pass it to the next step where the search should be executed
                    'This should not be done inside this case block as it will be used for all searchtypes
                    obj_WMSearchObj = obj_indexSearch.GetSearch

                Case Constants.SEARCH_TYPE_OBJECTTYPE_SEARCH
                    'Connect the objecttypesearch object to the current prinemex session
                    obj_objTypeSearch.WMSession = CreateObject("Prinemex.WMSession", CurrentServer)
                    'If we would external login the WMSession single signon would not work as it should.
                    'So we manually have to login the WMSession using WMConnect
                    CurrentConnect.LoginSession(obj_objTypeSearch.WMSession)

                    'Check if there is already an search attached to objecttypesearch object and clear it
                    obj_objTypeSearch.ClearSearch()

                    'Set searchprofile properties
                    obj_objTypeSearch.SearchProfilePath = searchProfilePath
                    obj_objTypeSearch.LoadSearchProfile(sharedName)

                    'Get the search object from prinemex
                    'Pass it to the next step where the search should be executed
                    'This should not be done inside this case block as it will be used for all searchtypes
                    obj_WMSearchObj = obj_objTypeSearch.GetSearch

                ' An unknown search type returns the table with only its DOC_ID and PATH columns.
                Case Else
                    Logger.Warn("No valid WM-SearchType")
                    Return dt_prinemexReturnValues
            End Select

            Dim itm_wmSearchResults = obj_WMSearchObj.Execute

            ' With no hits the table is returned with its columns and no rows.
            If (itm_wmSearchResults.Count > 0) Then
                'Loop through the list of prinemex results
                For Each documents As WMObject In itm_wmSearchResults
                    ' DOC_ID is an Integer column, so an index value that cannot be converted
                    ' throws while the row is added; the Catch then returns the rows added so far.
                    Dim docPath As String = documents.aPath
                    'Primary keys - documernt id
                    Dim intDOCID = documents.GetVariableValue(NameIndexDocID)

                    Logger.Info("Adding DocInfo for DocID: " & intDOCID.ToString)
                    'Insert new row containing the currently processed DocID and aPath(virtual prinemex path)
                    dt_prinemexReturnValues.Rows.Add(intDOCID, docPath)

                Next
                'Properly commit the changes we made in the loop
                dt_prinemexReturnValues.AcceptChanges()
            End If

            Return dt_prinemexReturnValues

        Catch ex As Exception
            Logger.Error(ex)
            Return dt_prinemexReturnValues
        End Try

    End Function


    ''' <summary>
    ''' Get the actual integer value of a prinemex indextype
    ''' </summary>
    ''' <param name="indexname">The name of the prinemex index</param>
    ''' <returns>The integer of the Indextype, 0 if an error has occured</returns>
    ''' <remarks></remarks>
    Public Function GetTypeOfIndexAsInt(ByVal indexname As String) As Integer
        Dim oIdxName As Object
        Dim indexType As Object
        Try
            If (Not TestLoggedInSession()) Then Return 0

            oIdxName = CurrentSession.GetWMObjectByName(WMENTITY.ENTITY_INDEX, indexname)
            indexType = oIdxName.GetVariableValue("dwAttrType")
            Return CInt(indexType)
        Catch ex As Exception
            ' Any error, including an unknown index name, yields 0 without logging.
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' Get the value of an prinemex index
    ''' </summary>
    ''' <param name="WMFile">Virtual prinemex file of the file of which the index should be read</param>
    ''' <param name="NameIndex">Name of the prinemex index to be readed from the prinemex file</param>
    ''' <returns>The value for the given file and index</returns>
    ''' <remarks></remarks>
    Public Function GetValueforIndex(ByVal WMFile As String, ByVal NameIndex As String) As DataTable
        Dim dt_returnValues = New DataTable
        dt_returnValues.Columns.Add("RESULT", GetType(String))

        If Not (TestLoggedInSession()) Then Return dt_returnValues

        ' Strips the drive prefix the same way NormalizePath does.
        Try
            'VektorfeldIndizes
            If (Not WMFile.StartsWith("\") And WMFile.ToUpper.StartsWith(DriveLetter.ToUpper & ":")) Then
                WMFile = WMFile.Substring(2)
            End If

            Dim oWMFile As LorleTia.WMObject
            Try
                oWMFile = CurrentSession.GetWMObjectByPath(LorleTia.WMEntity.ENTITY_DOCUMENT, WMFile)
            Catch ex As Exception
                Logger.Error(ex)
                Return dt_returnValues
            End Try

            Dim oIndexVal = oWMFile.GetVariableValue(NameIndex)

            ' No stored value returns Nothing instead of the empty table, which is why
            ' Return_VektorArray checks for both.
            If IsNothing(oIndexVal) Then Return Nothing

            'Check result type. If prinemex returns multiple rows we need to process them differently than single results
            Dim returnValueResultType = oIndexVal.GetType.ToString
            ' Multi-value indices come back as an array whose type name contains "System.Object".
            ' Each element becomes one RESULT row, converted to String by the typed loop variable.
            If (returnValueResultType.Contains("System.Object")) Then
                Dim key As String

                For Each key In CType(oIndexVal, IEnumerable)
                    dt_returnValues.Rows.Add(key)
                Next

                dt_returnValues.AcceptChanges()
            Else
                dt_returnValues.Rows.Add(oIndexVal)
            End If


            Return dt_returnValues

        Catch ex As Exception
            Logger.Error(ex)
            Return dt_returnValues
        End Try

    End Function

    ''' <summary>
    ''' Returns an array containing the values for a vectorindex 
    ''' </summary>
    ''' <param name="oDocument">The prinemex file for which the vectorindex exists</param>
    ''' <param name="vktIndexName">Name of the prinemex vectorindex</param>
    ''' <param name="arrIndexwerte">Array of strings that should be added to the vectorfield</param>
    ''' <param name="vType">Results of this function are writen to a vector and need the same type as the vector has</param>
    ''' <returns>An array containing the values which are already inside the vectorfield, false if an error increased</returns>
    ''' <remarks></remarks>
    Public Function Return_VektorArray(ByVal oDocument As LorleTia.WMObject, ByVal vktIndexName As String, ByVal arrIndexwerte As Object, ByVal vType As Object)
        Try
            If (Not TestLoggedInSession()) Then Return False

            Dim noNewValue As Boolean = False
            Dim vCount As Integer = 0
            Dim intVektorField() As Object = Nothing


            'Get the current values of the vectorfield
            Dim intIndexVal As DataTable = GetValueforIndex(oDocument.aPath, vktIndexName)


            ' GetValueforIndex returns Nothing when the index holds no value and otherwise a table
            ' with one row per element; both Nothing and zero rows take the empty-vector branch.
            If intIndexVal IsNot Nothing AndAlso intIndexVal.Rows.Count > 0 Then
                'Vectorfieldvalue exists

                For Each intRow As DataRow In intIndexVal.Rows
                    ' Existing values come first and keep their stored order, each converted to
                    ' the index's element type.
                    ReDim Preserve intVektorField(vCount)
                    intVektorField(vCount) = Helpers.ConvertVectorType(vType, CStr(intRow.Item(0)))
                    vCount = vCount + 1
                Next


                'Loop through the array of values that should be added
                For Each neueValue In arrIndexwerte
                    'Required for strong typed variables (e.q.Boolean,..etc.)
                    If Not neueValue Is Nothing Then
                        Dim convertedValue As Object = Helpers.ConvertVectorType(vType, CStr(neueValue))
                        'Check if the current value alraedy exists inside the array. Add it if it doesn't
                        If Not intVektorField.Contains(convertedValue) Then
                            ' New values are appended after the existing ones, skipping any that
                            ' Contains already finds. For example, stored {"A","B"} plus {"B","C"}
                            ' gives {"A","B","C"}.
                            ReDim Preserve intVektorField(vCount)
                            intVektorField(vCount) = convertedValue
                            vCount = vCount + 1
                        Else
                            Logger.Info("Value '" & neueValue.ToString & "' already existing in vectorfield(1)")
                        End If
                    End If
                Next
            Else
                Logger.Info(" vectorfield is empty....")

                'Loop through the array of values that should be added
                For Each neueValue In arrIndexwerte

                    'Required for strong typed variables (e.q.Boolean,..etc.)
                    If Not neueValue Is Nothing Then
                        Dim convertedValue As Object = Helpers.ConvertVectorType(vType, CStr(neueValue))
                        'Check if the current value alraedy exists inside the array. Add it if it doesn't
                        If Not intVektorField Is Nothing Then
                            ' intVektorField is Nothing until the first value is added, so the
                            ' first value takes the Else branch and later ones are checked for
                            ' duplicates.
                            If Not intVektorField.Contains(convertedValue) Then
                                ReDim Preserve intVektorField(vCount)
                                intVektorField(vCount) = convertedValue
                                vCount = vCount + 1
                            Else
                                Logger.Info("Value '" & neueValue.ToString & "' already existing in vectorfield(2)")
                            End If
                        Else
                            ReDim Preserve intVektorField(vCount)
                            intVektorField(vCount) = convertedValue
                            vCount = vCount + 1
                        End If
                    End If

                Next
            End If


            'Return vectorvalues array
            Return intVektorField
        Catch ex As Exception
            ' After a logged exception the function ends without a Return and yields Nothing.
            Logger.Error(ex)
        End Try

    End Function

    ''' <summary>
    ''' Gives access to the prinemex object for a given prinemex file
    ''' </summary>
    ''' <param name="WMPath">Prinemex virtual path of the file of which we want to get the WMObject</param>
    ''' <returns>The prinemex object corresponding to the given file path, nothing if an error occured</returns>
    ''' <remarks></remarks>
    Public Function GetWMObjectForFile(ByVal WMPath As String) As LorleTia.WMObject
        Try
            If (Not TestLoggedInSession()) Then Return Nothing

            WMPath = NormalizePath(WMPath)

            Try
                Return CurrentSession.GetWMObjectByPath(WMENTITY.ENTITY_DOCUMENT, WMPath)
            Catch ex As Exception
                Logger.Warn("Could not create WMObject for file '" & WMPath & "': " & ex.Message)
                Return Nothing
            End Try

        Catch ex As Exception
            Logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks if an prinemex folder exists
    ''' </summary>
    ''' <param name="folderpath">Prinemex virtual folderpath</param>
    ''' <returns>True if the folder exists, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function TestFolderExists(ByVal folderpath As String)
        Try
            If (Not TestLoggedInSession()) Then Return False

            folderpath = NormalizePath(folderpath)

            Try
                ' The server's answer is returned as an untyped Object; both a failed lookup and a
                ' missing session give False.
                Return CurrentSession.WMObjectExists(WMENTITY.ENTITY_FOLDER, folderpath, 0, 0)

            Catch ex As Exception
                Logger.Error(ex)
                Return False
            End Try

        Catch ex As Exception
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Checks if a prinemex file exists
    ''' </summary>
    ''' <param name="WMPath">Prinemex virtual path of the file we want to check</param>
    ''' <returns>True if the file exists, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function TestWMFileExists(ByVal WMPath As String)
        Try
            If (Not TestLoggedInSession()) Then Return False

            WMPath = NormalizePath(WMPath)

            ' Existence is judged by whether the path resolves as a document, so a folder path
            ' returns False.
            If IsNothing(GetWMObjectForFile(WMPath)) Then Return False Else Return True
        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks if we are currently connected to the prinemex session
    ''' </summary>
    ''' <returns>True if the session is open, false otherwise</returns>
    ''' <remarks>Prevents from using any method of the prinemex class if we are not logged in</remarks>
    Private Function TestLoggedInSession() As Boolean
        Try
            ' A Nothing CurrentSession throws here and lands in the Catch, which returns False
            ' without logging the warning.
            If CurrentSession.aLoggedin Then
                Return True
            Else
                Logger.Warn("There is no active WM-SSession!")
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Checks if a prinemex user exists
    ''' </summary>
    ''' <param name="username">The username of the prinemex user we want to check</param>
    ''' <returns>True if the user exists, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function TestWMUSerExists(ByVal username As String) As Boolean
        Try
            If Not TestLoggedInSession() Then Return False

            Return CurrentSession.WMObjectExists(WMENTITY.ENTITY_USER_WM, username, 0, 0)

        Catch ex As Exception
            Logger.Error(ex)
            Return (False)
        End Try
    End Function

    ''' <summary>
    ''' Checks if a prinemex group exists
    ''' </summary>
    ''' <param name="groupname">The groupname of the prinemex group we want to check</param>
    ''' <returns>True if the group exists, false otherwise</returns>
    ''' <remarks></remarks>
    Public Function TestWMGroupExists(ByVal groupname As String)
        Try
            If Not TestLoggedInSession() Then Return False


            Return CurrentSession.WMObjectExists(WMENTITY.ENTITY_GROUP_WM, groupname, 0, 0)

        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes a prinemex file and all of its versions from the prinemex storage system
    ''' </summary>
    ''' <param name="WMPath">Prinemex virtual path of the file we want to delete</param>
    ''' <returns>True if the file was removed successfully properly, false if an error occured</returns>
    ''' <remarks></remarks>
    Public Function RemFile(ByVal WMPath As String)
        Try
            Dim err As Boolean = False

            WMPath = NormalizePath(WMPath)

            ' The login check happens inside GetWMObjectForFile, which returns Nothing without a
            ' session, so RemFile then returns False.
            Dim outWMDocument = GetWMObjectForFile(WMPath)
            If IsNothing(outWMDocument) = False Then

                Try
                    ' Versions are deleted only when bit 128 of aPart is set; otherwise the
                    ' document is deleted directly.
                    If ((outWMDocument.aPart And 128) <> 0) Then
                        Dim iter_versions = outWMDocument.aVersions
                        Dim version As WMObject


                        If iter_versions.Count > 0 Then

                            For Each version In iter_versions

                                version.Delete()
                                Logger.Info(String.Format(">> Deleted version '{0}' of file '{1}'!", version.GetVariableValue("dwVersionID"), version.aName))
                            Next
                        End If
                    End If
                Catch ex As Exception
                    Logger.Warn(String.Format("Unexpected Error in CheckingDeleting Prevesions: {0}", ex.Message))
                    err = True
                End Try


                ' A failure while deleting versions keeps the document itself, although versions
                ' deleted before the failure stay deleted.
                If Not err Then
                    outWMDocument.Delete()
                    Logger.Info(String.Format(">> File '{0}' has been deleted!", outWMDocument.aName))

                    Return True
                Else
                    Return False
                End If

            End If

            ' A path that resolves to no document also returns False, the same as a failed delete.
            Return False

        Catch ex As Exception
            Logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Removes one or multiple values from an prinemex vector index
    ''' </summary>
    ''' <param name="WMPath">The prinemex path of the file which contains the vectorfield to be cleared</param>
    ''' <param name="vktIndexName">Name of the vectorindex</param>
    ''' <param name="deleteValue">Value that should be removed from the vector</param>
    ''' <returns>True if the vectorindex was written successfully, false if an error occured</returns>
    ''' <remarks></remarks>
    Public Function REMOVE_VEKTOR_LINK(ByVal WMPath As String, ByVal vktIndexName As String,
                                       ByVal deleteValue As String)
        Dim oWMDocument As LorleTia.WMObject = Nothing
        Try
            Logger.Info("Removing Value '" & deleteValue & "' of Index '" & vktIndexName & "' " & WMPath)


            'get prinemex object of the file
            oWMDocument = GetWMObjectForFile(WMPath)

            If IsNothing(oWMDocument) Then
                Logger.Warn("Exit from REMOVE_VEKTOR_LINK...")
                Return False
            End If

            Dim valueExists As Boolean = False
            ' Every element equal to deleteValue is dropped, not just the first, so {"A","B","A"}
            ' minus "A" gives {"B"}. If all elements match, arrNewValues stays Nothing and that is
            ' what gets written.
            Dim arrNewValues() As Object = Nothing
            Dim vktObject As Object = oWMDocument.GetVariableValue(vktIndexName)

            'Check if the vectorindex contains values and if the value that should be deleted exists
            If Not vktObject Is Nothing Then

                'Check if the resulting object is an array using it type
                If vktObject.GetType.ToString.Contains("System.Object") Then
                    'Get the indextype. Will be used to fill the value correctly depending on the indextype
                    Dim prinemexIndex As Object = CurrentSession.GetWMObjectByName(WMENTITY.ENTITY_INDEX, vktIndexName)
                    Dim vType As Object = prinemexIndex.getVariableValue("dwAttrType")

                    Dim vCount As Integer = 0

                    'Loop through the arrays inside the vectorfield
                    For Each vlinkval In vktObject
                        If Not vlinkval Is Nothing Then

                            'Check if the value that should be deleted is inside the vectorfield
                            If vlinkval = deleteValue Then
                                valueExists = True
                                Logger.Info("The Index contains the value to be deleted!")
                            End If

                            'Copy values into new array until the value to be deleted is found
                            If vlinkval <> deleteValue Then
                                'create new array with one more item...
                                ReDim Preserve arrNewValues(vCount)
                                'create new/convert vectorvalues
                                arrNewValues(vCount) = Helpers.ConvertVectorType(vType, CStr(vlinkval))
                                'increment index
                                vCount = vCount + 1
                            End If

                        End If
                    Next
                Else
                    ' A value that is not an array is rejected with False; only multi-value
                    ' indices are processed.
                    Logger.Warn("Index is not a vector")
                    Return False
                End If
            Else
                Logger.Warn("oWMObject is nothing")
                ' An index with no stored value counts as success and returns True.
                Return True
            End If

            'Check if the value was found "exact match"
            If valueExists = True Then

                'Check if we can aquire a lock for the prinemex object
                'Usually the write to the object would fail when locked by some other process, but in some cases this may result in an avoidable error
                If Not NewLockWMFile(oWMDocument) = True Then Return False

                'Write the updated vectorvalues to the prinemexobject
                oWMDocument.SetVariableValue(vktIndexName, arrNewValues)
                ' The lock is taken only once a match is known. After Save, a failing unlock is
                ' ignored and True is still returned.
                oWMDocument.Save()

                Logger.Info("The new vectorvalues were saved!")

                Try
                    oWMDocument.unlock()
                Catch ex As Exception
                End Try


                Return True
            Else
                Logger.Info("containsvalue is not true")
                ' A value that is not present also returns True, without locking or writing.
                Return True
            End If

        Catch ex As Exception
            Logger.Error(ex)
            If Not IsNothing(oWMDocument) AndAlso oWMDocument.aLocked Then oWMDocument.unlock()
            Return False
        End Try

    End Function


End Class
