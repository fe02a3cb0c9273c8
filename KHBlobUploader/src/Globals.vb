' Holds the process-wide state and helpers of an upload service: one shared data object and its
' connection, reporting to an event log or a message box, a per-process temp folder tree, cached
' Azure Blob Storage settings, and thin wrappers around named SQL statements. ReConnect builds the
' data object, opens its connection and checks every folder returned by the Folders query, and
' that check is what fills SCWPFolder and PRECEDENTFolder. Problems are reported through
' WriteEventLogEntry or WriteEventLogError, which write to the KHBlobUploaderServiceLog event log
' when Application.bRunningInService is set and show a message box otherwise. The SQL wrappers
' fetch text with ResCode.GetSQLStatement, fill %nn placeholders, run it through DBCode, and catch
' errors from running it, turning them into False, Nothing or 1000. The settings properties read
' KHCommonControls.SharedProc configuration once and keep the result in private fields until a
' setter replaces it.
Imports System
Imports System.IO
Imports GalvoNix
Imports System.Collections.Generic
Imports KHAzureFunctions
#If Not NETStandard21 Then
Imports Microsoft.Win32
Imports System.Collections
#End If
''' <summary>
''' Every member is Shared, so the data object, folder paths and cached settings are one copy per
''' process, seen by every caller.
''' </summary>
Public Class Globals


    ''' <summary>
    ''' Replaced by ReConnect and released by Disconnect. Disconnect does not set it back to
    ''' Nothing, so after a Disconnect it still refers to the disposed object until the next
    ''' ReConnect overwrites it.
    ''' </summary>
    Friend Shared Property oKHD As GalvoNix.KHData = Nothing

    ''' <summary>
    ''' Set by ReConnect from a Folders row whose folder exists and whose ISSCWPFolder flag is true.
    ''' If several rows qualify, the last one wins, and if none does, the previous value is kept.
    ''' </summary>
    Friend Shared Property SCWPFolder As String = String.Empty
    ''' <summary>
    ''' Set like SCWPFolder but from rows flagged ISPRECEDENTFolder. That flag is only looked at
    ''' when ISSCWPFolder is false for the same row.
    ''' </summary>
    Friend Shared Property PRECEDENTFolder As String = String.Empty

    ''' <summary>
    ''' Opens software\Evlavel\KHBlobUploaderService under the current user's hive, creating the
    ''' missing levels, with write access. When running as a service, the current user is the
    ''' service's "Log On As" account. Any level that cannot be opened or created logs an error and
    ''' returns Nothing.
    ''' </summary>
    Public Shared Function GetKHBlobUploaderServiceRegistryKey() As Microsoft.Win32.RegistryKey
        ' Each level is opened first and created only when opening throws or gives Nothing, so an
        ' existing key is reused as it is. The software level itself is never created, and without
        ' it the method stops at once.
        Dim regSoftware As Microsoft.Win32.RegistryKey = Nothing
            Try
                regSoftware = Microsoft.Win32.Registry.CurrentUser.OpenSubKey("software", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            WriteEventLogEntry("Error reading Current User's software Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
            regSoftware = Nothing
            End Try
            ' Both a thrown exception and a plain Nothing end here, and each case gets its own log
            ' entry, so the log shows which of the two happened.
            If regSoftware Is Nothing Then
            WriteEventLogEntry("Reading Current User's software Registry Key returned Nothing", EventLogEntryType.Error)
            Return Nothing
            End If

            Dim regEvlavel As Microsoft.Win32.RegistryKey = Nothing
            Try
                regEvlavel = regSoftware.OpenSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            WriteEventLogEntry("Error reading Current User's software\Evlavel Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
            regEvlavel = Nothing
            End Try
            ' An open failure is logged as an error even when the create that follows succeeds, so
            ' a first run on a new profile leaves that entry behind.
            If regEvlavel Is Nothing Then
                Try
                    regEvlavel = regSoftware.CreateSubKey("Evlavel", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                WriteEventLogEntry("Error creating Current User's software\Evlavel Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
                regEvlavel = Nothing
                End Try
            End If

            If regEvlavel Is Nothing Then
            WriteEventLogEntry("Reading Current User's software\Evlavel Registry Key returned Nothing", EventLogEntryType.Error)
            Return Nothing
            End If

            Dim regKHBlobUploaderServices As Microsoft.Win32.RegistryKey = Nothing
            Try
                regKHBlobUploaderServices = regEvlavel.OpenSubKey("KHBlobUploaderService", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
            WriteEventLogEntry("Error reading Current User's software\Evlavel\KHBlobUploaderServices Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
            regKHBlobUploaderServices = Nothing
            End Try
            If regKHBlobUploaderServices Is Nothing Then
                Try
                    regKHBlobUploaderServices = regEvlavel.CreateSubKey("KHBlobUploaderService", Microsoft.Win32.RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                WriteEventLogEntry("Error creating Current User's software\Evlavel\KHBlobUploaderServices Registry Key" & vbCrLf & ex.Message, EventLogEntryType.Error)
                regKHBlobUploaderServices = Nothing
                End Try
            End If

            ' The parent keys are closed once the child has been tried. The returned key stays
            ' open with write access and is the caller's to Close. If the last level could not be
            ' opened or created, the result is Nothing.
            regEvlavel.Close()
            regSoftware.Close()
            Return regKHBlobUploaderServices
    End Function
    ''' <summary>
    ''' Service mode writes to the event log; otherwise a message box is shown, with the information
    ''' icon only for Information entries and the exclamation icon for every other entry type.
    ''' </summary>
    Public Shared Sub WriteEventLogEntry(ByVal sEntry As String, ByVal nType As EventLogEntryType)

        If Application.bRunningInService Then
            Try
                ' If the source is already registered, its log name is looked up. When the source
                ' belongs to another log it is deleted so that it can be registered again under
                ' KHBlobUploaderServiceLog below.
                If System.Diagnostics.EventLog.SourceExists("KHBlobUploaderService") Then
                    Dim MyLog As String = ""
                    Try
                        ' If the lookup throws, MyLog stays empty, which also differs from the
                        ' expected name and so also deletes the source.
                        MyLog = System.Diagnostics.EventLog.LogNameFromSourceName("KHBlobUploaderService", System.Environment.MachineName)
                    Catch
                    End Try
                    If MyLog <> "KHBlobUploaderServiceLog" Then System.Diagnostics.EventLog.DeleteEventSource("KHBlobUploaderService")
                End If

                ' Creating an event source requires administrative rights. A failure to check or
                ' create the source is swallowed, and the write is still tried.
                Dim objEventSourceCreationData As New System.Diagnostics.EventSourceCreationData("KHBlobUploaderService", "KHBlobUploaderServiceLog")
                If Not System.Diagnostics.EventLog.SourceExists("KHBlobUploaderService") Then
                    System.Diagnostics.EventLog.CreateEventSource(objEventSourceCreationData)
                End If
            Catch
            End Try

            ' Opening the log and writing the entry share one Try, and every failure in it is
            ' dropped, so in service mode a lost entry leaves no trace and the caller carries on.
            Dim eventLog1 As System.Diagnostics.EventLog = Nothing
            Try
                eventLog1 = New System.Diagnostics.EventLog("KHBlobUploaderServiceLog", System.Environment.MachineName, "KHBlobUploaderService")
                eventLog1.WriteEntry(sEntry, nType)
            Catch ex As Exception
            End Try
            ' Dispose is wrapped on its own so that a failure there cannot hide the outcome of the
            ' write.
            If eventLog1 IsNot Nothing Then
                Try
                    eventLog1.Dispose()
                Catch ex As Exception
                End Try
            End If
            eventLog1 = Nothing
            ' This forces a full garbage collection after every entry written in service mode,
            ' which is a cost on each logging call.
            GC.Collect()

        Else
            ' Only Information gets the information icon. Error, Warning and the audit types all
            ' show the exclamation icon.
            Select Case nType
                Case EventLogEntryType.Information
                    MsgBox(sEntry, vbInformation, "KHBlobUploader")
                Case Else
                    MsgBox(sEntry, vbExclamation, "KHBlobUploader")
            End Select


        End If

    End Sub

    ''' <summary>
    ''' Uses the same source check and registration as WriteEventLogEntry but always writes an Error
    ''' entry. Outside service mode the message box shows sEntry alone, without the exception text.
    ''' </summary>
    Public Shared Sub WriteEventLogError(ByVal sEntry As String, ByVal ex As Exception)

            If Application.bRunningInService Then
                Try
                    If System.Diagnostics.EventLog.SourceExists("KHBlobUploaderService") Then
                        Dim MyLog As String = ""
                        Try
                            MyLog = System.Diagnostics.EventLog.LogNameFromSourceName("KHBlobUploaderService", System.Environment.MachineName)
                        Catch
                        End Try
                        If MyLog <> "KHBlobUploaderServiceLog" Then System.Diagnostics.EventLog.DeleteEventSource("KHBlobUploaderService")
                    End If

                    Dim objEventSourceCreationData As New System.Diagnostics.EventSourceCreationData("KHBlobUploaderService", "KHBlobUploaderServiceLog")
                    If Not System.Diagnostics.EventLog.SourceExists("KHBlobUploaderService") Then
                        System.Diagnostics.EventLog.CreateEventSource(objEventSourceCreationData)
                    End If
                Catch
                End Try

                Dim eventLog1 As System.Diagnostics.EventLog = Nothing
                Try
                    eventLog1 = New System.Diagnostics.EventLog("KHBlobUploaderServiceLog", System.Environment.MachineName, "KHBlobUploaderService")
                    ' The exception message goes on a new line after the caller's text, for
                    ' example "Trying to create BlobStorageTransferTable" followed by the message.
                    ' With ex as Nothing only sEntry is written.
                    If ex IsNot Nothing Then
                        sEntry = sEntry & vbCrLf & ex.Message
                    End If
                    eventLog1.WriteEntry(sEntry, EventLogEntryType.Error)
                Catch exInner As Exception
                End Try
                If eventLog1 IsNot Nothing Then
                    Try
                        eventLog1.Dispose()
                    Catch exInner As Exception
                    End Try
                End If
                eventLog1 = Nothing
                GC.Collect()

            Else
                MsgBox(sEntry, vbExclamation, "KHBlobUploader")

            End If

    End Sub

    ''' <summary>
    ''' If the current connection is open, this returns True at once. Otherwise it disposes the old
    ''' object, builds a new one, checks its error code, opens the connection and checks each folder
    ''' from the Folders query. False means the object could not be built, reported a positive error
    ''' code, or a listed folder was unreachable.
    ''' </summary>
    Public Shared Function ReConnect() As Boolean

        If Not IsConnected() Then
            Disconnect()
        Else
            ReConnect = True
            Exit Function
        End If

        Dim bGoodConnection As Boolean
        Try
            ' Building the object may throw. The full exception text and its message are logged
            ' and the method gives up, leaving oKHD as it was before.
            oKHD = New KHData
        Catch ex As Exception
            WriteEventLogEntry("Failed to establish Connection to Evlavel database: " & vbCrLf & vbCrLf & ex.ToString() & vbCrLf & ex.Message, EventLogEntryType.Error)
            ReConnect = False

            Exit Function
        End Try

        ' Covers a constructor that completes without throwing yet leaves no object, which gets
        ' its own message so the two cases can be told apart.
        If oKHD Is Nothing Then
            WriteEventLogEntry("System did not create a Evlavel Data Connection. No errors were raised.", EventLogEntryType.Error)
            ReConnect = False
            Exit Function
        End If

        ' A positive error code means the object exists but is not usable. The message gathers
        ' what can be checked: the code and error text, the console path and whether that file
        ' exists, the executable path and whether sam.ini is found. For example, code 3 with text
        ' "x" starts the message as "3 - x".
        If oKHD.KHErrorCode() > 0 Then
            Dim sError As String = oKHD.KHErrorCode().ToString
            If oKHD.KHError IsNot Nothing Then
                If Not String.IsNullOrEmpty(oKHD.KHError) Then _
                    sError = sError & " - " & oKHD.KHError.Trim
            End If
            sError = sError & vbCrLf & "Console: "
            Try
                ' Each diagnostic has its own Try, so a property that throws adds UNABLE TO
                ' ESTABLISH instead of ending the report. A Nothing value and an empty value are
                ' reported differently.
                If oKHD.EvlavelConsole() Is Nothing Then
                    sError = sError & " NOT PRESENT"
                ElseIf String.IsNullOrEmpty(oKHD.EvlavelConsole) Then
                    sError = sError & " BLANK"
                Else
                    sError = sError & " " & oKHD.EvlavelConsole
                    sError = sError & vbCrLf & "Console Exists: "
                    Try
                        If IO.File.Exists(oKHD.EvlavelConsole) = True Then
                            sError = sError & "True"
                        Else
                            sError = sError & "False"
                        End If
                    Catch exInner As Exception
                        sError = sError & "Error trying to establish Console existence - " & exInner.Message
                    End Try
                End If
            Catch
                sError = sError & " UNABLE TO ESTABLISH"
            End Try
            sError = sError & vbCrLf & "EXE Path: "
            Try
                If oKHD.EvlavelExePath() Is Nothing Then
                    sError = sError & " NOT PRESENT"
                ElseIf String.IsNullOrEmpty(oKHD.EvlavelExePath) Then
                    sError = sError & " BLANK"
                Else
                    sError = sError & " " & oKHD.EvlavelExePath
                    sError = sError & vbCrLf & "SAM Exists: "
                    ' sam.ini is looked for first in the executable path and then beside the
                    ' running assembly. Only the location where it was found is added to the
                    ' message.
                    Dim SAM As String = IO.Path.Combine(oKHD.EvlavelExePath, "sam.ini")
                    Try
                        If IO.File.Exists(SAM) Then
                            sError = sError & "True"
                            sError = sError & vbCrLf & "SAM: " & SAM
                        Else
                            Dim ThisAssemblyUri As New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
                            SAM = Path.Combine(Path.GetDirectoryName(ThisAssemblyUri.LocalPath), "sam.ini")
                            If Not IO.File.Exists(SAM) Then SAM = String.Empty
                            If String.IsNullOrEmpty(SAM) Then
                                sError = sError & "False"
                            Else
                                sError = sError & "True"
                                sError = sError & vbCrLf & "SAM: " & SAM
                            End If
                        End If
                    Catch exInner As Exception
                        sError = sError & "Error trying to establish SAM existence - " & exInner.Message
                    End Try
                End If
            Catch
                sError = sError & " UNABLE TO ESTABLISH"
            End Try

            ' The error text ends with advice on the service's Log On As account, because the
            ' checks above depend on what that account can reach.
            sError = sError & vbCrLf & vbCrLf & "Please check the ""Log On As"" values for this Service and ensure that you are using Credentials that have full access to the Evlavel Application and the Database from this machine's location"
            WriteEventLogEntry(sError, EventLogEntryType.Error)
            ReConnect = False
            Exit Function

        End If

        ' From here on the object counts as usable, and only a bad folder turns the result back to
        ' False. If the database connection does not open, that is recorded in sMessage, the
        ' folder check is skipped, and the result stays True.
        bGoodConnection = True

        With oKHD
            Dim sMessage As String
            If oKHD.EvlavelConnection Is Nothing Then
                sMessage = "Connection to the Database failed. No connection object" & vbCrLf & vbCrLf
            Else
                Try
                    ' The connection is opened only when it is not already Open, and then its
                    ' state is read again, so the message reports what actually happened rather
                    ' than assuming Open succeeded.
                    If Not oKHD.EvlavelConnection.State = ConnectionState.Open Then
                        oKHD.EvlavelConnection.Open()
                    End If
                    If Not oKHD.EvlavelConnection.State = ConnectionState.Open Then
                        sMessage = "Connection to the Database failed. Database left in State: " & oKHD.EvlavelConnection.State.ToString & vbCrLf & vbCrLf
                    Else
                        sMessage = "Connection to the Database succeeded" & vbCrLf & vbCrLf
                    End If
                Catch ex As Exception
                    sMessage = "Failed to check Database Connection State: " & ex.Message & vbCrLf & vbCrLf
                End Try
            End If

            ' The summary collected here is only written when Application.mbDebugMode is set, as
            ' an Information entry.
            sMessage = sMessage & "Console: " & oKHD.EvlavelConsole & vbCrLf
            Dim sSAM As String

            ' This repeats the sam.ini search from the error branch, and an empty value in the
            ' summary means neither location has the file.
            sSAM = IO.Path.Combine(oKHD.EvlavelExePath, "sam.ini")
            If Not IO.File.Exists(sSAM) Then
                Dim ThisAssemblyUri As New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
                sSAM = Path.Combine(Path.GetDirectoryName(ThisAssemblyUri.LocalPath), "sam.ini")
                If Not IO.File.Exists(sSAM) Then sSAM = String.Empty

            End If

            sMessage = sMessage & "SAM: " & sSAM & vbCrLf

            sMessage = sMessage & "Server: " & oKHD.EvlavelServer & vbCrLf
            sMessage = sMessage & "Database: " & oKHD.GalvoNixbase & vbCrLf

            If Application.mbDebugMode Then
                WriteEventLogEntry(sMessage, EventLogEntryType.Information)
            End If

            'check that the UNC values in the Global Settings Folders are actually good
            Try
                ' Any exception that escapes the folder check is dropped by the surrounding Try,
                ' and bGoodConnection keeps whatever value it had at that point.
                If Not oKHD.EvlavelConnection Is Nothing Then
                    If oKHD.EvlavelConnection.State = ConnectionState.Open Then

                        ' The Folders statement must return a Folder column. ISSCWPFolder and
                        ' ISPRECEDENTFolder are read inside each row's Try, so a missing column or
                        ' a DBNull flag raises there, is logged with that folder, and marks the
                        ' connection bad.
                        Dim sSQL As String = KHBlobUploader.ResCode.GetSQLStatement("Folders")

                        Dim SetupDataSet As DataSet = Nothing


                        Try
                            SetupDataSet = DBCode.FillDataSetWithoutTransactionFromSQLStatement(sSQL)
                        Catch ex As Exception
                            ' A failed query is logged only as Information and leaves SetupDataSet
                            ' as Nothing. No folder is then checked and the result can still be
                            ' True.
                            WriteEventLogEntry("Unable to execute SQL Statement" & vbCrLf & sSQL & vbCrLf & vbCrLf & ex.Message, EventLogEntryType.Information)
                        End Try
                        If SetupDataSet IsNot Nothing Then


                            If SetupDataSet.Tables IsNot Nothing Then
                                If SetupDataSet.Tables.Count > 0 Then
                                    If SetupDataSet.Tables(0).Columns IsNot Nothing Then
                                        If SetupDataSet.Tables(0).Columns.Contains("Folder") Then
                                            If SetupDataSet.Tables(0).Rows IsNot Nothing Then
                                                If SetupDataSet.Tables(0).Rows.Count > 0 Then
                                                    ' Every row is checked even after a failure, so the
                                                    ' log lists every unreachable folder in one pass.
                                                    For Each row As DataRow In SetupDataSet.Tables(0).Rows

                                                        Dim bAccessible As Boolean = False
                                                        Try
                                                            ' Directory.Exists returns False rather than
                                                            ' throwing when a path is unreachable or access is
                                                            ' denied, so such folders are reported as not
                                                            ' existing.
                                                            bAccessible = Directory.Exists(row("Folder").ToString.Trim)
                                                            If bAccessible = False Then
                                                                bGoodConnection = False
                                                                WriteEventLogEntry("Error trying to access folder: " & row("Folder").ToString.Trim & " - Folder does not exist", EventLogEntryType.Error)
                                                            Else
                                                                ' The SCWP flag is tested first, so a row with both
                                                                ' flags set only updates SCWPFolder. A row with
                                                                ' neither flag is still checked for existence but
                                                                ' sets no path.
                                                                If CBool(row("ISSCWPFolder")) Then
                                                                    SCWPFolder = row("Folder").ToString.Trim
                                                                ElseIf CBool(row("ISPRECEDENTFolder")) Then
                                                                    PRECEDENTFolder = row("Folder").ToString.Trim
                                                                End If
                                                            End If
                                                        Catch ex As Exception
                                                            ' If reading the Folder value itself fails while the
                                                            ' message is built, a generic message naming the
                                                            ' setup tables is logged instead.
                                                            Try
                                                                WriteEventLogEntry("Error trying to access folder: " & row("Folder").ToString.Trim & " - " & ex.Message, EventLogEntryType.Error)
                                                            Catch
                                                                WriteEventLogEntry("Error trying to access folders. Please check UNCAlias table and SCWPFolder in SystemConfig", EventLogEntryType.Error)
                                                            End Try
                                                            bGoodConnection = False
                                                        End Try
                                                    Next


                                                End If
                                            End If
                                        End If
                                    End If
                                End If
                            End If

                            Try
                                ' The data set is disposed here, but only on the path where the
                                ' query returned one.
                                SetupDataSet.Dispose()
                            Catch
                            End Try

                        End If

                    End If
                End If
            Catch
            End Try

        End With

        ' The summary entry above and this final error are separate, so the log keeps the
        ' folder-specific entries first and this overall one last.
        If Not bGoodConnection Then
            WriteEventLogEntry("The Service is unable to access the Network locations that it needs to access in order to perform the functionality required. Please review previous messages in this Event Log for further details" & vbCrLf & vbCrLf & "Please ensure that the necessary Network locations can be reached from this Machine, and that the ""Log On As"" values for this Service are using Credentials that are able to access these locations when running as a Service", EventLogEntryType.Error)
            ReConnect = False
            Exit Function
        End If

        ReConnect = True

    End Function

    ''' <summary>
    ''' Close and Dispose are tried separately and their errors ignored, so Dispose still runs when
    ''' Close fails.
    ''' </summary>
    Public Shared Sub Disconnect()

        If oKHD IsNot Nothing Then
            Try
                oKHD.CloseConnection()
            Catch
            End Try
            Try
                oKHD.Dispose()
            Catch
            End Try
        End If

    End Sub
    ''' <summary>
    ''' Declared without As, so the result is an Object holding a Boolean. It is True only when the
    ''' object exists, its connection exists and that connection is Open.
    ''' </summary>
    Public Shared Function IsConnected()

        If oKHD Is Nothing Then
            IsConnected = False
        Else

            If oKHD.EvlavelConnection Is Nothing Then
                IsConnected = False
            Else
                If Not oKHD.EvlavelConnection.State = ConnectionState.Open Then
                    IsConnected = False
                Else
                    IsConnected = True
                End If
            End If
        End If

    End Function
    ''' <summary>
    ''' Cache for EvlavelTempFolderPath. It is set only after the whole tree exists, so a failed
    ''' build leaves it empty and the next read tries again.
    ''' </summary>
    Private Shared Property msEvlavelTempFolderPath As String
    ''' <summary>
    ''' Builds and creates &lt;LocalApplicationData&gt;\Evlavel\&lt;process name&gt;\Temp, falling
    ''' back to the system temp path when LocalApplicationData is unavailable. An example is
    ''' C:\Users\name\AppData\Local\Evlavel\KHBlobUploader\Temp. Returns an empty string if any
    ''' level cannot be found or created.
    ''' </summary>
    Public Shared ReadOnly Property EvlavelTempFolderPath() As String
        Get

            Dim sBasePath As String = ""

            ' Once the path is cached, it is returned without checking that the folder still
            ' exists.
            If Not String.IsNullOrEmpty(msEvlavelTempFolderPath) Then
                EvlavelTempFolderPath = msEvlavelTempFolderPath
                Exit Property
            End If

            Try
                sBasePath = System.Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            Catch ex As Exception
            End Try
            ' LocalApplicationData can be empty, for example for an account without a loaded
            ' profile, and then the system temp path is used instead.
            If sBasePath = "" Then
                Try
                    sBasePath = System.IO.Path.GetTempPath()
                Catch ex As Exception
                End Try
            End If

            Dim bBasePathExists As Boolean = False
            If sBasePath = "" Then
                EvlavelTempFolderPath = ""
                Exit Property
            End If

            Try
                ' GetTempPath ends with a backslash, and it is removed here before the existence
                ' check.
                If Right(sBasePath, 1) = "\" Then sBasePath = sBasePath.Substring(0, sBasePath.Length - 1)
            Catch ex As Exception
            End Try

            Try
                bBasePathExists = IO.Directory.Exists(sBasePath)
            Catch ex As Exception
            End Try
            ' The base folder is never created. Only the Evlavel, process-name and Temp levels
            ' below it are created when missing.
            If Not bBasePathExists Then
                EvlavelTempFolderPath = ""
                Exit Property
            End If

            sBasePath = IO.Path.Combine(sBasePath, "Evlavel")

            Try
                If Not IO.Directory.Exists(sBasePath) Then IO.Directory.CreateDirectory(sBasePath)
            Catch ex As Exception
                EvlavelTempFolderPath = ""
                Exit Property
            End Try


            ' Using the process name gives each executable its own tree, so processes with
            ' different names do not purge each other's Temp folders.
            sBasePath = IO.Path.Combine(sBasePath, GetMyRunName)
            Try
                If Not IO.Directory.Exists(sBasePath) Then IO.Directory.CreateDirectory(sBasePath)
            Catch ex As Exception
                EvlavelTempFolderPath = ""
                Exit Property
            End Try

            sBasePath = IO.Path.Combine(sBasePath, "Temp")
            Try
                If Not IO.Directory.Exists(sBasePath) Then IO.Directory.CreateDirectory(sBasePath)
            Catch ex As Exception
                EvlavelTempFolderPath = ""
                Exit Property
            End Try

            msEvlavelTempFolderPath = sBasePath
            EvlavelTempFolderPath = sBasePath

        End Get

    End Property

    ''' <summary>
    ''' Returns a new empty folder under EvlavelTempFolderPath named by a GUID with its dashes
    ''' removed, which is 32 hex digits. It returns an empty string when the base path is
    ''' unavailable or the folder cannot be created. With bClear, every existing subfolder of the
    ''' base is removed first, including folders returned by earlier calls.
    ''' </summary>
    Public Shared Function CreateATempFolder(ByVal bClear As Boolean) As String
        Dim sBasePath As String = EvlavelTempFolderPath
        If sBasePath = "" Then Return ""

        Dim sFolder As String

        'before looking at the Folders in this level to start purging them...
        '...look at the Roaming folders matching this location
        Dim uString As String = sBasePath
        ' The same tree may exist under the Roaming profile, and it is always purged whatever
        ' bClear says. For example, ...\AppData\Local\Evlavel\X\Temp maps to
        ' ...\AppData\Roaming\Evlavel\X\Temp.
        If uString.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase) > -1 Then
            ' Substring keeps the match in its actual casing because String.Replace is
            ' case-sensitive. Replace then swaps every occurrence of that exact text, not only the
            ' first one.
            Dim uTemp As String = uString.Substring(uString.IndexOf("\Local\", 0, StringComparison.CurrentCultureIgnoreCase), 7)
            uString = uString.Replace(uTemp, "\Roaming\")
            If IO.Directory.Exists(uString) Then
                'purge all folders within the Roaming path
                Try
                    ' Only subfolders are purged. Files lying directly in the Roaming Temp folder,
                    ' or in the local base for the bClear pass, are left in place.
                    Dim allUFolders() As String = IO.Directory.GetDirectories(uString)
                    Dim uFoldersCount As Integer = allUFolders.Count
                    Dim ux As Integer
                    For ux = 0 To uFoldersCount - 1
                        sFolder = allUFolders(ux)
                        Try
                            ' ClearFolder with True deletes each subfolder after emptying it. A
                            ' failure on one folder moves on to the next.
                            ClearFolder(sFolder.ToString, True)
                        Catch
                            ' the folder may be in use, try the next one
                        End Try
                    Next
                Catch ex As Exception
                End Try
            End If
        End If

        ' This purge runs before the new folder is created, so the folder about to be returned is
        ' never caught by it.
        If bClear Then
            'get a list of all folders below the Evlavel Temp folder and purge them all
            Try
                Dim allFolders() As String = IO.Directory.GetDirectories(sBasePath)
                Dim nFoldersCount As Integer = allFolders.Count
                Dim nx As Integer
                For nx = 0 To nFoldersCount - 1
                    sFolder = allFolders(nx)
                    Try
                        ClearFolder(sFolder.ToString, True)
                    Catch
                        ' the folder may be in use, try the next one
                    End Try
                Next
            Catch ex As Exception
            End Try
        End If

        ' A backslash is added by hand because EvlavelTempFolderPath never ends with one.
        sFolder = sBasePath & "\" & Guid.NewGuid().ToString().Replace("-", "")
        Try
            IO.Directory.CreateDirectory(sFolder)
        Catch ex As Exception
            CreateATempFolder = ""
            Exit Function
        End Try
        CreateATempFolder = sFolder

    End Function


    ''' <summary>
    ''' Returns the process name up to its first dot. ProcessName already omits ".exe", so a process
    ''' named "RENTARA.Blob.Uploader" yields "RENTARA".
    ''' </summary>
    Public Shared Function GetMyRunName() As String
        Dim thisProc As System.Diagnostics.Process
        thisProc = System.Diagnostics.Process.GetCurrentProcess()
        Dim sRunName As String = thisProc.ProcessName
        Dim nExtension As Integer = sRunName.IndexOf(".")
        If nExtension > -1 Then
            sRunName = sRunName.Substring(0, nExtension)
        End If
        Return sRunName
    End Function
    ''' <summary>
    ''' Deletes files first, then recurses into each subfolder, then removes sPath itself when
    ''' bDeleteFolderItself is True. A missing path returns at once. With False, the top folder is
    ''' emptied but kept, while its subfolders are still removed.
    ''' </summary>
    Public Shared Sub ClearFolder(ByVal sPath As String, ByVal bDeleteFolderItself As Boolean)

        If System.IO.Directory.Exists(sPath) = False Then Exit Sub
        ' The file names are copied into a list before any deletion, so the directory is not
        ' changed while it is still being enumerated.
        Dim Files As System.Collections.Generic.IEnumerable(Of String) = System.IO.Directory.EnumerateFiles(sPath)
        Dim FilesList As New List(Of String)
        Dim nCount As Integer = 0
        While nCount < Files.Count
            FilesList.Add(Files(nCount))
            nCount += 1
        End While

        For nCount = 0 To FilesList.Count - 1
            Try
                ' A file that cannot be deleted is skipped. The Directory.Delete at the end may
                ' then fail too, and that failure is also ignored.
                DeleteFileHard(FilesList(nCount))
            Catch ex As Exception
            End Try
        Next

        Dim folders As System.Collections.Generic.IEnumerable(Of String) = System.IO.Directory.EnumerateDirectories(sPath)
        Dim foldersList As New List(Of String)
        nCount = 0
        While nCount < folders.Count
            foldersList.Add(folders(nCount))
            nCount += 1
        End While

        For nCount = 0 To foldersList.Count - 1
            Try
                ' Recursive calls always pass True, so nested folders are deleted rather than only
                ' emptied.
                ClearFolder(foldersList.Item(nCount), True)
            Catch ex As Exception
            End Try
        Next

        Try
            ' The recursive Delete also sweeps up anything created since the lists were taken. Its
            ' failure is ignored, so leftovers stay behind without any report.
            If bDeleteFolderItself Then System.IO.Directory.Delete(sPath, True)
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Resets the attributes to Normal before deleting, because File.Delete fails on a read-only
    ''' file. A missing file, or one whose existence cannot be checked, is skipped silently.
    ''' </summary>
    Public Shared Sub DeleteFileHard(ByVal sFile As String)
        Dim Deletable As Boolean = False
        Try
            Deletable = IO.File.Exists(sFile)
        Catch
        End Try

        If Not Deletable Then Exit Sub

        Try
            IO.File.SetAttributes(sFile, FileAttributes.Normal)
        Catch
        End Try

        ' Delete is not wrapped, so its exception reaches the caller. ClearFolder catches it for
        ' each file.
        IO.File.Delete(sFile)
    End Sub

#Region "Azure Blob Storage Parameters"

    ''' <summary>
    ''' Three-state cache: 0 means not read yet, 1 means True and 2 means False. Any read moves it
    ''' off 0, so configuration is consulted only once per process.
    ''' </summary>
    Private Shared Property mnUseAzureBlobStorage As Integer = 0
    Public Shared Property UseAzureBlobStorage As Boolean
        Get
            If mnUseAzureBlobStorage = 0 Then
                'value in memory has not been set
                mnUseAzureBlobStorage = 2
                Dim sTempValue As String = String.Empty
                Try
                    ' A failed read is treated as False, and only the value True turns the feature
                    ' on. An empty or different value leaves the cache at 2.
                    sTempValue = KHCommonControls.SharedProc.GetConfigurationSetting("UseAzureBlobStorage")
                Catch
                    'cannot obtain value
                    sTempValue = "False"
                End Try
                If sTempValue = "True" Then mnUseAzureBlobStorage = 1
            End If
            If mnUseAzureBlobStorage = 1 Then Return True
            Return False
        End Get
        Set(ByVal value As Boolean)
            ' The setting is written before the cache is updated, so if the write throws, the
            ' cached value stays as it was.
            If value = True Then
                KHCommonControls.SharedProc.SetConfigurationSetting("UseAzureBlobStorage", "True")
                mnUseAzureBlobStorage = 1
            Else
                KHCommonControls.SharedProc.SetConfigurationSetting("UseAzureBlobStorage", "False")
                mnUseAzureBlobStorage = 2
            End If
        End Set
    End Property


    ''' <summary>
    ''' Nothing means not loaded yet. After the first read it holds the decrypted name or an empty
    ''' string, and a failed read is not retried until the setter runs.
    ''' </summary>
    Private Shared Property msAzureBlobStorageAccountName As String = Nothing
    Public Shared Property AzureBlobStorageAccountName As String
        Get
            If msAzureBlobStorageAccountName Is Nothing Then
                Dim sTempValue As String = String.Empty
                Try
                    sTempValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountName")
                    If Not String.IsNullOrEmpty(sTempValue) Then
                        ' The stored value is passed through Encryption.Decrypt. A decrypt failure
                        ' is caught and gives an empty name rather than an exception.
                        sTempValue = Encryption.Decrypt(sTempValue)
                    End If
                Catch
                    sTempValue = String.Empty
                End Try
                If String.IsNullOrEmpty(sTempValue) Then
                    sTempValue = String.Empty
                End If
                msAzureBlobStorageAccountName = sTempValue
            End If
            Return msAzureBlobStorageAccountName
        End Get
        Set(ByVal value As String)
            ' The plain value is cached and the encrypted form is stored, so the getter returns
            ' this value without reading configuration again.
            msAzureBlobStorageAccountName = value
            value = Encryption.Encrypt(value)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountName", value)
        End Set
    End Property

    ''' <summary>
    ''' The stored key is split across settings. AzureBlobStorageAccountKeyCOUNT holds the number of
    ''' chunks, and AzureBlobStorageAccountKey0, AzureBlobStorageAccountKey1 and so on hold the
    ''' pieces. The pieces are joined in order and then decrypted as one string.
    ''' </summary>
    Private Shared Property msAzureBlobStorageAccountKey As String = Nothing
    Public Shared Property AzureBlobStorageAccountKey As String
        Get
            If msAzureBlobStorageAccountKey Is Nothing Then
                Dim sTempValue As String = String.Empty
                Dim nKeyCount As Integer = 0
                Try
                    ' A missing or non-numeric count makes CInt throw, and the key is then cached
                    ' as empty.
                    nKeyCount = CInt(KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKeyCOUNT"))
                Catch
                    'Assume there aren't any
                    msAzureBlobStorageAccountKey = String.Empty
                    Return String.Empty
                End Try
                If nKeyCount = 0 Then
                    msAzureBlobStorageAccountKey = String.Empty
                    Return String.Empty
                End If
                Try
                    ' If any chunk is missing or empty, the whole key is treated as empty and
                    ' cached that way, never as a partial value.
                    For nkeyCountX As Integer = 0 To nKeyCount - 1
                        Dim sKeyChunk As String = String.Empty
                        Try
                            sKeyChunk = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageAccountKey" & nkeyCountX.ToString)
                        Catch
                            msAzureBlobStorageAccountKey = String.Empty
                            Return String.Empty
                        End Try
                        If String.IsNullOrEmpty(sKeyChunk) Then
                            msAzureBlobStorageAccountKey = String.Empty
                            Return String.Empty
                        End If
                        sTempValue = sTempValue & sKeyChunk
                    Next
                    If Not String.IsNullOrEmpty(sTempValue) Then
                        sTempValue = Encryption.Decrypt(sTempValue)
                    End If
                Catch
                    sTempValue = String.Empty
                End Try
                If String.IsNullOrEmpty(sTempValue) Then
                    sTempValue = String.Empty
                End If
                msAzureBlobStorageAccountKey = sTempValue
            End If
            Return msAzureBlobStorageAccountKey
        End Get
        Set(ByVal value As String)
            msAzureBlobStorageAccountKey = value
            value = Encryption.Encrypt(value)

            'the Key needs to be broken up into 100 character chunks for storage

            Dim oKeys As New List(Of String)
            ' The encrypted text is cut into chunks of 100 characters. For example, 250 characters
            ' become chunks of 100, 100 and 50, with COUNT set to 3.
            Do While Len(value) > 100
                oKeys.Add(value.Substring(0, 100))
                value = value.Substring(100)
            Loop

            ' An empty encrypted value adds no chunk, so COUNT is written as 0 and the getter
            ' reads that back as an empty key.
            If Not String.IsNullOrEmpty(value) Then
                oKeys.Add(value)
            End If

            ' Chunks left over from an earlier, longer key are not removed, but the getter reads
            ' only up to COUNT and so ignores them.
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountKeyCOUNT", oKeys.Count.ToString)
            Dim nKeyCount As Integer = 0
            For nKeyCount = 0 To oKeys.Count - 1
                KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageAccountKey" & nKeyCount.ToString, oKeys(nKeyCount))
            Next
        End Set
    End Property

    ''' <summary>
    ''' Nothing means not loaded yet. An empty or unreadable setting falls back to clientdocuments,
    ''' and that fallback is cached but not written back to configuration.
    ''' </summary>
    Private Shared Property msAzureBlobStorageClientFolder As String = Nothing
    Public Shared Property AzureBlobStorageClientFolder As String
        Get
            If msAzureBlobStorageClientFolder Is Nothing Then
                Dim sTempValue As String = String.Empty
                Try
                    sTempValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientFolder")
                Catch
                    sTempValue = "clientdocuments"
                End Try
                If String.IsNullOrEmpty(sTempValue) Then
                    sTempValue = "clientdocuments"
                End If
                msAzureBlobStorageClientFolder = sTempValue
            End If
            Return msAzureBlobStorageClientFolder
        End Get
        Set(ByVal value As String)
            ' Configuration is written first, so a failed write leaves the cached folder
            ' unchanged.
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageClientFolder", value)
            msAzureBlobStorageClientFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded and cached like AzureBlobStorageClientFolder, but the fallback value is
    ''' clientdocumentversions.
    ''' </summary>
    Private Shared Property msAzureBlobStorageClientVersionsFolder As String = Nothing
    Public Shared Property AzureBlobStorageClientVersionsFolder As String
        Get
            If msAzureBlobStorageClientVersionsFolder Is Nothing Then
                Dim sTempValue As String = String.Empty
                Try
                    sTempValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageClientVersionsFolder")
                Catch
                    sTempValue = "clientdocumentversions"
                End Try
                If String.IsNullOrEmpty(sTempValue) Then
                    sTempValue = "clientdocumentversions"
                End If
                msAzureBlobStorageClientVersionsFolder = sTempValue
            End If
            Return msAzureBlobStorageClientVersionsFolder
        End Get
        Set(ByVal value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageClientVersionsFolder", value)
            msAzureBlobStorageClientVersionsFolder = value
        End Set
    End Property

    ''' <summary>
    ''' Loaded and cached like AzureBlobStorageClientFolder, but the fallback value is templates.
    ''' </summary>
    Private Shared Property msAzureBlobStorageTemplatesFolder As String = Nothing
    Public Shared Property AzureBlobStorageTemplatesFolder As String
        Get
            If msAzureBlobStorageTemplatesFolder Is Nothing Then
                Dim sTempValue As String = String.Empty
                Try
                    sTempValue = KHCommonControls.SharedProc.GetConfigurationSetting("AzureBlobStorageTemplatesFolder")
                Catch
                    sTempValue = "templates"
                End Try
                If String.IsNullOrEmpty(sTempValue) Then
                    sTempValue = "templates"
                End If
                msAzureBlobStorageTemplatesFolder = sTempValue
            End If
            Return msAzureBlobStorageTemplatesFolder
        End Get
        Set(ByVal value As String)
            KHCommonControls.SharedProc.SetConfigurationSetting("AzureBlobStorageTemplatesFolder", value)
            msAzureBlobStorageTemplatesFolder = value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Runs the RemoveOldTableVersion statement. True means only that it did not throw, because the
    ''' Boolean returned by ExecuteNonQueryFromSQLStatement is ignored here, unlike in the status
    ''' methods further down.
    ''' </summary>
    Public Shared Function DropTableIfNotUpToDate() As Boolean
        Dim sSQL As String = ResCode.GetSQLStatement("RemoveOldTableVersion")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to remove old version of BlobStorageTransferTable", ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs CreateTableIfNotExist with the same rule: an exception is logged and gives False, and
    ''' anything else gives True.
    ''' </summary>
    Public Shared Function CreateTableIfNotExist() As Boolean
        Dim sSQL As String = ResCode.GetSQLStatement("CreateTableIfNotExist")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to create BlobStorageTransferTable", ex)
            Return False
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Runs CreateIX_StatusIfNotExist. The statement name implies it only acts when the index is
    ''' absent, but its text is not part of this class.
    ''' </summary>
    Public Shared Function CreateIX_StatusIfNotExist() As Boolean
        Dim sSQL As String = ResCode.GetSQLStatement("CreateIX_StatusIfNotExist")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to create BlobStorageTransferTable index IX_Status", ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs ResetCurrentStatusForNewlyVersionedDocs with no placeholders filled in. Only an
    ''' exception is treated as failure.
    ''' </summary>
    Public Shared Function ResetCurrentStatusForNewlyVersionedDocs() As Boolean
        Dim sSQL As String = ResCode.GetSQLStatement("ResetCurrentStatusForNewlyVersionedDocs")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to reset Current Status for newly versioned documents", ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' DocumentReversion, TemplateReversion and BriefReversion each run one named statement in the
    ''' same way, with only the log text differing.
    ''' </summary>
    Public Shared Function DocumentReversion() As Boolean
        Dim sSQL As String = ResCode.GetSQLStatement("DocumentReversion")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to reversion newly versioned documents", ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function TemplateReversion() As Boolean
        Dim sSQL As String = ResCode.GetSQLStatement("TemplateReversion")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to reversion Templates", ex)
            Return False
        End Try
        Return True
    End Function

    Public Shared Function BriefReversion() As Boolean
        Dim sSQL As String = ResCode.GetSQLStatement("BriefReversion")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to reversion Briefs", ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs NewDocuments. Nothing is substituted, so the statement text has to be complete as
    ''' stored.
    ''' </summary>
    Public Shared Function NewDocuments() As Boolean
        Dim sSQL As String = ResCode.GetSQLStatement("NewDocuments")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to insert new documents", ex)
            Return False
        End Try
        Return True
    End Function

    ''' <summary>
    ''' Runs ReprocessDocuments. Its log text is the same as NewDocuments, so the two failures
    ''' cannot be told apart in the event log.
    ''' </summary>
    Public Shared Function ReprocessDocuments() As Boolean
        Dim sSQL As String = ResCode.GetSQLStatement("ReprocessDocuments")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to insert new documents", ex)
            Return False
        End Try
        Return True
    End Function


    ''' <summary>
    ''' Returns Nothing both on error and when the first table has no rows, disposing the empty set
    ''' in that case. A non-Nothing result always has at least one row in Tables(0), and the caller
    ''' owns it and should dispose it.
    ''' </summary>
    Public Shared Function GetAllPrecedents() As DataSet
        Dim sSQL As String = ResCode.GetSQLStatement("GetAllPrecedents")
        Dim oDocumentsDS As DataSet
        Try
            oDocumentsDS = DBCode.FillDataSetWithoutTransactionFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to get all precedents", ex)
            Return Nothing
        End Try
        Dim bDataSetHasAnyData As Boolean = False
        If oDocumentsDS Is Nothing Then
            Return Nothing
        Else
            If oDocumentsDS.Tables IsNot Nothing Then
                If oDocumentsDS.Tables.Count > 0 Then
                    If oDocumentsDS.Tables(0).Rows IsNot Nothing Then
                        If oDocumentsDS.Tables(0).Rows.Count > 0 Then
                            bDataSetHasAnyData = True
                        End If
                    End If
                End If
            End If
            If Not bDataSetHasAnyData Then
                Try
                    oDocumentsDS.Dispose()
                Catch
                End Try
                oDocumentsDS = Nothing
                Return Nothing
            Else
                Return oDocumentsDS
            End If
        End If
    End Function

    ''' <summary>
    ''' Fills SetBSTStatus: %01 is the status, %02 the id, %03 a fixed 1, %04 the error as a quoted
    ''' literal and %05 a fixed 1. The sibling methods differ only in %03 and %05: documents pass
    ''' their version and 0, briefs 1 and 2, precedents 1 and 1.
    ''' </summary>
    Public Shared Function UpdatePrecedentStatus(ByVal nPrecedent As Integer, ByVal nStatus As Integer, ByVal sError As String) As Boolean
        Dim sSQL As String
        Try
            sSQL = ResCode.GetSQLStatement("SetBSTStatus")
            sSQL = sSQL.Replace("%01", nStatus.ToString)
            sSQL = sSQL.Replace("%02", nPrecedent.ToString)
            sSQL = sSQL.Replace("%03", "1")
            If String.IsNullOrEmpty(sError) Then
                sSQL = sSQL.Replace("%04", "''")
            Else
                ' Single quotes are doubled inside the literal. For example, it's bad becomes
                ' 'it''s bad', and an empty or Nothing error becomes ''.
                sSQL = sSQL.Replace("%04", "'" & sError.Replace("'", "''") & "'")
            End If
            sSQL = sSQL.Replace("%05", "1")
        Catch ex As Exception
            WriteEventLogError("Trying to create SQL statement to set status", ex)
            Return False
        End Try

        Try
            ' A False result from DBCode is logged with the SQL text and "no error returned",
            ' while an exception is logged with its message. Both end in False.
            If DBCode.ExecuteNonQueryFromSQLStatement(sSQL) Then
                Return True
            Else
                WriteEventLogEntry("Trying to set status" & vbCrLf & vbCrLf & sSQL & vbCrLf & vbCrLf & "no error returned", EventLogEntryType.Error)
            End If
        Catch ex As Exception
            WriteEventLogError("Trying to set status" & vbCrLf & vbCrLf & sSQL, ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Same statement as UpdatePrecedentStatus with %05 set to 2. nTrackReference fills %02.
    ''' </summary>
    Public Shared Function UpdateBriefStatus(ByVal nTrackReference As Integer, ByVal nStatus As Integer, ByVal sError As String) As Boolean
        Dim sSQL As String
        Try
            sSQL = ResCode.GetSQLStatement("SetBSTStatus")
            sSQL = sSQL.Replace("%01", nStatus.ToString)
            sSQL = sSQL.Replace("%02", nTrackReference.ToString)
            sSQL = sSQL.Replace("%03", "1")
            If String.IsNullOrEmpty(sError) Then
                sSQL = sSQL.Replace("%04", "''")
            Else
                sSQL = sSQL.Replace("%04", "'" & sError.Replace("'", "''") & "'")
            End If
            sSQL = sSQL.Replace("%05", "2")
        Catch ex As Exception
            WriteEventLogError("Trying to create SQL statement to set status", ex)
            Return False
        End Try

        Try
            If DBCode.ExecuteNonQueryFromSQLStatement(sSQL) Then
                Return True
            Else
                WriteEventLogEntry("Trying to set status" & vbCrLf & vbCrLf & sSQL & vbCrLf & vbCrLf & "no error returned", EventLogEntryType.Error)
            End If
        Catch ex As Exception
            WriteEventLogError("Trying to set status" & vbCrLf & vbCrLf & sSQL, ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Uses SetBSTStatusAllVersions and fills only %01, %02 and %04. No version or %05 value is
    ''' passed.
    ''' </summary>
    Public Shared Function UpdateDeletedItemStatus(ByVal nTrackReference As Integer, ByVal nStatus As Integer, ByVal sError As String) As Boolean
        Dim sSQL As String
        Try
            sSQL = ResCode.GetSQLStatement("SetBSTStatusAllVersions")
            sSQL = sSQL.Replace("%01", nStatus.ToString)
            sSQL = sSQL.Replace("%02", nTrackReference.ToString)
            If String.IsNullOrEmpty(sError) Then
                sSQL = sSQL.Replace("%04", "''")
            Else
                sSQL = sSQL.Replace("%04", "'" & sError.Replace("'", "''") & "'")
            End If
        Catch ex As Exception
            WriteEventLogError("Trying to create SQL statement to set status", ex)
            Return False
        End Try

        Try
            If DBCode.ExecuteNonQueryFromSQLStatement(sSQL) Then
                Return True
            Else
                WriteEventLogEntry("Trying to set status" & vbCrLf & vbCrLf & sSQL & vbCrLf & vbCrLf & "no error returned", EventLogEntryType.Error)
            End If
        Catch ex As Exception
            WriteEventLogError("Trying to set status" & vbCrLf & vbCrLf & sSQL, ex)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' The path goes into %02 with its quotes doubled but with no surrounding quotes added, unlike
    ''' %04 in the status methods. A Nothing path throws inside the first Try and is logged as a
    ''' build failure.
    ''' </summary>
    Public Shared Function AddDeletedItem(ByVal nTrackReference As Integer, ByVal sFilePath As String) As Boolean
        Dim sSQL As String
        Try
            sSQL = ResCode.GetSQLStatement("AddDeletedItem")
            sSQL = sSQL.Replace("%01", nTrackReference.ToString)
            sSQL = sSQL.Replace("%02", sFilePath.Replace("'", "''"))

        Catch ex As Exception
            WriteEventLogError("Trying to create SQL statement to set status", ex)
            Return False
        End Try

        Try
            If DBCode.ExecuteNonQueryFromSQLStatement(sSQL) Then
                Return True
            Else
                WriteEventLogEntry("Trying to set status" & vbCrLf & vbCrLf & sSQL & vbCrLf & vbCrLf & "no error returned", EventLogEntryType.Error)
            End If
        Catch ex As Exception
            WriteEventLogError("Trying to set status" & vbCrLf & vbCrLf & sSQL, ex)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' The only status method that passes a real version: nVersion fills %03 and %05 is 0.
    ''' </summary>
    Public Shared Function UpdateDocumentStatus(ByVal nTrackReference As Integer, ByVal nVersion As Integer, ByVal nStatus As Integer, ByVal sError As String) As Boolean
        Dim sSQL As String
        Try
            sSQL = ResCode.GetSQLStatement("SetBSTStatus")
            sSQL = sSQL.Replace("%01", nStatus.ToString)
            sSQL = sSQL.Replace("%02", nTrackReference.ToString)
            sSQL = sSQL.Replace("%03", nVersion.ToString)
            If String.IsNullOrEmpty(sError) Then
                sSQL = sSQL.Replace("%04", "''")
            Else
                sSQL = sSQL.Replace("%04", "'" & sError.Replace("'", "''") & "'")
            End If
            sSQL = sSQL.Replace("%05", "0")
        Catch ex As Exception
            WriteEventLogError("Trying to create SQL statement to set status", ex)
            Return False
        End Try

        Try
            If DBCode.ExecuteNonQueryFromSQLStatement(sSQL) Then
                Return True
            Else
                WriteEventLogEntry("Trying to set status" & vbCrLf & vbCrLf & sSQL & vbCrLf & vbCrLf & "no error returned", EventLogEntryType.Error)
            End If
        Catch ex As Exception
            WriteEventLogError("Trying to set status" & vbCrLf & vbCrLf & sSQL, ex)
        End Try

        Return False

    End Function

    ''' <summary>
    ''' Runs GetAThousandDocumentsAndTheirVersions and follows the GetAllPrecedents contract:
    ''' Nothing on error or when there are no rows, otherwise a set with rows that the caller
    ''' disposes.
    ''' </summary>
    Public Shared Function GetNextDocuments() As DataSet
        Dim sSQL As String = ResCode.GetSQLStatement("GetAThousandDocumentsAndTheirVersions")
        Dim oDocumentsDS As DataSet
        Try
            oDocumentsDS = DBCode.FillDataSetWithoutTransactionFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to get next set of documents", ex)
            Return Nothing
        End Try
        Dim bDataSetHasAnyData As Boolean = False
        If oDocumentsDS Is Nothing Then
            Return Nothing
        Else
            If oDocumentsDS.Tables IsNot Nothing Then
                If oDocumentsDS.Tables.Count > 0 Then
                    If oDocumentsDS.Tables(0).Rows IsNot Nothing Then
                        If oDocumentsDS.Tables(0).Rows.Count > 0 Then
                            bDataSetHasAnyData = True
                        End If
                    End If
                End If
            End If
            If Not bDataSetHasAnyData Then
                Try
                    oDocumentsDS.Dispose()
                Catch
                End Try
                oDocumentsDS = Nothing
                Return Nothing
            Else
                Return oDocumentsDS
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs GetNext50Briefs with the same Nothing-or-rows contract as GetNextDocuments.
    ''' </summary>
    Public Shared Function GetNext50Briefs() As DataSet
        Dim sSQL As String = ResCode.GetSQLStatement("GetNext50Briefs")
        Dim oBriefsDS As DataSet
        Try
            oBriefsDS = DBCode.FillDataSetWithoutTransactionFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to get next 50 briefs", ex)
            Return Nothing
        End Try
        Dim bDataSetHasAnyData As Boolean = False
        If oBriefsDS Is Nothing Then
            Return Nothing
        Else
            If oBriefsDS.Tables IsNot Nothing Then
                If oBriefsDS.Tables.Count > 0 Then
                    If oBriefsDS.Tables(0).Rows IsNot Nothing Then
                        If oBriefsDS.Tables(0).Rows.Count > 0 Then
                            bDataSetHasAnyData = True
                        End If
                    End If
                End If
            End If
            If Not bDataSetHasAnyData Then
                Try
                    oBriefsDS.Dispose()
                Catch
                End Try
                oBriefsDS = Nothing
                Return Nothing
            Else
                Return oBriefsDS
            End If
        End If
    End Function

    ''' <summary>
    ''' Runs ClearOutDeletionLog first and ignores any failure, then runs the list.
    ''' bFullSet.ToString puts the words True or False into %01, not 1 or 0.
    ''' </summary>
    Public Shared Function ListDeletedItems(ByVal bFullSet As Boolean) As DataSet

        Dim sSQL As String = ResCode.GetSQLStatement("ClearOutDeletionLog")
        Try
            DBCode.ExecuteNonQueryFromSQLStatement(sSQL)
        Catch
        End Try

        ' Fetching and filling the statement is outside any Try, so an exception here reaches the
        ' caller instead of giving Nothing.
        sSQL = ResCode.GetSQLStatement("ListDeletedItems")
        sSQL = sSQL.Replace("%01", bFullSet.ToString)
        Dim oItemsDS As DataSet
        Try
            oItemsDS = DBCode.FillDataSetWithoutTransactionFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to list Deleted Items", ex)
            Return Nothing
        End Try
        Dim bDataSetHasAnyData As Boolean = False
        If oItemsDS Is Nothing Then
            Return Nothing
        Else
            If oItemsDS.Tables IsNot Nothing Then
                If oItemsDS.Tables.Count > 0 Then
                    If oItemsDS.Tables(0).Rows IsNot Nothing Then
                        If oItemsDS.Tables(0).Rows.Count > 0 Then
                            bDataSetHasAnyData = True
                        End If
                    End If
                End If
            End If
            If Not bDataSetHasAnyData Then
                Try
                    oItemsDS.Dispose()
                Catch
                End Try
                oItemsDS = Nothing
                Return Nothing
            Else
                Return oItemsDS
            End If
        End If
    End Function

    ''' <summary>
    ''' nTrackReference fills %01, and the result follows the same Nothing-or-rows contract as
    ''' ListDeletedItems.
    ''' </summary>
    Public Shared Function ListDeletedItemVersions(ByVal nTrackReference As Integer) As DataSet
        Dim sSQL As String = ResCode.GetSQLStatement("ListDeletedItemVersions")
        sSQL = sSQL.Replace("%01", nTrackReference.ToString)
        Dim oItemsDS As DataSet
        Try
            oItemsDS = DBCode.FillDataSetWithoutTransactionFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to list Deleted Item Versions", ex)
            Return Nothing
        End Try
        Dim bDataSetHasAnyData As Boolean = False
        If oItemsDS Is Nothing Then
            Return Nothing
        Else
            If oItemsDS.Tables IsNot Nothing Then
                If oItemsDS.Tables.Count > 0 Then
                    If oItemsDS.Tables(0).Rows IsNot Nothing Then
                        If oItemsDS.Tables(0).Rows.Count > 0 Then
                            bDataSetHasAnyData = True
                        End If
                    End If
                End If
            End If
            If Not bDataSetHasAnyData Then
                Try
                    oItemsDS.Dispose()
                Catch
                End Try
                oItemsDS = Nothing
                Return Nothing
            Else
                Return oItemsDS
            End If
        End If
    End Function

    ''' <summary>
    ''' Same error handling as the status methods, with no placeholders: a False result and an
    ''' exception are both logged and return False.
    ''' </summary>
    Public Shared Function ClearOrphanedAttachments() As Boolean
        Dim sSQL As String
        Try
            sSQL = ResCode.GetSQLStatement("ClearOrphanedAttachments")

        Catch ex As Exception
            WriteEventLogError("Trying to create SQL statement to Clear Orphaned Attachments", ex)
            Return False
        End Try

        Try
            If DBCode.ExecuteNonQueryFromSQLStatement(sSQL) Then
                Return True
            Else
                WriteEventLogEntry("Trying to Clear Orphaned Attachments" & vbCrLf & vbCrLf & sSQL & vbCrLf & vbCrLf & "no error returned", EventLogEntryType.Error)
            End If
        Catch ex As Exception
            WriteEventLogError("Trying to Clear Orphaned Attachments" & vbCrLf & vbCrLf & sSQL, ex)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' A second statement, ClearOrphanedAttachments2, run and reported the same way, with (2) in
    ''' its log text to tell the two apart.
    ''' </summary>
    Public Shared Function ClearOrphanedAttachments2() As Boolean
        Dim sSQL As String
        Try
            sSQL = ResCode.GetSQLStatement("ClearOrphanedAttachments2")
        Catch ex As Exception
            WriteEventLogError("Trying to create SQL statement to Clear Orphaned Attachments (2)", ex)
            Return False
        End Try

        Try
            If DBCode.ExecuteNonQueryFromSQLStatement(sSQL) Then
                Return True
            Else
                WriteEventLogEntry("Trying to Clear Orphaned Attachments (2)" & vbCrLf & vbCrLf & sSQL & vbCrLf & vbCrLf & "no error returned", EventLogEntryType.Error)
            End If
        Catch ex As Exception
            WriteEventLogError("Trying to Clear Orphaned Attachments (2)" & vbCrLf & vbCrLf & sSQL, ex)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Runs FixDiaryMatters with the same False and exception handling as ClearOrphanedAttachments.
    ''' </summary>
    Public Shared Function FixDiaryMatters() As Boolean
        Dim sSQL As String
        Try
            sSQL = ResCode.GetSQLStatement("FixDiaryMatters")

        Catch ex As Exception
            WriteEventLogError("Trying to create SQL statement to FixDiaryMatters", ex)
            Return False
        End Try

        Try
            If DBCode.ExecuteNonQueryFromSQLStatement(sSQL) Then
                Return True
            Else
                WriteEventLogEntry("Trying to FixDiaryMatters" & vbCrLf & vbCrLf & sSQL & vbCrLf & vbCrLf & "no error returned", EventLogEntryType.Error)
            End If
        Catch ex As Exception
            WriteEventLogError("Trying to FixDiaryMatters" & vbCrLf & vbCrLf & sSQL, ex)
        End Try

        Return False

    End Function
    ''' <summary>
    ''' Reads the OUTPUT column of the first row and writes it as an Information entry. No data, or
    ''' a failed query, produces an Error entry instead, and nothing is returned to the caller.
    ''' </summary>
    Public Shared Sub StatusReport()
        Dim sSQL As String = ResCode.GetSQLStatement("StatusReport")
        Dim oReportDS As DataSet
        Try
            oReportDS = DBCode.FillDataSetWithoutTransactionFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to run status report", ex)
            Exit Sub
        End Try
        Dim bDataSetHasAnyData As Boolean = False
        If oReportDS Is Nothing Then
            WriteEventLogEntry("No status report returned. No errors returned.", EventLogEntryType.Error)
            Exit Sub
        Else
            If oReportDS.Tables IsNot Nothing Then
                If oReportDS.Tables.Count > 0 Then
                    If oReportDS.Tables(0).Rows IsNot Nothing Then
                        If oReportDS.Tables(0).Rows.Count > 0 Then
                            bDataSetHasAnyData = True
                        End If
                    End If
                End If
            End If
            If Not bDataSetHasAnyData Then
                Try
                    oReportDS.Dispose()
                Catch
                End Try
                WriteEventLogEntry("No status report read. No errors returned.", EventLogEntryType.Error)
                oReportDS = Nothing
                Exit Sub
            Else
                Dim oReportRow As DataRow = oReportDS.Tables(0).Rows(0)
                Dim sReportText As String = String.Empty
                Try
                    ' CStr throws on DBNull or a missing OUTPUT column. That is logged, and the
                    ' empty text then suppresses the Information entry.
                    sReportText = CStr(oReportRow("OUTPUT"))
                Catch ex As Exception
                    WriteEventLogError("cannot read status report", ex)
                End Try
                If Not String.IsNullOrEmpty(sReportText) Then
                    WriteEventLogEntry(sReportText, EventLogEntryType.Information)
                End If
                oReportRow = Nothing
                Try
                    oReportDS.Dispose()
                Catch
                End Try
                oReportDS = Nothing
            End If
        End If
    End Sub
    ''' <summary>
    ''' Every failure path returns 1000: a failed query, no data set, no rows, or a TOTALREMAINING
    ''' value that CInt cannot convert, such as DBNull. A caller cannot tell that fallback from a
    ''' real count of 1000.
    ''' </summary>
    Public Shared Function GetTotalRemaining() As Integer
        Dim sSQL As String = ResCode.GetSQLStatement("GetTotalRemaining")
        Dim oReportDS As DataSet
        Try
            oReportDS = DBCode.FillDataSetWithoutTransactionFromSQLStatement(sSQL)
        Catch ex As Exception
            WriteEventLogError("Trying to Get Total Remaining", ex)
            Return 1000
        End Try
        Dim bDataSetHasAnyData As Boolean = False
        If oReportDS Is Nothing Then
            WriteEventLogEntry("No Total Remaining returned. No errors returned.", EventLogEntryType.Error)
            Return 1000
        Else
            If oReportDS.Tables IsNot Nothing Then
                If oReportDS.Tables.Count > 0 Then
                    If oReportDS.Tables(0).Rows IsNot Nothing Then
                        If oReportDS.Tables(0).Rows.Count > 0 Then
                            bDataSetHasAnyData = True
                        End If
                    End If
                End If
            End If
            If Not bDataSetHasAnyData Then
                Try
                    oReportDS.Dispose()
                Catch
                End Try
                WriteEventLogEntry("No Total Remaining read. No errors returned.", EventLogEntryType.Error)
                oReportDS = Nothing
                Return 1000
            Else
                Dim nTotalRemaining As Integer = 1000
                Dim oReportRow As DataRow = oReportDS.Tables(0).Rows(0)
                Try
                    nTotalRemaining = CInt(oReportRow("TOTALREMAINING"))
                Catch ex As Exception
                    WriteEventLogError("cannot read Total Remaining", ex)
                End Try
                oReportRow = Nothing
                Try
                    oReportDS.Dispose()
                Catch
                End Try
                oReportDS = Nothing
                Return nTotalRemaining
            End If
        End If
    End Function
End Class
