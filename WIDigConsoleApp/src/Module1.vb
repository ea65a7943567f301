' Runs a command-line import: it sets up logging and user config, decrypts the stored password,
' logs in to Prinemex, opens the database and reads an index regex. It then parses the arguments,
' streams the source file to the target path and sets the target's indices. Each step runs only if
' the steps before it succeeded. All steps share the globals in Runtime, so ParseArgs fills the
' paths, mode, object type and index list that StreamIndexFile reads. Main returns 1 only when
' StreamIndexFile succeeds; every failure path returns 0, most of them after waiting for a key
' press.
Imports SelviRex.Modules.Database
Imports SelviRex.Modules.Logging
Imports SelviRex.Modules.Config
Imports SelviRex.Modules.Prinemex

Module Module1
    ''' <summary>
    ''' Assigned only when too few arguments arrive, and then holds the count received.
    ''' </summary>
    Dim _ArgumentLength As Integer
    Public _database As MSSQLServer
    ''' <summary>
    ''' Pattern read by Load_DB_Data; StreamIndexFile takes each index value from its third group.
    ''' </summary>
    Public oRegExArg As String

    Public Function Main(args As String()) As Integer
        Try
            ' Logging must exist first, because InitUserConfig passes LOGCONFIG to the
            ' ConfigManager and writes through LOGGER.
            LOGCONFIG = New LogConfig(LogConfig.PathType.Path, Nothing, Nothing, "SelviRex", "WIDigCons")
            LOGGER = LOGCONFIG.GetLogger

            InitUserConfig()

            LOGCONFIG.Debug = CONFIG.Config.LOG_DEBUG
            ' The logger is fetched again after Debug has been set from the loaded config.
            LOGGER = LOGCONFIG.GetLogger
            ' The password is read before the login attempt; an empty stored password or a failed
            ' decryption gives an empty string.
            Dim upw = GetUserPWPlain()
            LOGGER.Debug("Initializing MainForm....")


            Console.WriteLine("Starting up WIDig...")

            If Connect2Prinemex(upw) = True Then
                Console.WriteLine("Prinemex initialized!")
                ' AndAlso keeps Load_DB_Data from running when no database could be opened.
                If InitDatabase() = True AndAlso Load_DB_Data() = True Then


                    ' Parsing comes after the Prinemex login because the -Target@ and -WMOT@
                    ' branches call into PRINEMEX.
                    If ParseArgs(args) = True Then
                        Console.WriteLine("Parsed all arguments!")

                        If StreamIndexFile() = True Then
                            oErrorImport = False

                        Else
                            Console.WriteLine("###Error in StreamIndexFile!####")
                            oErrorImport = True

                        End If

                    Else
                        Console.WriteLine("###Error in ParseArgs!####")
                        Console.WriteLine("### Error in ParseArgs ####")
                        Console.WriteLine(oErrorMessage)
                        Console.WriteLine("### For more information check the log! Press any key to exit! ####")
                        Console.WriteLine("####################")
                        Console.ReadKey()
                        ' Returns directly, so the shared error block below is not reached; the
                        ' exit code is 0, as on the other failure paths.
                        Return 0
                    End If
                Else
                    oErrorMessage = "Could not initialize DB"
                End If
            Else
                oErrorMessage = "Could not initialize prinemex"

            End If

            ' oErrorImport starts as True. Every other path that never reaches a successful
            ' StreamIndexFile therefore ends here with 0, even when oErrorParse stays False.
            If oErrorParse Or oErrorImport Then
                Console.WriteLine(oErrorMessage)
                Console.WriteLine("### For more information check the log! Press any key to exit! ####")
                Console.WriteLine("####################")
                Console.ReadKey()
                Return 0
            Else
                Return 1
            End If
        Catch ex As Exception
            LOGGER.Error(ex)
            ' Unlike the other failure paths, this one does not wait for a key press.
            Return 0
        End Try
    End Function
    Sub InitUserConfig()
        Dim appDataFolder As String = System.Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData)
        appDataFolder &= "\SelviRex\WIDigDat"
        Dim dllPath = System.IO.Path.GetDirectoryName(System.Reflection.Assembly.GetExecutingAssembly().Location)
        ' Config is looked up in the roaming AppData folder under SelviRex\WIDigDat, the
        ' application base directory and the assembly directory.
        CONFIG = New ConfigManager(Of ClassConfig)(LOGCONFIG, appDataFolder, AppDomain.CurrentDomain.BaseDirectory, dllPath, False)
        Console.WriteLine("Config loaded!")
        LOGGER.Info("Config loaded")
    End Sub
    Public Function InitDatabase() As Boolean

        ' An empty connection string fails without any connection attempt.
        If My.Settings.MyECM_ConnectionString = String.Empty Then
            Return False
        End If

        Try
            _database = New MSSQLServer(LOGCONFIG, My.Settings.MyECM_ConnectionString, 120)
            ' A constructed object is not enough; only DBInitialized decides success.
            If _database.DBInitialized Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            LOGGER.Error(ex)
            Return False
        End Try

    End Function

    ''' <summary>
    ''' Must run after InitDatabase because it queries _database; the pattern it stores in oRegExArg
    ''' is used for every index entry.
    ''' </summary>
    Public Function Load_DB_Data()
        Try
            Dim sql As String = "SELECT [REGEX] FROM [TBDD_FUNCTION_REGEX] WHERE FUNCTION_NAME = 'WM-INDEXER-INDEX_GROUP'"

            oRegExArg = _database.GetScalarValue(sql, 120)

            ' No row gives Nothing, whose Length throws; an empty pattern fails as well.
            If oRegExArg.Length = 0 Then Return False

            Return True
        Catch ex As Exception
            LOGGER.Error(ex)
            Return False
        End Try
    End Function


    Private Function Connect2Prinemex(oPW As String)
        Try
            PRINEMEX = New Prinemex(LOGCONFIG, False, CONFIG.Config.WMDrive, CONFIG.Config.WMRelPath, True, CONFIG.Config.WMServer, CONFIG.Config.WMUsername, oPW, CONFIG.Config.Domain)
            ' Returns True only with a logged-in session; otherwise execution leaves the Try and
            ' the untyped function returns Nothing, which Main's = True test does not accept.
            If Not IsNothing(PRINEMEX) Then
                If PRINEMEX.SessionLoggedin Then
                    LOGGER.Debug("prinemex initialisiert")
                    Return True
                End If
            End If
        Catch ex As Exception
            LOGGER.Warn("CHECKING WMConnectivity: " & ex.Message)
            Return False
        End Try
    End Function
    Private Function GetUserPWPlain()
        Try
            Dim oC As New ClassEncryption("<ENCRYPTION_KEY>")
            Dim oStrDecrypted As String
            ' An empty stored password is passed on as empty instead of being decrypted.
            If CONFIG.Config.WMUserPW = String.Empty Then
                oStrDecrypted = ""
            Else
                oStrDecrypted = oC.DecryptData(CONFIG.Config.WMUserPW)
            End If

            Return oStrDecrypted
        Catch ex As Exception
            ' A decryption failure yields an empty password, so the login is still attempted.
            LOGGER.Warn("Error in GetUserPWPlain - the password could not be decrypted", False)
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' Reads the arguments in order and fills the Runtime globals. Order matters: -Target@ uses
    ''' oMode as set so far (IMPV by default), and index text keeps growing once -index@ has been
    ''' seen.
    ''' </summary>
    Public Function ParseArgs(pArguments As String(), Optional pTest As Boolean = False)
        Dim oStartIndex As Boolean = False
        Dim oIndex As String = ""

        Try

            ' At least four arguments are required; with three or fewer, parsing fails before any
            ' argument is inspected.
            If pArguments.Length <= 3 Then
                _ArgumentLength = pArguments.Length
                LOGGER.Warn(String.Format("Insufficient number of arguments [{0}]!", pArguments.Length))
                Console.WriteLine(String.Format("Insufficient number of arguments - {0}", Now.ToString()))
                oErrorParse = True
                Return False
            End If

            Dim argCounter As Integer = 0
            Dim oSplitArr As String()

            For Each argument As String In pArguments

                LOGGER.Debug(String.Format("[{0}] {1}", argCounter, argument))

                ' Every double quote is removed before the prefix checks, so quoted arguments
                ' still match.
                argument = argument.Replace("""", "")

                If argument.StartsWith("-Source@") Then
                    oSourceFile = argument.Replace("-Source@", "")

                    ' A missing source file stops parsing at once.
                    If System.IO.File.Exists(oSourceFile) = False Then
                        LOGGER.Warn(String.Format("Parser@Sourcefile - File [{0}] is not existing!", oSourceFile))
                        oErrorMessage += vbNewLine & String.Format("Parser@Sourcefile - File [{0}] is not existing!", oSourceFile)
                        oErrorParse = True
                        Return False
                    End If
                ElseIf argument.StartsWith("-Mode@") Then
                    oMode = argument.Replace("-Mode@", "").ToUpper()
                ElseIf argument.StartsWith("-Target@") Then
                    oTargetPath = argument.Replace("-Target@", "")
                    Dim oDirName = IO.Path.GetDirectoryName(oTargetPath)

                    oExtension = System.IO.Path.GetExtension(oTargetPath)

                    ' The normalized original path is kept so that it can be compared with the
                    ' versioned name below.
                    Dim oWMFileNew = PRINEMEX.GetNormalizedPath(oTargetPath)

                    ' A missing target is only logged and is not treated as an error.
                    If PRINEMEX.TestFileExists(oTargetPath) = False Then
                        LOGGER.Info(String.Format("WMFile [{0}] not existing!", oTargetPath))
                    End If

                    ' In IMPV mode, a versioned name that differs from the normalized path,
                    ' compared ignoring case, replaces oTargetPath.
                    If oMode = "IMPV" Then
                        Dim ONewTargetPath As Object = PRINEMEX.VersionWMFilename(oTargetPath, IO.Path.GetExtension(oTargetPath))


                        If oWMFileNew.ToUpper() <> ONewTargetPath.ToString().ToUpper() Then
                            LOGGER.Info(String.Format("Target [{0}] already existed!! - NewWMFilename [{1}]", oWMFileNew, ONewTargetPath))
                            oTargetPath = ONewTargetPath
                        End If
                    End If
                    ' NewFolder runs for every -Target@ in every mode, using the possibly
                    ' versioned path.
                    PRINEMEX.NewFolder(oTargetPath, oExtension)

                ElseIf argument.StartsWith("-WMOT@") Then
                    oWMObjecttype = argument.Replace("-WMOT@", "")

                    Dim oObjecttypeFound As Boolean = False

                    Dim allowedprinemexobjecttypes = PRINEMEX.ObjectTypes
                    ' The given type must equal one of PRINEMEX.ObjectTypes; WMIndices is filled
                    ' only after a match.
                    For Each Objekttype As String In allowedprinemexobjecttypes
                        If oWMObjecttype = Objekttype Then
                            oObjecttypeFound = True
                            Exit For
                        End If
                    Next


                    ' An unknown type returns False without setting oErrorParse; Main still
                    ' reports it through its ParseArgs error branch.
                    If oObjecttypeFound = False Then
                        LOGGER.Info(String.Format("WMObjekttype [{0}] not existing!!", oWMObjecttype))
                        oErrorMessage += vbNewLine & String.Format("WMObjekttype [{0}] not existing!!", oWMObjecttype)
                        Return False
                    End If

                    'only load indices for chosen object type 

                    WMIndices = PRINEMEX.GetIndiciesByObjecttype(oWMObjecttype)
                ElseIf argument.StartsWith("-index@") Then
                    ' Text after -index@ starts the index string; a second -index@ replaces it.
                    oIndex = argument
                    oStartIndex = True
                    oIndex = oIndex.Replace("-index@", "")
                Else
                    ' An argument matching no prefix is appended with a space, so a value split
                    ' into several arguments by spaces is joined again; such arguments before
                    ' -index@ are ignored.
                    If oStartIndex = True Then
                        oIndex &= " " & argument
                    End If

                End If

                argCounter += 1

            Next

            ' Entries are separated by #~# and empty ones are dropped. For example,
            ' -index@A=1#~#B=two and words as two arguments give A=1#~#B=two words, which splits
            ' into A=1 and B=two words.
            oSplitArr = oIndex.Split(New String() {"#~#"}, StringSplitOptions.RemoveEmptyEntries)

            LOGGER.Info(String.Format(" [{0}] Indices transmitted...", oSplitArr.Length))

            oIndexArr = oSplitArr

            Return True

        Catch ex As Exception
            LOGGER.Warn("Error in ParseArgs:" & vbNewLine & ex.Message)

            ' Any exception is appended to oErrorMessage and sets oErrorParse, so Main's error
            ' output includes it.
            oErrorMessage += vbNewLine & "Error in ParseArgs:" & vbNewLine & ex.Message
            oErrorParse = True

            Console.WriteLine(String.Format("Error in ParseArgs - {0}", Now.ToString()))
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Imports the source file according to oMode, then sets each index from oIndexArr on the
    ''' target. It needs ParseArgs, Load_DB_Data and the Prinemex login to have run first.
    ''' </summary>
    Public Function StreamIndexFile()
        Try
            Dim _returnValue As Boolean = False

            ' IMPV streams directly, IMPO deletes the target first and streams only if that
            ' succeeded, and NI skips the import and indexes the existing target; any other mode
            ' leaves the result False.
            If oMode = "IMPV" Then
                'IMP = Import
                _returnValue = PRINEMEX.NewFileStream(oSourceFile, oTargetPath)
            ElseIf oMode = "IMPO" Then
                'Lösche die Datei, wenn existent
                Dim _RemoveFile = PRINEMEX.RemoveFile(oTargetPath)

                If _RemoveFile = True Then
                    _returnValue = PRINEMEX.NewFileStream(oSourceFile, oTargetPath)
                Else
                    LOGGER.Warn("Mode ImportOverwrite is active - but WMFile could not be deleted!!")
                End If
            ElseIf oMode = "NI" Then
                'NI = No Import
                _returnValue = True
            End If


            If _returnValue = True Then
                LOGGER.Info(String.Format("File successfully streamed to prinemex [{0}]! Now indexing...", oTargetPath))

                For Each oIndex In oIndexArr
                    ' The index name is the text before the first '='; the value comes from the
                    ' regex, not from this split.
                    Dim oSplitIndex() As String = oIndex.Split("=")
                    Dim oIndexName = oSplitIndex(0)
                    Dim Results As System.Text.RegularExpressions.Match
                    ' The database pattern is applied to the whole entry, ignoring case, and each
                    ' match sets the index again from its group 3.
                    Dim r As New System.Text.RegularExpressions.Regex(oRegExArg, System.Text.RegularExpressions.RegexOptions.IgnoreCase)
                    Dim oIndexValue As Object

                    Results = r.Match(oIndex)
                    Do While Results.Success

                        'Suche in "3. Gruppe" nach dem Index-Value

                        Dim oIndexValueRAW = Results.Groups(3)
                        If IsNothing(oIndexValueRAW.Value) = False Then
                            oIndexValue = oIndexValueRAW.Value
                            Console.WriteLine(String.Format("Indexvalue: {0}", oIndexValue))
                        End If

                        ' Matches with an empty value set nothing, and the loop moves on to the
                        ' next match.
                        If Len(oIndexValue) > 0 Then
                            If WMIndex_exists(oIndexName) = True Then
                                LOGGER.Info(String.Format("Setting Index: oIndexName [{0}] - oIndexvalue [{1}]", oIndexName, oIndexValue))

                                If PRINEMEX.SetFileIndex(oTargetPath, oIndexName, oIndexValue, oWMObjecttype) = False Then
                                    LOGGER.Info("Index could not be set...")

                                    ' After a failed SetFileIndex or an unknown index name, the
                                    ' target is removed and Exit For leaves the outer loop, so no
                                    ' later entries are processed.
                                    Dim bDeleted = PRINEMEX.RemoveFile(oTargetPath)

                                    If bDeleted = True Then
                                        LOGGER.Info("File deleted after error!")
                                    End If

                                    _returnValue = False
                                    Exit For
                                End If
                            Else
                                LOGGER.Warn(String.Format("Transmitted index with name [{0}] is not existing in WM Objecttype!", oIndexName))

                                Dim bDeleted = PRINEMEX.RemoveFile(oTargetPath)

                                If bDeleted = True Then
                                    LOGGER.Info("File deleted after error!")
                                End If

                                _returnValue = False
                                Exit For
                            End If
                        End If

                        Results = Results.NextMatch
                    Loop
                Next

                If _returnValue = True Then
                    LOGGER.Info("Import finished!")
                    oErrorImport = False
                End If


            End If


            ' True only if the import step succeeded and every index was set.
            Return _returnValue
        Catch ex As Exception
            LOGGER.Warn(String.Format("Error while indexing: {0}", ex.Message))
            ' A file imported by this run is removed again, as on the other indexing errors. Returns
            ' Nothing, which Main treats as failure.
            If oMode <> "NI" Then PRINEMEX.RemoveFile(oTargetPath)
            Exit Function
        End Try


    End Function

    ''' <summary>
    ''' Exact-match linear search over the indices loaded by ParseArgs for the chosen object type.
    ''' </summary>
    Private Function WMIndex_exists(pIndex As String)
        For Each oIndex As String In WMIndices
            If oIndex = pIndex Then
                Return True
            End If
        Next

        Return False


    End Function
End Module
