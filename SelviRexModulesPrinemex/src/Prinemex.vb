' Wraps one COM session to a Prinemex document server. The constructor logs in through NewSession
' and keeps the session, client drive letter and base path that later calls rely on. Methods that
' take document or folder paths first check TestSessionLoggedIn, then pass the path through
' GetNormalizedPath so it becomes server-relative before any lookup. Writes follow the order lock,
' change, Save, unlock. Most failures are logged and returned as False, Nothing, an empty string
' or an empty collection instead of being thrown. The methods are grouped into import by
' streaming, index reading and writing, profile-based searches, lifecycle archiving, export to
' local files and existence tests.
Imports SelviRex.Modules.Logging
Imports System.IO
Imports System.Text.RegularExpressions
Imports LorleTia
Imports WMCNNCTDLLLib
Imports WMOBRWSLib
Imports WMOSRCHLib
Imports WMOTOOLLib

Public Class Prinemex

    ''' <summary>
    ''' These numeric codes go straight to the COM API. NewFileStream uses the edit and stream
    ''' modes. The object-type and document entity codes select what GetWMObjectByName,
    ''' GetWMObjectByPath and WMObjectExists look for.
    ''' </summary>
    Protected Const WMObjectEditModeObject As Integer = 31
    Protected Const WMObjectStreamOpenModeReadWrite As Integer = 2
    Protected Const WMEntityObjectType As Integer = 10
    Protected Const WMEntityDocument As Integer = 1

    ''' <summary>
    ''' The low twelve bits (Mask 4095) hold the base value type and the higher bits (FlagMask
    ''' -4096) hold flags. For example, a vector string index combines to 4096 + 1 = 4097, and
    ''' masking 4097 with 4095 gives back 1.
    ''' </summary>
    Public Const WMObjectVariableValueTypeUndefined As Integer = 0
    Public Const WMObjectVariableValueTypeString As Integer = 1
    Public Const WMObjectVariableValueTypeInteger As Integer = 2
    Public Const WMObjectVariableValueTypeFloat As Integer = 3
    Public Const WMObjectVariableValueTypeBoolean As Integer = 4
    Public Const WMObjectVariableValueTypeDate As Integer = 5
    Public Const WMObjectVariableValueTypeFixedPoint As Integer = 6
    Public Const WMObjectVariableValueTypeTimeStamp As Integer = 7
    Public Const WMObjectVariableValueTypeCurrency As Integer = 8
    Public Const WMObjectVariableValueTypeTime As Integer = 9
    Public Const WMObjectVariableValueTypeVariant As Integer = 10
    Public Const WMObjectVariableValueTypeMask As Integer = 4095
    Public Const WMObjectVariableValueFlagMask As Integer = -4096
    Public Const WMObjectVariableValueTypeVector As Integer = 4096
    Public Const WMObjectVariableValueTypeFulltext As Integer = 8192
    Public Const WMObjectVariableValueTypeDefaultValue As Integer = 16384
    ''' <summary>
    ''' SetFileIndex and RemoveVectorIndexValue use this edit mode when they lock a document before
    ''' changing its index values.
    ''' </summary>
    Public Const WMObjectEditModeIndexEdit As Integer = 986

    Private ReadOnly _logger As Logger
    Private ReadOnly _logConfig As LogConfig

    Private ReadOnly _sessionDomain As String
    Private ReadOnly _sessionPassword As String
    ''' <summary>
    ''' The user name is shown in the warning that TestSessionLoggedIn logs when the session is no
    ''' longer logged in.
    ''' </summary>
    Private ReadOnly _sessionUsername As String

    ''' <summary>
    ''' GetNormalizedPath strips these client-side settings from incoming paths. The drive letter
    ''' and the base path are removed so that what remains is relative to the server root.
    ''' </summary>
    Public ReadOnly Property ClientDriveLetter As String
    Public ReadOnly Property ClientBasePath As String
    Public ReadOnly Property ClientSupports64Bit As Boolean


    Public ReadOnly Property Session As IWMSession2
    ''' <summary>
    ''' The constructor sets this to True once, after a successful login. Live checks do not read
    ''' it; TestSessionLoggedIn asks Session.aLoggedin instead.
    ''' </summary>
    Public ReadOnly Property SessionLoggedin As Boolean = False
    Public ReadOnly Property SessionReconnect As Boolean
    Public ReadOnly Property SessionServername As String
    ''' <summary>
    ''' Becomes False only when the constructor receives an empty drive letter. Otherwise it stays
    ''' True.
    ''' </summary>
    Public ReadOnly Property UsesDriveLetter As Boolean = True

    ''' <summary>
    ''' Fetches the document object types again on every read and returns their names in the order
    ''' the session enumerates them.
    ''' </summary>
    Public ReadOnly Property ObjectTypes As List(Of String)
        Get
            Dim lObjects As WMObjects = GetObjectTypes()

            Dim lList As New List(Of String)

            For Each lObjectItem As WMObject In lObjects
                lList.Add(lObjectItem.aName)
            Next

            Return lList
        End Get
    End Property

    ''' <summary>
    ''' Logs in at once and throws SessionException if NewSession yields nothing, so a constructed
    ''' instance starts with a logged-in session. The logger is assigned before NewSession because
    ''' NewSession logs through it.
    ''' </summary>
    Public Sub New(LogConfig As LogConfig, SessionReconnect As Boolean, ClientDriveLetter As String, BasePath As String, ClientSupport64Bit As Boolean, SessionServerName As String, SessionUserName As String, SessionPassword As String, SessionDomain As String)
        Me._logger = LogConfig.GetLogger()
        _logConfig = LogConfig
        Dim lSession As IWMSession2 = NewSession(SessionServerName, SessionUserName, SessionPassword, SessionDomain)
        If lSession Is Nothing Then
            Throw New Exceptions.SessionException()
        End If
        Me._Session = lSession
        Me._SessionLoggedin = True
        Me._SessionReconnect = SessionReconnect
        Me._ClientDriveLetter = ClientDriveLetter
        Me._ClientSupports64Bit = ClientSupport64Bit
        Me._SessionServername = SessionServerName
        ' Stored with a trailing backslash so that GetNormalizedPath removes the separator
        ' together with the base. For example, base 'Docs' becomes 'Docs\', and 'P:\Docs\A\x.pdf'
        ' is reduced to 'A\x.pdf'.
        _ClientBasePath = GetNormalizedBasePath(BasePath)
        If ClientDriveLetter = String.Empty Then _UsesDriveLetter = False

        _sessionUsername = SessionUserName
        _sessionPassword = SessionPassword
        _sessionDomain = SessionDomain

    End Sub

    ''' <summary>
    ''' Removes wildcard, quote and pipe characters. Colons and backslashes survive, so drive
    ''' prefixes are left for GetNormalizedPath to handle.
    ''' </summary>
    Public Function GetCleanedPath(ByVal Path As String) As String
        Return Regex.Replace(Path, "[?*^""<>|]", String.Empty)
    End Function

    ''' <summary>
    ''' Reads the 'vItems' variable of the named choice list and converts each entry with CStr. A
    ''' missing session, a failed lookup or an empty value gives an empty list instead of an
    ''' exception.
    ''' </summary>
    Public Function GetChoiceListItems(ChoiceListName As String) As List(Of String)
        Dim oItems As New List(Of String)
        Dim oChoiceList As WMObject

        If Not TestSessionLoggedIn() Then Return oItems

        Try
            oChoiceList = Session.GetWMObjectByName(WMEntity.WMEntityChoiceList, ChoiceListName)
        Catch ex As Exception
            _logger.Error(ex, "Could not get choice list")
            Return oItems
        End Try

        Try
            Dim oChoiceListItems As Object = oChoiceList.GetVariableValue("vItems")

            If oChoiceListItems Is Nothing Then
                Return oItems
            End If

            ' The enumeration is late-bound, so vItems must be enumerable. Any error inside the
            ' loop is logged, and the items gathered up to that point are returned.
            For Each oChoiceListItem As Object In oChoiceListItems
                oItems.Add(CStr(oChoiceListItem))
            Next

            Return oItems
        Catch ex As Exception
            _logger.Error(ex, "Could not get choice list items")
            Return oItems
        End Try
    End Function

    ''' <summary>
    ''' Enumerates every choice list the session knows and collects their names. If enumeration
    ''' fails partway, the names gathered before the failure are returned after the error is logged.
    ''' </summary>
    Public Function GetChoiceLists() As List(Of String)
        Dim oItems As New List(Of String)
        Dim oChoiceLists As WMObjects
        Dim oChoiceList As IWMObject2

        If Not TestSessionLoggedIn() Then Return oItems

        Try
            oChoiceLists = Session.GetAllObjects(WMEntity.WMEntityChoiceList)

            For Each oChoiceList In oChoiceLists
                oItems.Add(oChoiceList.aName)
            Next

            Return oItems
        Catch ex As Exception
            _logger.Error(ex)
            Return oItems
        End Try
    End Function

    ''' <summary>
    ''' Gets a WMObject using its given prinemex Path. If there is no file at the given prinemex Path, nothing is returned.
    ''' </summary>
    ''' <param name="pPath"></param>
    ''' <returns>The WM Object with the properties given by the Path. Nothing if there is no object like this and null if session is not thrown.</returns>
    Public Function GetFileByPath(ByVal pPath As String) As WMObject
        ' Returns Nothing in three cases: no session, a throwing lookup, or a document that is not
        ' found. Callers therefore see all three the same way.
        If Not TestSessionLoggedIn() Then Return Nothing

        ' Because of this step, callers may pass client paths that still carry the drive letter
        ' and base path. A path that is already relative passes through unchanged.
        pPath = GetNormalizedPath(pPath)

        Try
            Return Session.GetWMObjectByPath(WMEntityDocument, pPath)
        Catch ex As Exception
            _logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the attribute's dwAttrType. In an Integer function, 'Return Nothing' yields 0, so
    ''' callers receive 0 when the session is down or the index name cannot be resolved.
    ''' </summary>
    Public Function GetIndexType(ByVal IndexName As String) As Integer
        If Not TestSessionLoggedIn() Then Return Nothing

        Try
            Dim oWMObject As WMObject = Session.GetWMObjectByName(WMEntity.WMEntityAttribute, IndexName)

            Dim oIndexType As Object = oWMObject.GetVariableValue("dwAttrType")

            Return CInt(oIndexType)
        Catch ex As Exception
            _logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Returns every value of the index as strings. Enumerable values are flattened into one entry
    ''' per element, and a scalar becomes a one-item list. A missing document, an empty index or an
    ''' error gives an empty list.
    ''' </summary>
    Public Function GetIndexValue(ByVal Path As String, ByVal IndexName As String) As List(Of String)
        Dim oValues As New List(Of String)
        If Not TestSessionLoggedIn() Then Return oValues
        Try
            Path = GetNormalizedPath(Path)
            Dim oWMObject As WMObject = Session.GetWMObjectByPath(WMEntityDocument, Path)

            If oWMObject Is Nothing Then Return oValues

            Dim oIndexObject As Object = oWMObject.GetVariableValue(IndexName)

            If oIndexObject Is Nothing Then Return oValues

            ' Strings are IEnumerable themselves, so they are excluded here. Otherwise a text
            ' value would be split into single characters.
            If TypeOf oIndexObject Is IEnumerable AndAlso Not TypeOf oIndexObject Is String Then
                For Each oValue As Object In DirectCast(oIndexObject, IEnumerable)
                    oValues.Add(CStr(oValue))
                Next
            Else
                oValues.Add(CStr(oIndexObject))
            End If
            Return oValues

        Catch ex As Exception
            _logger.Error(ex)
            Return oValues
        End Try
    End Function

    ''' <summary>
    ''' Follows the object type's TypeAttributes relation. For each entry it takes item 0 of its
    ''' Attribute relation, collects the attribute name, and sorts the names alphabetically. Without
    ''' a session it returns Nothing instead of an empty list.
    ''' </summary>
    Public Function GetIndiciesByObjecttype(ByVal ObjectTypeName As String) As List(Of String)
        If Not TestSessionLoggedIn() Then Return Nothing
        Dim lList As New List(Of String)
        Try
            Dim lWMObjectType As WMObject = Session.GetWMObjectByName(WMEntityObjectType, ObjectTypeName)
            Dim lObjAttrRel As WMObjectRelation = lWMObjectType.GetWMObjectRelationByName("TypeAttributes")

            For cnt As Integer = 0 To lObjAttrRel.Count - 1
                Dim oObject As WMObject = lObjAttrRel.Item(cnt)
                Dim oAttrRel As WMObjectRelation = oObject.GetWMObjectRelationByName("Attribute")
                ' Only the first related attribute is taken for each TypeAttributes entry.
                Dim oAttribute As WMObject = oAttrRel.Item(0)
                lList.Add(oAttribute.aName)
            Next
            lList.Sort()
            Return lList
        Catch ex As Exception
            _logger.Error(ex)
            Return lList
        End Try
    End Function

    ''' <summary>
    ''' Returns the variable names of the object type. It passes 1 to GetVariableNames when
    ''' SystemIndicies is set and 2 otherwise. Both the no-session path and the error path return
    ''' Nothing, so callers must test for it before iterating.
    ''' </summary>
    Public Function GetTypeIndiciesByObjecttype(ByVal ObjectTypeName As String, Optional SystemIndicies As Boolean = False) As List(Of String)
        If Not TestSessionLoggedIn() Then Return Nothing
        Dim lList As New List(Of String)
        Dim lObjectType As IWMObject6
        Dim lNumber As Integer = 0
        Try
            lObjectType = Session.GetWMObjectByName(WMEntityObjectType, ObjectTypeName)

            If SystemIndicies Then
                lNumber = 1
            Else
                lNumber = 2
            End If

            Dim lAttributes As WMObjectVariableNames = lObjectType.GetVariableNames(lNumber, False)

            For cnt As Integer = 0 To lAttributes.Count - 1
                lList.Add(lAttributes.Item(cnt))
            Next
            Return lList
        Catch ex As Exception
            _logger.Warn("Type Indicies could not be read")
            _logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Builds a logged-in session step by step and returns Nothing at the first failing step. The
    ''' steps are: create the COM helpers, resolve the server name, ping the server, build the
    ''' identity, log in, switch events off, and finally confirm aLoggedin.
    ''' </summary>
    Public Function NewSession(Optional ServerName As String = Nothing, Optional UserName As String = Nothing, Optional Password As String = Nothing, Optional Domain As String = Nothing) As IWMSession2
        Dim lSession As IWMSession2
        Dim lServerBrowser As ServerBrowser
        Dim lWmConnect As IWMConnect2
        Dim lAuth As WMUserIdentity
        Dim lImpersonatedLogin As Boolean
        Dim lServernameFromClient As Boolean

        Try
            lServerBrowser = New ServerBrowser()
            lWmConnect = New WMConnect
            _logger.Info("Successfully created prinemex objects")
        Catch ex As Exception
            _logger.Error(ex, "Error while creating prinemex objects")
            Return Nothing
        End Try

        Try
            ' When no server name is given, ServerBrowser is asked for the current server, and the
            ' log records that the name came from the client.
            If ServerName Is Nothing OrElse ServerName.Length = 0 Then
                ServerName = lServerBrowser.GetCurrentServer()
                lServernameFromClient = True
            Else
                lServernameFromClient = False
            End If
        Catch ex As Exception
            _logger.Error(ex, "Error while getting Servername")
            Return Nothing
        End Try
        _logger.Info("Servername: {0}", ServerName)
        _logger.Info("Servername aquired from client: {0}", lServernameFromClient)

        Try
            ' A failed or throwing ping ends the method here, so an unreachable host never reaches
            ' Login.
            Dim lPingReply As Boolean = My.Computer.Network.Ping(ServerName)
            If Not lPingReply Then
                _logger.Warn("Prinemex Server {0} refused connection", ServerName)
                Return Nothing
            End If
        Catch ex As Exception
            _logger.Error(ex)
            Return Nothing
        End Try

        ' Credentials are used only when all three values are non-Nothing; empty strings still
        ' count as given. Otherwise the identity carries only the server name.
        If (UserName IsNot Nothing) And (Password IsNot Nothing) And (Domain IsNot Nothing) Then
            lImpersonatedLogin = True
            lAuth = New WMUserIdentity With {
                .aServerName = ServerName,
                .aUserName = UserName,
                .aPassword = Password,
                .aDomain = Domain
            }
            lWmConnect.ModuleId = 9
        Else
            lImpersonatedLogin = False
            lAuth = New WMUserIdentity With {
                .aServerName = ServerName
            }
        End If

        ' Identity details are logged only for a non-empty user name. A Nothing domain is reported
        ' as the current Windows domain.
        If UserName IsNot Nothing Then
            If UserName <> String.Empty Then
                _logger.Info("Impersonated Login: {0}", lImpersonatedLogin)
                _logger.Info("Username: {0}", IIf(UserName IsNot Nothing, UserName, Environment.UserName))
                _logger.Info("Domain: {0}", IIf(Domain IsNot Nothing, Domain, Environment.UserDomainName))
            End If
        End If

        Try
            lSession = lWmConnect.Login(lAuth)
            _logger.Info("Connected..Session created")
        Catch ex As Exception
            _logger.Error(ex, "Error while logging in")
            Return Nothing
        End Try

        Try
            ' Switches off all COM events for the session. If this fails, the session is discarded
            ' even though the login itself succeeded.
            lSession.SwitchEvents(Constants.WMCOMEvent.ALL, False)
        Catch ex As Exception
            _logger.Error(ex, "Could not SwitchEvents")
            Return Nothing
        End Try

        ' A session whose aLoggedin is False is not handed out, so callers only ever receive
        ' logged-in sessions or Nothing.
        If Not lSession.aLoggedin Then
            _logger.Warn("Session created but user {0} could not be logged in", Environment.UserName)
            Return Nothing
        Else
            _logger.Info("Connection to {0} established!", ServerName)
            Return lSession
        End If

    End Function

    ''' <summary>
    ''' Moves the document's archive end date to dateFrom_value plus date_period units, then saves,
    ''' unlocks and moves the document to the archive pool. It returns the result of
    ''' SetArchive_Active, or False after any error, releasing a lock that is still held.
    ''' </summary>
    Public Function NewLifecycle_Period(ByVal wmfilepath As String, ByVal dateFrom_value As Date, ByVal date_period As Double, ByVal date_unit As String)
        Dim WMObject_LC As WMObject = Nothing

        Try

            WMObject_LC = GetFileByPath(wmfilepath)
            ' If the document is not found, reading aName on Nothing throws, and the outer handler
            ' returns False.
            _logger.Info(String.Format("Changing the archive end-date for file '{0}', Items: {1},{2},{3}", WMObject_LC.aName, dateFrom_value, date_period, date_unit))

            ' A failure to lock is only logged. The lifecycle change below is still attempted.
            Try
                WMObject_LC.LockFor(128)
                _logger.Debug(">> object locked")
            Catch ex As Exception
                _logger.Error(ex)
            End Try

            ' Casting to Object makes aWMLifeCycle and SetPeriodEndDate late-bound calls, resolved
            ' at run time.
            Dim oArchObject As Object = CObj(WMObject_LC).aWMLifeCycle
            Dim unit As DateInterval
            'Bestimmen der Unit
            If date_unit.ToLower = "d" Or date_unit.ToLower = "day(s)" Then
                unit = DateInterval.Day
            ElseIf date_unit.ToLower = "m" Or date_unit.ToLower = "month(s)" Then
                unit = DateInterval.Month
            ElseIf date_unit.ToLower = "y" Or date_unit.ToLower = "year(s)" Then
                unit = DateInterval.Year
            Else
                Throw New ArgumentException(String.Format("Unknown date unit '{0}'", date_unit))
            End If

            ' The period is added in the chosen unit. For example, unit 'm' with period 3 gives
            ' the same day three months after dateFrom_value.
            Dim paramValue As Date = DateAdd(unit, date_period, dateFrom_value)

            _logger.Debug("New date shall be: " + paramValue.ToString)
            oArchObject.SetPeriodEndDate(2, paramValue)
            _logger.Info("Archive end-date has been changed!")

            'Save and unlock changes to WMObject
            WMObject_LC.Save()
            WMObject_LC.unlock()

            'set ARCHIVE_ACTIVE
            Return SetArchive_Active(WMObject_LC)

        Catch ex As Exception
            ' The catch unlocks only when the object still reports a lock, so an object that was
            ' never locked is left as it is.
            _logger.Warn(String.Format("Unexpected Error in NewLifecycle_Period {0}", ex.Message))
            If Not IsNothing(WMObject_LC) Then
                If WMObject_LC.aLocked Then WMObject_LC.unlock()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Takes the end date as text. A valid date that is not in the past becomes the period end. An
    ''' empty, invalid or past date leaves the period untouched. In every case the document is then
    ''' moved to the archive pool, and unlike NewLifecycle_Period this happens before Save and
    ''' unlock.
    ''' </summary>
    Public Function NewLifecycle_PeriodTEST(ByVal wmfilepath As String, ByVal oArchUntil As String)
        Dim oWMObject As WMObject = Nothing

        Try

            oWMObject = GetFileByPath(wmfilepath)
            _logger.Info(String.Format("Changing the archive end-date for file '{0}', Items: {1}", oWMObject.aName, oArchUntil))

            Try
                'lock object for modification...
                oWMObject.LockFor(128)
                _logger.Debug(">> object locked")
            Catch ex As Exception
                _logger.Error(ex)
            End Try

            Dim oArchObject As Object = CObj(oWMObject).aWMLifeCycle

            'arch until
            If oArchUntil <> String.Empty Then
                If IsDate(oArchUntil) Then
                    If oArchUntil < Now() Then
                        _logger.Debug("oArchUntil < today so direct move to archivepool")
                    Else
                        _logger.Debug("New date shall be: " + oArchUntil)
                        oArchObject.SetPeriodEndDate(2, oArchUntil)
                        _logger.Info("Archive end-date has been changed!")
                    End If
                End If
            Else
                _logger.Debug("oArchUntil is empty so direct move to archivepool")
            End If

            'set ARCHIVE_ACTIVE
            Dim oArchive_Active As Object = SetArchive_Active(oWMObject)

            'Save and unlock changes to WMObject
            oWMObject.Save()
            oWMObject.unlock()

            ' Save and unlock must succeed for this value to be returned. The value is the
            ' SetArchive_Active result, which may itself be False.
            Return oArchive_Active
        Catch ex As Exception
            _logger.Warn(String.Format("Unexpected Error in NewLifecycle_PeriodTEST {0}", ex.Message))
            If Not IsNothing(oWMObject) Then
                If oWMObject.aLocked Then oWMObject.unlock()
            End If
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Moves the object to the archive pool and reports the outcome as True or False instead of
    ''' throwing. Callers decide where Save and unlock happen around it.
    ''' </summary>
    Private Function SetArchive_Active(WMObject As WMObject)
        'set ARCHIVE_ACTIVE
        Try
            WMObject.MoveToArchivePool()
            _logger.Info("oWMObject has been archived!")
            Return True
        Catch ex As Exception
            _logger.Warn(String.Format("Unexpected Error in SetArchive_Active {0}", ex.Message))
            Return False
        End Try
    End Function
#Region "Import"
    ''' <summary>
    ''' Walks the normalized path one segment at a time and creates each folder that is missing. The
    ''' walk stops at the first segment ending with pExtension, so a trailing file name is not
    ''' created as a folder. For example, 'A\B\doc.pdf' with '.pdf' creates 'A' and then 'A\B'.
    ''' </summary>
    Public Function NewFolder(ByVal Path As String, ByVal pExtension As String) As Boolean
        If Not TestSessionLoggedIn() Then Return False
        Try

            Path = GetNormalizedPath(Path)

            'oPfad aufsplitten in Ordnerbestandteile:
            Dim oSplitPath As List(Of String) = Path.Split("\").ToList()

            'Ordner erstellen
            Dim oCurrentPath As String = String.Empty
            For Each oPart As String In oSplitPath
                ' The test is a case-sensitive EndsWith. An empty pExtension matches the first
                ' segment, so nothing is created and True is still returned.
                If oPart.EndsWith(pExtension) Then Exit For

                ' Builds the cumulative prefix. Combining with the empty starting string simply
                ' yields the first segment.
                oCurrentPath = System.IO.Path.Combine(oCurrentPath, oPart)

                If Not TestFolderExists(oCurrentPath) Then
                    Session.GetNewWMObjectFS(WMEntity.WMEntityFolder, oCurrentPath, WMObjectEditMode.WMOEM_NONE)
                    _logger.Info(String.Format("new Folder [{0}] has been created!", oCurrentPath))
                End If
            Next

            Return True
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Creates a new version of an existing document with the given comment. If the document does
    ''' not exist, GetObjectByPath returns Nothing, the call on it throws, and the error is logged
    ''' and reported as False.
    ''' </summary>
    Public Function NewFileVersion(ByVal Path As String, ByVal Comment As String) As Boolean
        If Not TestSessionLoggedIn() Then Return False

        Try
            Path = GetNormalizedPath(Path)

            Dim WMObject As IWMObject6 = GetObjectByPath(Path, WMEntityDocument)

            WMObject.CreateVersion2(False, "HISTORY_New_From_Version", Comment)

            Return True
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Imports a local file as a new document. It creates the object at the normalized target path,
    ''' opens its BinaryObject stream, has WMFileIO import the original file, then closes the
    ''' stream, saves and unlocks. Failures after creation try to delete the half-made document, so
    ''' no empty entry stays behind.
    ''' </summary>
    Public Function NewFileStream(ByVal FilenameSource As String, ByVal FilenameTarget As String) As Boolean
        Dim lFileExtension As String = Path.GetExtension(FilenameSource)

        If Not TestSessionLoggedIn() Then Return False

        Dim lObjectPath As String = System.IO.Path.GetDirectoryName(FilenameTarget)
        FilenameTarget = GetNormalizedPath(FilenameTarget)

        _logger.NewBlock("File Stream")
        _logger.Debug(String.Format("Preparing to stream file from {0} to {1}", FilenameSource, FilenameTarget))

        Dim lWmObject As IWMObject6 = Nothing

        ' This call sits outside any Try, so a COM error here reaches the caller instead of being
        ' turned into False.
        Session.SwitchEvents(Constants.WMCOMEvent.ALL, False)

        Try
            _logger.Debug("Creating WMObject for file {0}", FilenameTarget)
            lWmObject = Session.GetNewWMObjectFS(WMEntityDocument, FilenameTarget, WMObjectEditModeObject)
        Catch ex As Exception
            _logger.Error(ex, "WMObject could not be created")
            Return False
        End Try

        If lWmObject Is Nothing Then
            _logger.Warn("Document {0} could not be found", FilenameTarget)
            Return False
        End If

        Dim lStream As WMStream
        Dim lFileIO As WMFileIO

        Try
            _logger.Debug("Opening stream for {0}", FilenameTarget)
            ' After a stream failure, the new object is deleted only if unlocking it succeeds. If
            ' unlocking fails, the object remains and False is returned.
            lStream = lWmObject.OpenStream("BinaryObject", WMObjectStreamOpenModeReadWrite)
        Catch ex As Exception
            _logger.Error(ex)
            If UnlockObject(lWmObject) Then
                RemoveFile(FilenameTarget)
            End If
            Return False
        End Try

        Try
            _logger.Debug("Creating FileIO", FilenameTarget)
            lFileIO = New WMFileIO() With {
                .bstrOriginalFileName = FilenameSource,
                .aWMStream = lStream
            }
        Catch ex As Exception
            If UnlockObject(lWmObject) Then
                RemoveFile(FilenameTarget)
            End If
            _logger.Error(ex, "Error while creating FileIO object")
            Return False
        End Try

        ' On an import failure the stream is closed first, then the object is unlocked, and it is
        ' removed only if the unlock worked.
        Try
            _logger.Debug("Streaming file...")
            lFileIO.ImportOriginal(True)
            _logger.Debug("Content of file was transferred!")
        Catch ex As Exception
            lStream.Close()
            If UnlockObject(lWmObject) Then
                RemoveFile(FilenameTarget)
            End If
            _logger.Error(ex, "Error while streaming file")
            Return False
        End Try

        ' The stream is closed before Save and unlock. Any error in this block removes the
        ' document and returns False without logging, and EndBlock is not reached.
        Try
            _logger.Debug("Closing Stream")
            lStream.Close()

            _logger.Debug("Saving new object")
            lWmObject.Save()

            _logger.Debug("Unlocking new object")
            lWmObject.unlock()
        Catch ex As Exception
            RemoveFile(FilenameTarget)
            Return False
        End Try

        _logger.Info(String.Format("File '{0}' was streamed.", FilenameTarget))
        _logger.EndBlock()

        Return True
    End Function

    ''' <summary>
    ''' Turns LockFor exceptions into a logged False. The default edit mode is WMOEM_NONE.
    ''' </summary>
    Public Function LockObject(ByVal WMObject As WMObject, Optional ByVal EditMode As WMObjectEditMode = WMObjectEditMode.WMOEM_NONE) As Boolean
        Try
            WMObject.LockFor(EditMode)
            Return True
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' A failing unlock is logged and reported as False, not thrown. This lets cleanup paths call
    ''' it without a Try of their own.
    ''' </summary>
    Public Function UnlockObject(ByVal WMObject As WMObject) As Boolean
        Try
            WMObject.unlock()
            Return True
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

#End Region

#Region "Utils"
    ''' <summary>
    ''' Turns a client path into a path relative to the prinemex root by stripping the drive
    ''' letter and the base path. Every public path method runs its input through here.
    ''' </summary>
    Public Function GetNormalizedPath(ByVal Path As String) As String
        ' The characters stripped by GetCleanedPath are removed before any prefix comparison, so
        ' the later matches see the cleaned text.
        Dim oNormalizedPath As String = GetCleanedPath(Path)

        Try
            ' Rooted paths are expanded with GetFullPath, which resolves '.' and '..' segments
            ' before the prefixes are compared.
            If System.IO.Path.IsPathRooted(oNormalizedPath) Then
                oNormalizedPath = System.IO.Path.GetFullPath(oNormalizedPath)
            End If

            'Replace Drive Letter if needed
            If oNormalizedPath.StartsWith($"{ClientDriveLetter}:\") Then
                _logger.Debug($"Replacing ClientDriveLetter: [{ClientDriveLetter}]")
                ' Cuts the letter plus ':\'. With letter 'P', 'P:\Docs\A\x.pdf' becomes
                ' 'Docs\A\x.pdf'. This test is case-sensitive, unlike the base-path test below.
                oNormalizedPath = oNormalizedPath.Substring(ClientDriveLetter.Length + 2)
            End If

            ' The comparison ignores case, and the base always ends with a backslash. So
            ' 'Docs\A\x.pdf' with base 'Docs\' becomes 'A\x.pdf'.
            If oNormalizedPath.ToLower.StartsWith(ClientBasePath.ToLower) Then
                _logger.Debug($"Replacing ClientBasePath: [{ClientBasePath}]")
                oNormalizedPath = oNormalizedPath.Substring(ClientBasePath.Length)
            End If

            ' A colon left over means the configured prefixes did not match. The first three
            ' characters are then cut, so 'Q:\A\x.pdf' becomes 'A\x.pdf'.
            If oNormalizedPath.Contains(":") Then
                _logger.Warn("oNormalizedPath still contains a drive name!!")
                _logger.Warn($"Check Your config ClientDriveLetter [{ClientDriveLetter}] // ClientBasePath [{ClientBasePath}]")
                oNormalizedPath = oNormalizedPath.Substring(3)
            End If

            _logger.Debug($"oNormalizedPath: [{oNormalizedPath}]")
            Return oNormalizedPath
        Catch ex As Exception
            _logger.Warn($"Unexpected error in GetNormalizedPath - oNormalizedPath [{oNormalizedPath}] - Error: [{ex.Message}]")
            ' Any error yields an empty string, and callers pass that empty string on as the path.
            Return ""
        End Try

    End Function

    ''' <summary>
    ''' Runs a stored search profile and returns one row per hit: its path and the value of
    ''' DocIdIndexName as an integer. The profile's target ProgID decides which search class loads
    ''' it. On any failure the table goes back with its two typed columns already defined.
    ''' </summary>
    Public Function GetSearchDocuments(ByVal SearchFilePath As String, ByVal DocIdIndexName As String) As System.Data.DataTable
        Dim records As New DataTable

        records.Columns.Add("PATH", GetType(String))
        records.Columns.Add("DOCID", GetType(Integer))
        If Not TestSessionLoggedIn() Then Return records
        If Not TestFileExists(SearchFilePath) Then Return records
        Try
            Dim oSearchFile As New FileInfo(SearchFilePath)
            Dim oSearchFileName = oSearchFile.Name
            Dim oSearchFilePath = oSearchFile.DirectoryName

            Dim oSearchProfile As New WMOSearchController()
            ' Reads the profile file. The SearchProfileTargetProgID it exposes decides the branch
            ' below.
            oSearchProfile.CheckSearchProfile(SearchFilePath)
            Dim oSearchType As String = oSearchProfile.SearchProfileTargetProgID
            Dim oSearchProfileExSettings As Integer = oSearchProfile.SearchProfileExSettings

            'Use default search settings if none has been retrieved from the search profile
            'This is necessary because if ClearSearch() is being performed all search settings will be lost
            'If no search settings are being loaded from the profile then the ones set in the code will be active instead.
            If oSearchProfileExSettings = 0 Then
                oSearchProfileExSettings = 0 + 3 + 4 'WMS_RET_EX_VERSIONS + WMS_RET_EX_PARALLEL_VERSIONS + WMS_RET_EX_VERSIONS_IF_MATCHED_BY_CONTENT
            End If

            Dim rawSearch As WMSearch

            ' The ProgID is upper-cased before matching, so its case in the profile does not
            ' matter. Each branch clears the search, points SearchProfilePath at the profile's
            ' folder and loads the profile by file name before taking the WMSearch. An unknown
            ' type is logged and returns the empty table.
            Select Case oSearchType.ToUpper
                Case "WMOSRCH.WMQUICKSEARCH"
                    Dim oSearch As New WMQuickSearch() With {
                        .WMSession = Session,
                        .SearchProfilePath = oSearchFilePath
                    }
                    oSearch.ClearSearch()
                    oSearch.LoadSearchProfile(oSearchFileName)
                    rawSearch = oSearch.GetSearch

                Case "WMOSRCH.WMINDEXSEARCH"
                    Dim oSearch As New WMIndexSearch() With {
                        .WMSession = Session,
                        .SearchProfilePath = oSearchFilePath
                    }
                    oSearch.ClearSearch()
                    oSearch.LoadSearchProfile(oSearchFileName)
                    rawSearch = oSearch.GetSearch()

                Case "WMOSRCH.WMOBJECTTYPESEARCH"
                    Dim oSearch As New WMObjectTypeSearch() With {
                        .WMSession = Session,
                        .SearchProfilePath = oSearchFilePath
                    }
                    oSearch.ClearSearch()
                    oSearch.LoadSearchProfile(oSearchFileName)
                    rawSearch = oSearch.GetSearch

                Case Else
                    _logger.Warn("{0} is not a valid search type", oSearchType)
                    Return records
            End Select


            ' With no hits, the empty table is returned directly, without AcceptChanges.
            Dim results As WMObjects = rawSearch.Execute()
            If results.Count = 0 Then
                Return records
            End If

            For Each oWMObject As WMObject In results
                Dim Path As String = oWMObject.aPath
                ' The index value is converted to Integer implicitly. A value that cannot be
                ' converted throws, and the table comes back with the rows added before that hit.
                Dim DOCID As Integer = oWMObject.GetVariableValue(DocIdIndexName)
                records.Rows.Add(Path, DOCID)
            Next

            ' Marks every added row as Unchanged, so the table does not report them as pending
            ' additions.
            records.AcceptChanges()

            Return records


        Catch ex As Exception
            _logger.Error(ex)
            Return records
        End Try


    End Function

    ''' <summary>
    ''' Builds a combined value array for a vector index without writing it back. Stored values come
    ''' first, then NewValues as strings, skipping Nothing entries. With CheckDuplikat, new values
    ''' already present are left out. For example, stored {a,b} plus new {b,c} gives {a,b,c}, or
    ''' {a,b,b,c} without the check. Errors return Nothing.
    ''' </summary>
    Public Function GetVektorData_Combined(ByVal PrinemexObject As WMObject, ByVal IndexName As String, ByVal NewValues As Object, ByVal CheckDuplikat As Boolean)
        Try

            Dim oValValuesIndex As Integer = 0
            Dim oCurrentValue As Object() = Nothing

            Dim oStoredValues As Object = PrinemexObject.GetVariableValue(IndexName)

            If Not oStoredValues Is Nothing Then

                ' Merging happens only when the stored value's runtime type name contains
                ' 'System.Object', as an Object array's name does. Any other non-Nothing stored
                ' value is not merged.
                If oStoredValues.GetType.ToString.Contains("System.Object") Then
                    If CheckDuplikat = False Then
                        'mehrere Werte vorhanden, jedoch keine Duplikate prüfen
                        'All archivied values will be kept even they are doublets
                        'This is ok when even the wmValues are multiple - so doublets can be clearly assigned
                        For Each Item In oStoredValues
                            ' ReDim Preserve grows the array by one slot for each value and keeps
                            ' earlier entries. oValValuesIndex always points at the next free
                            ' slot.
                            ReDim Preserve oCurrentValue(oValValuesIndex)
                            oCurrentValue(oValValuesIndex) = Item.ToString
                            oValValuesIndex += 1
                        Next
                        For Each wmValue In NewValues
                            If Not IsNothing(wmValue) Then   'empty value in the list - this will be skipped
                                ReDim Preserve oCurrentValue(oValValuesIndex)
                                oCurrentValue(oValValuesIndex) = wmValue.ToString
                                oValValuesIndex += 1
                            End If
                        Next
                    Else
                        'multiple values and duplikates will be checked

                        '1. All existing archiv-values will be excluded
                        '2. New wmValues will be added if not already existing
                        _logger.Debug("Duplicates shall be checked...")
                        For Each Item In oStoredValues
                            ' In this branch, stored Nothing entries are dropped before new values
                            ' are compared against the rest.
                            If Not IsNothing(Item) Then
                                ReDim Preserve oCurrentValue(oValValuesIndex)
                                oCurrentValue(oValValuesIndex) = Item.ToString
                                _logger.Debug("Value (" & oValValuesIndex & ") " & Item.ToString)
                                oValValuesIndex += 1
                            End If
                        Next

                        'newvalues append to existing array
                        For Each wmValue In NewValues
                            If Not IsNothing(wmValue) Then
                                ' Contains compares the raw new value against the stored strings,
                                ' so string inputs only match an identical string.
                                If oCurrentValue Is Nothing OrElse Not oCurrentValue.Contains(wmValue) Then
                                    _logger.Debug("New Value (" & oValValuesIndex & ") " & wmValue.ToString)
                                    ReDim Preserve oCurrentValue(oValValuesIndex)
                                    oCurrentValue(oValValuesIndex) = wmValue.ToString
                                    oValValuesIndex += 1
                                Else
                                    _logger.Debug("Value '" & wmValue.ToString() & "' bereits in Vektorfeld enthalten")
                                End If
                            End If
                        Next
                    End If
                End If
            Else
                'nothing in archive-values so it is empty, so wmValues will be taken over...
                _logger.Debug("Vektorfeld ist noch leer....")
                ' The stored vector is empty. With CheckDuplikat, repeats within NewValues itself
                ' are collapsed, so {x,x,y} gives {x,y}; without it, all three are kept.
                For Each wmValue In NewValues
                    If Not IsNothing(wmValue) Then 'take over only not empty values
                        If CheckDuplikat Then
                            If Not oCurrentValue Is Nothing Then
                                If Not oCurrentValue.Contains(wmValue) Then
                                    ReDim Preserve oCurrentValue(oValValuesIndex)
                                    oCurrentValue(oValValuesIndex) = wmValue.ToString
                                    oValValuesIndex += 1
                                Else
                                    _logger.Debug("Value '" & wmValue.ToString() & "' bereits in Array enthalten")
                                End If
                            Else
                                ReDim Preserve oCurrentValue(oValValuesIndex)
                                oCurrentValue(oValValuesIndex) = wmValue.ToString
                                oValValuesIndex += 1
                            End If
                        Else
                            ReDim Preserve oCurrentValue(oValValuesIndex)
                            oCurrentValue(oValValuesIndex) = wmValue.ToString
                            oValValuesIndex += 1
                        End If
                    End If

                Next

            End If

            ' When nothing was collected, oCurrentValue is still Nothing. Reading Length then
            ' throws, and the catch returns Nothing rather than an empty array.
            _logger.Debug("Return ValueArray: length " & oCurrentValue.Length)
            Return oCurrentValue
        Catch ex As Exception
            _logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Assigns an object type to an existing folder: lock, look up the type by name, set it, save,
    ''' unlock. A failed lock and a type that is already set only produce warnings; the change is
    ''' still attempted.
    ''' </summary>
    Public Function SetFolderObjecttype(ByVal FolderPath As String, ByVal Objecttype As String) As Boolean
        If Not TestSessionLoggedIn() Then Return False

        Try
            FolderPath = GetNormalizedPath(FolderPath)

            If Not TestFolderExists(FolderPath) Then
                _logger.Warn("Folder {0} does not exist!", FolderPath)
                Return False
            End If

            Dim lWmFolder As WMObject = GetObjectByPath(FolderPath, WMEntity.WMEntityFolder)

            If Not LockObject(lWmFolder) Then
                _logger.Warn("Folder {0} could not be locked", FolderPath)
            End If

            Dim lObjecttype As WMObject

            If lWmFolder.aObjectType.aName <> "Standard" Then
                _logger.Warn("Objecttype for folder {0} has already been set!", FolderPath)
            End If

            lObjecttype = GetObjectByName(Objecttype, WMEntityObjectType)

            ' An unknown type name unlocks the folder and returns False before anything on the
            ' folder changes.
            If lObjecttype Is Nothing Then
                _logger.Warn("Objecttype {0} does not exist!", Objecttype)
                UnlockObject(lWmFolder)
                Return False
            End If

            lWmFolder.aObjectType = lObjecttype

            lWmFolder.Save()

            If Not UnlockObject(lWmFolder) Then
                _logger.Warn("Folder {0} could not be unlocked", FolderPath)
            End If

            Return True
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Deletes the document at the path. A document that cannot be found counts as success, so
    ''' repeated calls, and the cleanup calls in NewFileStream, return True.
    ''' </summary>
    Public Function RemoveFile(ByVal Path As String) As Boolean
        If Not TestSessionLoggedIn() Then
            _logger.Warn("TestSession = False!")
            Return False
        End If
        Try

            Dim oWMObject As WMObject = GetFileByPath(Path)

            If oWMObject Is Nothing Then
                'file is not existing any longer
                _logger.Debug("File so far not existing in WM")
                Return True
            End If

            _logger.Info(String.Format("Deleting WMObject [{0}]", Path))
            oWMObject.Delete()

            _logger.Info(String.Format("[RemoveFile] - File [{0}] has been deleted!", Path))

            Return True
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Rewrites a vector index, leaving out every entry whose string form equals ValueToDelete. The
    ''' document must exist, the index must be a vector type, and it must hold values. The filtered
    ''' array is written and saved under an index-edit lock.
    ''' </summary>
    Public Function RemoveVectorIndexValue(ByVal Path As String, ByVal IndexName As String, ByVal ValueToDelete As String) As Boolean
        If Not TestSessionLoggedIn() Then Return False
        Dim oWMObject As WMObject = Nothing

        Try
            oWMObject = GetFileByPath(Path)

            If oWMObject Is Nothing Then
                _logger.Warn("Could not find document {0}", Path)
                Return False
            End If

            Dim oVectorValues As Object = oWMObject.GetVariableValue(IndexName)

            Dim oIndexType As Integer = GetIndexType(IndexName)

            If Helpers.IsVectorIndex(oIndexType) = False Then
                _logger.Warn("Index {0} is not a vector index", IndexName)
                Return False
            End If

            If oVectorValues Is Nothing Then
                _logger.Warn("Could not values of index {0}", IndexName)
                Return False
            End If

            ' All matching occurrences are removed, not just the first. For example, {a,b,a} minus
            ' 'a' leaves {b}.
            Dim oNewVectorValues As List(Of Object) = DirectCast(oVectorValues, IEnumerable).Cast(Of Object).Where(Function(oValue) CStr(oValue) <> ValueToDelete).ToList

            If LockObject(oWMObject, WMObjectEditModeIndexEdit) = False Then
                _logger.Warn("File {0} could not be locked")
                Return False
            End If

            oWMObject.SetVariableValue(IndexName, oNewVectorValues.ToArray)
            oWMObject.Save()

            UnlockObject(oWMObject)

            Return True
        Catch ex As Exception
            _logger.Error(ex)
            If oWMObject IsNot Nothing AndAlso oWMObject.aLocked Then UnlockObject(oWMObject)
            Return False
        End Try
    End Function
#End Region

#Region "Index"
    ''' <summary>
    ''' Sets one string as an index value. The document is locked for index editing, given
    ''' ObjectType if it still has 'Standard', and the value is converted by the helper that matches
    ''' the index type code before it is saved.
    ''' </summary>
    Public Function SetFileIndex(ByVal Path As String, ByVal IndexName As String, ByVal Value As String, ByVal ObjectType As String) As Boolean
        If Not TestSessionLoggedIn() Then Return False
        If Not TestFileExists(Path) Then
            _logger.Warn("File '{0}' does not exist", Path)
            Return False
        End If

        Dim lWmFile As IWMObject6 = GetFileByPath(Path)

        If Not LockObject(lWmFile, WMObjectEditModeIndexEdit) Then
            _logger.Warn("File {0} could not be locked")
            Return False
        End If

        ' A document whose type is already something other than 'Standard' keeps it, and
        ' ObjectType is ignored.
        If lWmFile.aObjectType.aName = "Standard" Then
            lWmFile.aObjectType = GetObjectByName(ObjectType, WMEntityObjectType)
        End If

        Try
            Dim oIndexType As Integer = GetIndexType(IndexName)

            Dim oValue As Object

            If oIndexType < 3000 Then
                oValue = Helpers.ConvertIndexValue(oIndexType, Value)
            Else
                oValue = Helpers.ConvertVectorType(oIndexType, Value)
            End If

            lWmFile.SetVariableValue(IndexName, oValue)
            lWmFile.Save()

            If Not UnlockObject(lWmFile) Then
                _logger.Warn("File {0} could not be unlocked", Path)
            End If

            Return True
        Catch ex As Exception
            _logger.Error(ex)
            UnlockObject(lWmFile)
            Return False
        End Try
    End Function

    ''' <summary>
    ''' List overload. Each string is converted with ConvertIndexValue using the index's type, and
    ''' the resulting Object array is set as the index value in one call.
    ''' </summary>
    Public Function SetFileIndex(ByVal Path As String, ByVal IndexName As String, ByVal Values As List(Of String), ByVal ObjectType As String) As Boolean
        If Not TestSessionLoggedIn() Then Return False
        If Not TestFileExists(Path) Then
            _logger.Warn("File '{0}' does not exist", Path)
            Return False
        End If

        Dim lWmFile As IWMObject6

        Try
            lWmFile = GetFileByPath(Path)
        Catch ex As Exception
            _logger.Warn("Could not create a WMObject for path '{0}'!!", Path)
            _logger.Warn(ex.Message)
            Return False
        End Try


        _logger.Debug("SetFileIndex '{0}' ... ", IndexName)


        If Not LockObject(lWmFile, WMObjectEditModeIndexEdit) Then
            _logger.Warn("File {0} could not be locked")
            Return False
        End If

        If lWmFile.aObjectType.aName = "Standard" Then
            lWmFile.aObjectType = GetObjectByName(ObjectType, WMEntityObjectType)
        End If

        Try
            Dim oIndexType As Integer = GetIndexType(IndexName)
            ' The array is sized to the input count. An empty list gives New Object(-1), a
            ' zero-length array.
            Dim oWMValues = New Object(Values.Count - 1) {}

            For iNumIndex As Integer = 0 To Values.Count - 1
                oWMValues(iNumIndex) = Helpers.ConvertIndexValue(oIndexType, Values(iNumIndex))
            Next

            lWmFile.SetVariableValue(IndexName, oWMValues)

            lWmFile.Save()

            If Not UnlockObject(lWmFile) Then
                _logger.Warn("File {0} could not be unlocked", Path)
            End If

            Return True
        Catch ex As Exception
            _logger.Error(ex)
            UnlockObject(lWmFile)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports the document content to ExportPath under its own name, picking the first free name
    ''' by adding _2, _3 and so on. The name must contain a dot, because the extension is split at
    ''' the last one; without it, Substring throws and False is returned.
    ''' </summary>
    Public Function ExportFile(ByVal WMObject As WMObject, ByVal ExportPath As String) As Boolean
        Dim lWMStream As WMStream = Nothing
        Try
            Dim lWMObject As IWMObject6 = WMObject
            Dim lFileName As String = lWMObject.aName
            Dim lFileExtensionPosition As Integer = lFileName.LastIndexOf(".")
            Dim lVersion As Integer = 1
            Dim lFilenameWithoutExtension As String = lFileName.Substring(0, lFileExtensionPosition)
            Dim lExtension As String = lFileName.Substring(lFileExtensionPosition)
            Dim lExportFilename As String

            _logger.Debug("Preparing export of file {0}..", lFileName)
            _logger.Debug("Filename: {0}", lFilenameWithoutExtension)
            _logger.Debug("Extension: {0}", lExtension)

            lExportFilename = BuildExportPath(ExportPath, lFilenameWithoutExtension, lExtension)

            ' With report.pdf and report_2.pdf already present, the loop tries _2 and then _3, and
            ' exports to report_3.pdf.
            While File.Exists(lExportFilename)
                lVersion += 1
                lExportFilename = BuildExportPath(ExportPath, lFilenameWithoutExtension, lExtension, lVersion)
            End While

            _logger.Debug("File will be exported to {0}", lExportFilename)
            _logger.Debug("Opening file stream..")
            lWMStream = lWMObject.OpenStream("BinaryObject", 1)

            Dim lFileIO As WMFileIO = New WMFileIO With {
                .aWMStreamEx = lWMStream,
                .aWMStream = lWMStream,
                .bstrOriginalFileName = lExportFilename
            }

            _logger.Debug("Exporting file..")
            lFileIO.ExportOriginal(True)

            _logger.Debug("Cleaning up..")
            ' Flush and then Close on success. On failure, the catch only closes the stream.
            lWMStream.Flush()
            lWMStream.Close()
            _logger.Debug("File exported to {0}", lExportFilename)
            Return True
        Catch ex As Exception
            _logger.Error(ex)
            If lWMStream IsNot Nothing Then lWMStream.Close()
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Version 1 gives the plain name; higher versions insert '_n' before the extension. For
    ''' example, ('out', 'report', '.pdf', 2) gives 'out\report_2.pdf'.
    ''' </summary>
    Private Function BuildExportPath(BasePath As String, FilenameWithoutExtension As String, Extension As String, Optional Version As Integer = 1)
        Dim lVersionedFile
        If Version = 1 Then
            lVersionedFile = FilenameWithoutExtension + Extension
        Else
            lVersionedFile = FilenameWithoutExtension & "_" & Version & Extension
        End If
        Return System.IO.Path.Combine(BasePath, lVersionedFile)

    End Function

    ''' <summary>
    ''' Exports by server path. It locks the document, opens its stream, writes to the first free
    ''' name in Exportpath, then saves and unlocks. The counter starts at 2 inside the loop, so the
    ''' names match those ExportFile produces.
    ''' </summary>
    Public Function Export_WMFile(ByVal WMPath As String, ByVal Exportpath As String)
        Dim oWMObject As WMObject = Nothing
        Dim oRead As Object = Nothing
        Try

            ' A trailing backslash is ensured because the target path is built by string
            ' concatenation rather than Path.Combine.
            If Not Exportpath.EndsWith("\") Then Exportpath &= "\"
            oWMObject = GetFileByPath(WMPath)

            _logger.Debug("(Export_WMFile)Working on file: " & oWMObject.aName)


            Dim fileIO As WMFileIO = New WMFileIO()
            _logger.Debug("(Export_WMFile)ExportFileIO created...")

            oWMObject.LockFor(21)
            Try
                ' If LockFor leaves the object unlocked, lock() is tried. If that throws, the
                ' method returns False.
                If oWMObject.aLocked = False Then oWMObject.lock()
            Catch ex As Exception
                _logger.Error(ex)
                Return False
            End Try

            oRead = CObj(oWMObject).OpenStream("BinaryObject", WMObjectStreamOpenModeReadWrite)

            Dim oVersion As Integer = 2
            Dim oFilename As String = oWMObject.aName.Substring(0, oWMObject.aName.LastIndexOf("."))
            Dim oExt As String = oWMObject.aName.Substring(oWMObject.aName.LastIndexOf("."))
            Dim oPath As String = Exportpath & oFilename & oExt
            While File.Exists(oPath)
                oPath = Exportpath & oFilename & "_" & oVersion & oExt

                oVersion += 1
            End While
            _logger.Debug("Exportfilename is: " & oPath)
            fileIO.aWMStream = oRead
            fileIO.bstrOriginalFileName = oPath

            fileIO.ExportOriginal(True)
            oRead.Close()

            oWMObject.Save()
            oWMObject.unlock()
            _logger.Info(String.Format("WMFile has been exported to {0} ", oPath))
            Return True
        Catch ex As Exception
            _logger.Error(ex)
            If oRead IsNot Nothing Then oRead.Close()
            If oWMObject IsNot Nothing AndAlso oWMObject.aLocked Then UnlockObject(oWMObject)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Exports to Exportpath as DocId plus the extension taken from WMPath. If a file with that
    ''' name already exists, the export counts as done and True is returned without contacting the
    ''' server.
    ''' </summary>
    Public Function Export_WMFile_DocID(ByVal WMPath As String, ByVal Exportpath As String, ByVal DocId As Integer)
        Dim oRead As Object = Nothing
        Try

            If Not Exportpath.EndsWith("\") Then Exportpath &= "\"
            Dim oExt As String = WMPath.Substring(WMPath.LastIndexOf("."))

            Dim oPath As String = Exportpath & DocId & oExt
            _logger.Info($"(Export_WMFile_DocID)Working on file [{WMPath}] ")

            'if file already exists then exit with "true".
            If File.Exists(oPath) Then
                _logger.Info($"(Export_WMFile_DocID) DocID [{DocId}] already existing!! No action necessary!")
                Return True
            End If
            Dim oWMObject As WMObject
            Try
                oWMObject = GetFileByPath(WMPath)
            Catch ex As Exception
                _logger.Error(ex)
                _logger.Warn("No object created: " & WMPath)
                Return False
            End Try

            Dim fileIO As WMFileIO = New WMFileIO()
            _logger.Debug("(Export_WMFile_DocID)ExportFileIO created...")

            oRead = CObj(oWMObject).OpenStream("BinaryObject", 1)

            Dim oVersion As Integer = 2

            _logger.Debug($"Checking (FileExists) on [{oPath}]... ")
            While File.Exists(oPath)
                oPath = Exportpath & DocId & "_" & oVersion & oExt
                oVersion += 1
            End While
            _logger.Debug($"(Export_WMFile_DocID)Exportfilename is [{oPath}] ")
            fileIO.aWMStream = oRead
            fileIO.bstrOriginalFileName = oPath

            fileIO.ExportOriginal(True)

            Dim i As Integer = 0
            Dim oWMStreamTimedOut As Boolean = False

            ' After ExportOriginal, checks for the file up to 30000 times in a tight loop. If it
            ' never appears, the stream is closed and False is returned.
            While Not System.IO.File.Exists(oPath)

                i = i + 1

                If i = 30000 Then
                    _logger.Warn($"WMStream took too long...Check the file [{WMPath}]")
                    oWMStreamTimedOut = True
                    Exit While
                End If

            End While

            If oWMStreamTimedOut Then
                oRead.Close()
                Return False
            End If

            oRead.Close()

            _logger.Info($"WMFile DocID [{DocId}] has been exported to [{oPath}]")
            Return True
        Catch ex As Exception
            _logger.Error(ex)
            _logger.Info("Unexpected error in Export_WMFile: " & ex.Message)
            If oRead IsNot Nothing Then oRead.Close()
            Return False
        End Try

    End Function
#End Region

#Region "Versionieren"
    ''' <summary>
    ''' Finds a free '~n' name next to an existing document. While the candidate exists, the
    ''' previous '~(n-1)' suffix is removed and '~n' plus pExt is appended, starting at 2. So
    ''' 'A\doc.pdf' gives 'A\doc~2.pdf', then 'A\doc~3.pdf'. The result is server-relative once a
    ''' suffix was added; otherwise the input comes back as passed.
    ''' </summary>
    Public Function VersionWMFilename(ByVal pPath As String, ByVal pExt As String)

        Dim oPath As String = pPath
        pPath = GetNormalizedPath(pPath)

        ' The normalized path must contain a backslash. A bare file name makes LastIndexOf return
        ' -1, and Substring throws.
        Dim oSearchPath As String = pPath.Substring(0, pPath.LastIndexOf("\"))
        Dim oFilenameWM As String = pPath.Substring(pPath.LastIndexOf("\") + 1, pPath.Length - pPath.LastIndexOf("\") - 1)
        Dim oFilename As String = oFilenameWM

        Dim oArray As List(Of String) = oFilenameWM.Split("~").ToList()

        oFilenameWM = oFilenameWM.Replace(pExt, "")

        Dim i As Integer = 2

        Do While TestFileExists(oPath)
            oFilenameWM = oFilenameWM.Replace(pExt, "")

            Dim oDeleteLastVersion As String = "~" & (i - 1).ToString

            oFilenameWM = oFilenameWM.Replace(oDeleteLastVersion, "")

            'add version of original filename
            oFilenameWM = oFilenameWM & "~" & i & pExt
            i += 1
            oPath = oSearchPath & "\" & oFilenameWM
        Loop

        Return oPath
    End Function
#End Region

#Region "Test-Methoden"
    ''' <summary>
    ''' File and folder checks normalize the path first. The user and group checks below pass names
    ''' through unchanged.
    ''' </summary>
    Public Function TestFolderExists(ByVal Path As String) As Boolean
        Return TestObjectExists(GetNormalizedPath(Path), WMEntity.WMEntityFolder)
    End Function

    Public Function TestFileExists(ByVal Path As String) As Boolean
        Return TestObjectExists(GetNormalizedPath(Path), WMEntityDocument)
    End Function

    Public Function TestUserExists(ByVal Username As String) As Boolean
        Return TestObjectExists(Username, WMEntity.WMEntityUser)
    End Function

    Public Function TestGroupExists(ByVal Groupname As String) As Boolean
        Return TestObjectExists(Groupname, WMEntity.WMEntityUserGroup)
    End Function

    Public Function TestIndexTypeIsVectorIndex(ByVal IndexType As Integer) As Boolean
        Return Helpers.IsVectorIndex(IndexType)
    End Function

    Public Function TestIndexNameIsVectorIndex(ByVal IndexName As String) As Boolean
        Dim IndexType = GetIndexType(IndexName)

        Return Helpers.IsVectorIndex(IndexType)
    End Function

    ''' <summary>
    ''' Adds one trailing backslash only when it is missing, so 'Docs' and 'Docs\' both give
    ''' 'Docs\'.
    ''' </summary>
    Private Function GetNormalizedBasePath(ByVal BasePath As String) As String
        If BasePath.EndsWith("\") Then
            Return BasePath
        Else
            Return BasePath & "\"
        End If
    End Function

    ''' <summary>
    ''' Document object types only. The ObjectTypes property reads its names from this result.
    ''' </summary>
    Private Function GetObjectTypes() As WMObjects
        Try
            Return Session.GetWMObjectTypes(WMEntityDocument)
        Catch ex As Exception
            _logger.Error(ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Checks existence before fetching, so a missing name produces a warning and Nothing rather
    ''' than a COM exception.
    ''' </summary>
    Private Function GetObjectByName(ByVal ObjectName As String, ByVal ObjectType As WMEntity) As WMObject
        If Not TestSessionLoggedIn() Then Return Nothing
        If Not TestObjectExists(ObjectName, ObjectType) Then
            _logger.Warn("GetObjectByName: Object {0} does not exist!", ObjectName)
            Return Nothing
        End If

        Try
            Return Session.GetWMObjectByName(ObjectType, ObjectName)
        Catch ex As Exception
            _logger.Error(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Same pattern as GetObjectByName, but by path. The path is used exactly as given, so callers
    ''' normalize it first, as NewFileVersion and SetFolderObjecttype do.
    ''' </summary>
    Private Function GetObjectByPath(ByVal ObjectName As String, ByVal ObjectType As WMEntity) As WMObject
        If Not TestSessionLoggedIn() Then Return Nothing
        If Not TestObjectExists(ObjectName, ObjectType) Then
            _logger.Warn("GetObjectByPath: Object {0} does not exist!", ObjectName)
            Return Nothing
        End If

        Try
            Return Session.GetWMObjectByPath(ObjectType, ObjectName)
        Catch ex As Exception
            _logger.Error(ex)
            Return Nothing
        End Try

    End Function

    ''' <summary>
    ''' Guard called at the start of most public methods. If reading aLoggedin throws, the error is
    ''' logged and the session is treated as not logged in; no reconnect is attempted.
    ''' </summary>
    Private Function TestSessionLoggedIn() As Boolean
        Try
            If Session.aLoggedin Then
                Return True
            Else
                _logger.Warn("There is no active WM-Session for user {0}", _sessionUsername)
                Return False
            End If
        Catch ex As Exception
            _logger.Error(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Both reserved arguments are passed as 0. An error during the check is logged and counts as
    ''' the object not existing.
    ''' </summary>
    Private Function TestObjectExists(ObjectName As String, ObjectType As WMEntity) As Boolean
        If Not TestSessionLoggedIn() Then Return False
        Try
            Const wmReserved1 As Integer = 0
            Const wmReserved2 As Integer = 0
            Return Session.WMObjectExists(ObjectType, ObjectName, wmReserved1, wmReserved2)

        Catch ex As Exception
            _logger.Error(ex, "Error while checking existence of WMObject {0} of type {1}", ObjectName, ObjectType.ToString)
            Return False
        End Try

    End Function

#End Region

End Class
