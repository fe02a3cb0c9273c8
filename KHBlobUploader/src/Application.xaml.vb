' Runs one synchronization pass. The pass copies local document, brief and template files into
' Azure Blob Storage containers, removes the local files and blobs of deleted items, and records
' each record's outcome through its SetStatus call. Startup calls MyMain once and then shuts the
' process down, so every launch is one iteration. MyMain reads the DebugMode registry value,
' decides whether it runs in the service's session, connects, sets the shared AzureFunctions
' account settings, ensures five containers exist, and runs database maintenance steps before the
' per-record loops; a failed maintenance step disconnects and ends the pass. Launching with
' /install instead writes and starts an install batch file and leaves an uninstall batch file
' beside the executable.
Imports System.ComponentModel
Imports System.IO
Imports System.Windows
Imports System.Windows.Threading
Imports KHAzureFunctions
Imports Microsoft.Win32

Partial Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' Set to True in MyMain when this process shares a session ID with the first process named
    ''' KHBlobUploaderService. It is also True when this process has session 0 and no such process
    ''' is found, because the compared ID then stays 0. Within this class it only decides whether
    ''' the "Iteration started" entry may be written.
    ''' </summary>
    Friend Shared Property bRunningInService As Boolean
    ''' <summary>
    ''' Refreshed at the start of each MyMain run from the DebugMode registry value; only the exact
    ''' string "True" turns it on, so "true" or "1" leave it False.
    ''' </summary>
    Public Shared Property mbDebugMode As Boolean = False

    ''' <summary>
    ''' This module will determine whether the application is running as a service or not because it will be run
    ''' with a service argument. Any special processing for debugging when running as an application can be carried out
    ''' when running in this mode.
    ''' </summary>
    ''' <param name="sender">This is the triggering object</param>
    ''' <param name="e">This is a StartUp event</param>
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        ' The whole pass runs synchronously here. Shutdown followed by End stops the process as
        ' soon as MyMain returns, so one launch performs one iteration and the next iteration
        ' needs a new launch.
        MyMain()
        Shutdown()
        End
    End Sub

    ''' <summary>
    ''' This module will hold the agreed program work even though, for legacy reasons, it may not be used when in service.
    ''' </summary>
    Public Sub MyMain()
        'Make sure that no errors occurring after this point defeat the service execution
        Dim dtStartIteration As DateTime = DateTime.Now
        ' GetCommandLineArgs includes the executable path as its first element, and every element
        ' is compared case-insensitively. So "/INSTALL" anywhere on the command line takes the
        ' install path and skips all synchronization work.
        Dim sCommandLineArgs() As String = Environment.GetCommandLineArgs()
        For Each sCommandLineArg As String In sCommandLineArgs
            If sCommandLineArg.ToLower() = "/install" Then
                InstallThis()
                Exit Sub
            End If
        Next

        ' A failure to open the service registry key is swallowed and leaves the key Nothing,
        ' which leaves debug mode off for this run.
        Dim KHBlobUploaderRegistryKey As RegistryKey = Nothing
        Try
            KHBlobUploaderRegistryKey = GetKHBlobUploaderServiceRegistryKey()
        Catch ex As Exception
        End Try

        Dim sDebugMode As String = String.Empty
        Try
            If KHBlobUploaderRegistryKey IsNot Nothing Then
                ' GetValue returns the String.Empty default when DebugMode is missing, and the
                ' missing value is then written back as "False" so later runs find a stored value.
                ' A failing write is swallowed by the surrounding Catch and debug mode stays off.
                sDebugMode = KHBlobUploaderRegistryKey.GetValue("DebugMode", String.Empty)
                If sDebugMode = String.Empty Then
                    KHBlobUploaderRegistryKey.SetValue("DebugMode", "False", RegistryValueKind.String)
                    sDebugMode = "False"
                End If
            End If
        Catch
        End Try

        ' The comparison is case-sensitive and exact: only "True" enables debug mode.
        If sDebugMode = "True" Then
            mbDebugMode = True
        Else
            mbDebugMode = False
        End If

        Dim iAppSessionID As Integer = 0
        ' GetProcessesByName returns an empty array, not Nothing, when no process matches, so
        ' iAppSessionID stays 0 in that case. With several matches only the first one's session
        ' counts.
        Dim aServiceProcess As Process() = Process.GetProcessesByName("KHBlobUploaderService")
        If aServiceProcess IsNot Nothing Then
            If aServiceProcess.Count > 0 Then iAppSessionID = aServiceProcess(0).SessionId
        End If

        ' Example: a service process in session 0 and this process in session 0 give True, while
        ' this process in session 1 gives False. With no service process running, a process in
        ' session 0 still counts as running in service.
        If Process.GetCurrentProcess().SessionId = iAppSessionID Then bRunningInService = True

        If bRunningInService Then
            ' The start entry is written only when both the service-session test and debug mode
            ' hold.
            If mbDebugMode Then WriteEventLogEntry("Iteration started", EventLogEntryType.Information)
        End If

        'Must be connected before anything else can be done
        Dim bConnected As Boolean = ReConnect()

        ' The account check runs whether or not ReConnect succeeded; bConnected only gates the
        ' table and document steps further down. With no account name set up, the pass logs,
        ' disconnects and ends before touching Azure.
        If String.IsNullOrEmpty(AzureBlobStorageAccountName) Then
            WriteEventLogEntry("- Azure Blob Storage Account has not been set up", EventLogEntryType.Information)

            Try
                Disconnect()
            Catch
            End Try

            Exit Sub
        End If

        ' The account settings are shared properties of AzureFunctions and are assigned before the
        ' first container call, so every AzureFunctions call in the rest of the pass runs after
        ' them.
        AzureFunctions.AccountName = AzureBlobStorageAccountName
        AzureFunctions.AccountKey = AzureBlobStorageAccountKey

        ' The five containers are ensured in a fixed order. The first failure logs which container
        ' is missing and ends the pass, so later containers are not checked and no records are
        ' processed.
        Dim azResult As AzureResult = AzureFunctions.GetOrCreateAzureContainer("clientdocuments")
        If azResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
            WriteEventLogEntry("- Azure Blob Storage clientdocuments container has not been set up", EventLogEntryType.Information)

            Exit Sub
        End If

        azResult = AzureFunctions.GetOrCreateAzureContainer("clientdocumentversions")
        If azResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
            WriteEventLogEntry("- Azure Blob Storage clientdocumentversions container has not been set up", EventLogEntryType.Information)

            Exit Sub
        End If

        azResult = AzureFunctions.GetOrCreateAzureContainer("templates")
        If azResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
            WriteEventLogEntry("- Azure Blob Storage templates container has not been set up", EventLogEntryType.Information)

            Exit Sub
        End If

        azResult = AzureFunctions.GetOrCreateAzureContainer("briefmirrors")
        If azResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
            WriteEventLogEntry("- Azure Blob Storage briefmirrors container has not been set up", EventLogEntryType.Information)

            Exit Sub
        End If

        azResult = AzureFunctions.GetOrCreateAzureContainer("briefs")
        If azResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
            WriteEventLogEntry("- Azure Blob Storage briefs container has not been set up", EventLogEntryType.Information)

            Exit Sub
        End If

        ' Database maintenance and the document loop run only when ReConnect returned True; the
        ' status report, briefs, deleted items and templates that follow run either way.
        If bConnected Then
            Try
                'Make sure that no attachments exist that are not also in the database
                ClearOrphanedAttachments()
            Catch
            End Try

            Try
                'Make sure that no attachments exist that are not also in the database
                ClearOrphanedAttachments2()
            Catch
            End Try

            Try
                'Make sure that no KHDiaryLink's exist that have no relevant Matter entry
                FixDiaryMatters()
            Catch
            End Try

            'Make sure that the KHBlobUploader database table is up to date
            If Not DropTableIfNotUpToDate() Then
                ' The drop step runs before the create step, so a table found out of date is
                ' rebuilt by CreateTableIfNotExist in the same pass. Each maintenance step that
                ' returns False disconnects and ends the pass, so no later step or record loop
                ' runs after a failed step.
                Try
                    Disconnect()
                Catch
                End Try
                Exit Sub
            End If

            'Make sure that the KHBlobUploader database table exists
            If Not CreateTableIfNotExist() Then
                Try
                    Disconnect()
                Catch
                End Try
                Exit Sub
            End If

            'Make sure that the KHStatus.nStatus index exists
            If Not CreateIX_StatusIfNotExist() Then
                Try
                    Disconnect()
                Catch
                End Try
                Exit Sub
            End If

            ' Reached only once the table and index steps have succeeded, and it runs before
            ' NewDocuments and ReprocessDocuments; a False result likewise disconnects and ends
            ' the pass.
            If Not ResetCurrentStatusForNewlyVersionedDocs() Then
                Try
                    Disconnect()
                Catch
                End Try
                Exit Sub
            End If

            If Not DocumentReversion() Then
                Try
                    Disconnect()
                Catch
                End Try
                Exit Sub
            End If

            'Mark all new docs as unprocessed (status 0)
            If Not NewDocuments() Then
                Try
                    Disconnect()
                Catch
                End Try
                Exit Sub
            End If

            'Mark all as unprocessed (status 0)
            If Not ReprocessDocuments() Then
                Try
                    Disconnect()
                Catch
                End Try
                Exit Sub
            End If

            'Start processing KHStatus records
            Dim aDocuments As List(Of Document) = Nothing
            Try
                ' A failing query leaves aDocuments Nothing and the document loop is skipped,
                ' without ending the pass.
                aDocuments = Document.GetDocuments()
            Catch
            End Try
            If aDocuments IsNot Nothing Then
                For Each aDocument As Document In aDocuments
                    Dim sMessage As String = String.Empty
                    'Make sure the file is actually there and if not, set status error
                    Dim bFound As Boolean = False
                    ' A missing file is recorded as status 2 and the record is skipped. If
                    ' File.Exists itself throws, the handler tries to store the exception message,
                    ' then a generic message, and only if both SetStatus calls throw does it
                    ' disconnect and end the whole pass. Should Disconnect throw as well, Exit Sub
                    ' is not reached and the loop carries on with the next record.
                    Try
                        bFound = File.Exists(aDocument.FilePath)
                        If Not bFound Then
                            Try
                                aDocument.SetStatus(2, "file not found")
                            Catch

                            End Try
                        End If
                    Catch ex As Exception
                        bFound = False
                        Try
                            aDocument.SetStatus(2, "Error checking file existence: " & ex.Message)
                        Catch
                            Try
                                aDocument.SetStatus(2, "Error checking file existence: unknown error")
                            Catch
                                Try
                                    Disconnect()
                                    Exit Sub
                                Catch
                                End Try
                            End Try
                        End Try
                    End Try
                    ' Every path above that leaves bFound False has already tried to record status
                    ' 2, so the record is simply skipped here.
                    If Not bFound Then Continue For

                    Dim sError As String = String.Empty

                    Dim bCopyDocument As Boolean = False

                    Dim sAzureBlobPath As String = String.Empty
                    Dim sContainer As String
                    ' Current versions go to clientdocuments under MatterUniqueID\TrackReference
                    ' plus the local extension; older versions go to clientdocumentversions with
                    ' "_V" and the version number added. Example: matter 7, track reference 55,
                    ' version 3 and a local .pdf give "7\55.pdf" when current and "7\55_V3.pdf"
                    ' otherwise.
                    If aDocument.CurrentVersion Then
                        sContainer = "clientdocuments"
                        sAzureBlobPath = aDocument.MatterUniqueID.ToString() & "\" & aDocument.TrackReference.ToString() & Path.GetExtension(aDocument.FilePath)
                    Else
                        sAzureBlobPath = aDocument.MatterUniqueID.ToString() & "\" & aDocument.TrackReference.ToString() & "_V" & aDocument.Version.ToString() & Path.GetExtension(aDocument.FilePath)
                        sContainer = "clientdocumentversions"
                    End If

                    ' Success means the blob exists and its age is checked. InvalidInput is
                    ' treated as the blob being absent and leads straight to an upload. Any other
                    ' code records status 2 with the code name and, when present, the exception
                    ' message on a new line.
                    Dim azureResult As AzureResult = AzureFunctions.DocumentExistsInAzure(sAzureBlobPath, sContainer)
                    If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                        'The blob exists. Is it up to date?
                        Dim dt As DateTime = AzureFunctions.GetDocumentFileTime(sAzureBlobPath, sContainer, AzureFunctions.FileTimeValue.LastModifiedTime, azureResult)
                        ' GetDocumentFileTime is handed azureResult as its last argument, and the
                        ' checks below read that variable as the outcome of the time lookup.
                        ' Nothing or a non-success code records status 2 and leaves the blob in
                        ' place.
                        If azureResult Is Nothing Then
                            'No result back - just skip this one
                            aDocument.SetStatus(2, "Could not check document modify date, no result")

                        ElseIf azureResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
                            'An error occured trying to determine the modified time
                            sError = azureResult.ErrorCode.ToString()
                            If azureResult.Ex IsNot Nothing Then
                                If Not String.IsNullOrEmpty(azureResult.Ex.Message) Then sError &= vbNewLine & azureResult.Ex.Message
                            End If
                            aDocument.SetStatus(2, "Could not check document modify date: " & sError)

                        Else
                            'The existing Blob has a modified date
                            If DateTime.Compare(dt.AddSeconds(1), File.GetLastWriteTime(aDocument.FilePath)) < 0 Then
                                'The blob is out of date and needs to be deleted
                                azureResult = AzureFunctions.DeleteAzureDocument(sAzureBlobPath, sContainer)
                                ' The delete above was reached only because the blob time plus one
                                ' second is earlier than the local last write time. Example: blob
                                ' 10:00:00 with file 10:00:00.6 counts as up to date, while file
                                ' 10:00:02 is stale. The upload follows only when this delete
                                ' succeeds; a failed delete records status 2 and keeps the old
                                ' blob.
                                If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                                    bCopyDocument = True
                                Else
                                    sError = azureResult.ErrorCode.ToString()
                                    If azureResult.Ex IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(azureResult.Ex.Message) Then sError &= vbNewLine & azureResult.Ex.Message
                                    End If
                                    aDocument.SetStatus(2, "Could not delete out of date Blob: " & sError)

                                End If

                            Else
                                'The blob is up to date
                                aDocument.SetStatus(1, "")
                            End If

                        End If

                    ElseIf azureResult.ErrorCode = AzureResult.AzureResultCode.InvalidInput Then
                        'The document does not exist in Azure and needs to be uploaded
                        bCopyDocument = True

                    Else
                        sError = azureResult.ErrorCode.ToString()
                        If azureResult.Ex IsNot Nothing Then
                            If Not String.IsNullOrEmpty(azureResult.Ex.Message) Then sError &= vbNewLine & azureResult.Ex.Message
                        End If
                        aDocument.SetStatus(2, "Could not check document existence in Azure: " & sError)

                    End If

                    ' bCopyDocument is True only for an absent blob or a stale blob that was
                    ' deleted successfully. The upload reuses the blob path and container chosen
                    ' above, and status 1 is written only when the upload reports Success.
                    If bCopyDocument Then
                        azureResult = AzureFunctions.UploadDocumentToAzure(aDocument.FilePath, sAzureBlobPath, sContainer)
                        If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                            aDocument.SetStatus(1, "")
                        Else
                            sError = azureResult.ErrorCode.ToString()
                            If azureResult.Ex IsNot Nothing Then
                                If Not String.IsNullOrEmpty(azureResult.Ex.Message) Then sError &= vbNewLine & azureResult.Ex.Message
                            End If
                            aDocument.SetStatus(2, "Could not upload document: " & sError)
                        End If
                    End If

                Next aDocument
            End If
        End If

        Try
            ' Runs after the document section whether or not the database connection succeeded;
            ' its exceptions are ignored so brief and deleted-item processing still take place.
            StatusReport()
        Catch
        End Try

        'Brief Reversion
        If Not BriefReversion() Then
            ' BriefReversion returning False disconnects and ends the pass before any brief,
            ' deleted item or template is handled.
            Try
                Disconnect()
            Catch
            End Try
            Exit Sub
        End If

        'Process briefs
        Dim aBriefMirrors As List(Of Brief) = Nothing
        Try
            ' Only the briefs returned by GetNext50Briefs are handled in this pass; a failing
            ' query leaves the list Nothing and skips brief processing.
            aBriefMirrors = Brief.GetNext50Briefs()
        Catch
        End Try
        If aBriefMirrors IsNot Nothing Then
            For Each aBriefMirror As Brief In aBriefMirrors
                Dim nFileType As Integer = 0
                ' bStatusWasOK becomes True once any file type uploads, or when its blob is
                ' already up to date and the brief's status is not yet 1. Once True, later
                ' failures for other file types no longer write status 2, and after the three
                ' types a single SetStatus(1) follows. An up-to-date blob on a brief already at
                ' status 1 leaves it False, so no repeated status write happens.
                Dim bStatusWasOK As Boolean = False
                Dim bFileFound As Boolean = False
                ' Each file type is tried against the brief's FilePath with its extension
                ' replaced: 0 gives .pdf, 1 gives .xml and 2 gives .doc. Example: "briefs\77.rtf"
                ' is checked as "briefs\77.pdf", "briefs\77.xml", then "briefs\77.doc". FilePath
                ' needs a dot: with none, LastIndexOf returns -1 and Substring throws an
                ' ArgumentOutOfRangeException.
                For nFileType = 0 To 2
                    Dim sError As String = String.Empty
                    Dim sBriefMirrorPath As String = aBriefMirror.FilePath
                    Dim sPath As String
                    If nFileType = 0 Then
                        sPath = sBriefMirrorPath.Substring(0, sBriefMirrorPath.LastIndexOf(".")) & ".pdf"
                    ElseIf nFileType = 1 Then
                        sPath = sBriefMirrorPath.Substring(0, sBriefMirrorPath.LastIndexOf(".")) & ".xml"
                    Else
                        sPath = sBriefMirrorPath.Substring(0, sBriefMirrorPath.LastIndexOf(".")) & ".doc"
                    End If

                    Dim bExists As Boolean = False
                    Try
                        bExists = File.Exists(sPath)
                        ' The .docx fallback applies only to file type 2, so "briefs\77.docx" is
                        ' tried only when "briefs\77.doc" is absent; .pdf and .xml have no
                        ' alternative.
                        If Not bExists And (nFileType = 2) Then
                            sPath = sBriefMirrorPath.Substring(0, sBriefMirrorPath.LastIndexOf(".")) & ".docx"
                            bExists = File.Exists(sPath)
                        End If

                    Catch ex As Exception
                        bExists = False
                    End Try
                    If bExists Then
                        ' Finding any one file type is enough for the brief not to be reported as
                        ' "file not found" after the loop.
                        bFileFound = True
                        Dim sAzureBlobPath As String = String.Empty
                        Dim sContainer As String = "briefs"
                        Dim bUpload As Boolean = False
                        Dim bUploadIt As Boolean = False
                        ' The blob name is BriefPath with its extension swapped for that of the
                        ' local file found, so one brief can own up to three blobs in the briefs
                        ' container, one per file type. Example: BriefPath "b\77.doc" with a local
                        ' PDF found gives "b\77.pdf". BriefPath must contain a dot too.
                        sAzureBlobPath = aBriefMirror.BriefPath
                        sAzureBlobPath = sAzureBlobPath.Substring(0, sAzureBlobPath.LastIndexOf(".")) & Path.GetExtension(sPath)
                        Dim aResult As AzureResult = AzureFunctions.DocumentExistsInAzure(sAzureBlobPath, sContainer)
                        ' Same three existence outcomes and one-second staleness rule as for
                        ' documents, except that each status 2 write is skipped once bStatusWasOK
                        ' is True.
                        If aResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                            Dim dt As DateTime = AzureFunctions.GetDocumentFileTime(sAzureBlobPath, sContainer, AzureFunctions.FileTimeValue.LastModifiedTime, aResult)
                            If aResult Is Nothing Then
                                'No result back - just skip this one
                                If Not bStatusWasOK Then aBriefMirror.SetStatus(2, "Could not check document modify date, no result")

                            ElseIf aResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
                                'An error occured trying to determine the modified time
                                sError = aResult.ErrorCode.ToString()
                                If aResult.Ex IsNot Nothing Then
                                    If Not String.IsNullOrEmpty(aResult.Ex.Message) Then sError &= vbNewLine & aResult.Ex.Message
                                End If
                                If Not bStatusWasOK Then aBriefMirror.SetStatus(2, "Could not check document modify date: " & sError)

                            Else
                                'The existing Blob has a ,modified date
                                If DateTime.Compare(dt.AddSeconds(1), File.GetLastWriteTime(sPath)) < 0 Then
                                    'The blob is out of date and needs to be deleted
                                    aResult = AzureFunctions.DeleteAzureDocument(sAzureBlobPath, sContainer)
                                    If aResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                                        bUploadIt = True
                                    Else
                                        sError = aResult.ErrorCode.ToString()
                                        If aResult.Ex IsNot Nothing Then
                                            If Not String.IsNullOrEmpty(aResult.Ex.Message) Then sError &= vbNewLine & aResult.Ex.Message
                                        End If
                                        If Not bStatusWasOK Then aBriefMirror.SetStatus(2, "Could not delete out of date Blob: " & sError)
                                    End If

                                Else
                                    'The blob is up to date
                                    If aBriefMirror.Status <> 1 Then bStatusWasOK = True
                                End If

                            End If
                        ElseIf aResult.ErrorCode = AzureResult.AzureResultCode.InvalidInput Then
                            'The document does not exist in Azure and needs to be uploaded
                            bUploadIt = True
                        Else
                            sError = aResult.ErrorCode.ToString()
                            If aResult.Ex IsNot Nothing Then
                                If Not String.IsNullOrEmpty(aResult.Ex.Message) Then sError &= vbNewLine & aResult.Ex.Message
                            End If
                            If Not bStatusWasOK Then aBriefMirror.SetStatus(2, "Could not check document existence in Azure: " & sError)
                        End If

                        ' A successful upload only sets bStatusWasOK; the status itself is written
                        ' once after all file types have been tried.
                        If bUploadIt Then
                            aResult = AzureFunctions.UploadDocumentToAzure(sPath, sAzureBlobPath, sContainer)
                            If aResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                                bStatusWasOK = True
                            Else
                                sError = aResult.ErrorCode.ToString()
                                If aResult.Ex IsNot Nothing Then
                                    If Not String.IsNullOrEmpty(aResult.Ex.Message) Then sError &= vbNewLine & aResult.Ex.Message
                                End If
                                If Not bStatusWasOK Then aBriefMirror.SetStatus(2, "Could not upload document: " & sError)
                            End If
                        End If

                    End If

                Next nFileType
                ' Status 2 "file not found" is written only when no file type exists. Otherwise
                ' status 1 is written when bStatusWasOK is True, replacing any status 2 written
                ' for an earlier file type in this pass. When bStatusWasOK stays False, the last
                ' status written inside the loop, if any, stands.
                If Not bFileFound Then
                    aBriefMirror.SetStatus(2, "file not found")
                Else
                    If bStatusWasOK Then aBriefMirror.SetStatus(1, "")
                End If
            Next
        End If

        'Handle deleted documents
        Dim aDeletedItems As List(Of DeletedItem) = Nothing
        Try
            ' This first list is fetched with False. A second list fetched with True is processed
            ' further down, only when GetTotalRemaining is below 1000.
            aDeletedItems = DeletedItem.ListDeletedItems(False)
        Catch
        End Try
        If aDeletedItems IsNot Nothing Then
            For Each aDeletedItem As DeletedItem In aDeletedItems
                Dim sError As String = String.Empty

                'First, delete the local file in NFS (if it still exists)
                Dim bFileExists As Boolean = False
                Try
                    bFileExists = File.Exists(aDeletedItem.FilePath)
                Catch ex As Exception
                    bFileExists = False
                End Try
                ' Azure blobs and version files are removed only inside this branch, so when the
                ' item's local file no longer exists neither its blobs nor its older versions are
                ' touched, yet the item still gets status 3 below. A failed local delete is
                ' ignored and the Azure steps still run.
                If bFileExists Then
                    Try
                        File.Delete(aDeletedItem.FilePath)
                    Catch
                    End Try

                    ' The lowercased extension is used only for its length, to cut it from the end
                    ' of BlobPath when version blob names are built.
                    Dim sLocalFileExtension As String = Path.GetExtension(aDeletedItem.FilePath).ToLower()

                    'Now, delete the latest version from Azure
                    Dim sAzurePath As String = aDeletedItem.BlobPath
                    Dim sAzureContainer = "clientdocuments"
                    Dim azureResult As AzureResult = Nothing
                    Try
                        azureResult = AzureFunctions.DocumentExistsInAzure(sAzurePath, sAzureContainer)
                    Catch
                    End Try
                    ' Checking existence first lets an absent blob be left alone without an error.
                    ' An exception from the check is swallowed and leaves azureResult Nothing, and
                    ' the result of the delete is not examined.
                    If Not (azureResult Is Nothing) Then
                        If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                            azureResult = AzureFunctions.DeleteAzureDocument(sAzurePath, sAzureContainer)
                        End If
                    End If

                    'Now, do the same for all previous versions
                    Dim aDeletedItemVersions As List(Of DeletedItemVersion) = Nothing
                    Try
                        ' Versions are looked up by the deleted item's TrackReference. Each
                        ' version's local file is deleted if present, and its blob is deleted from
                        ' clientdocumentversions when it exists.
                        aDeletedItemVersions = DeletedItemVersion.ListDeletedItemVersions(aDeletedItem.TrackReference)
                    Catch
                    End Try
                    If Not (aDeletedItemVersions Is Nothing) Then
                        For Each aDeletedItemVersion As DeletedItemVersion In aDeletedItemVersions
                            ' The version's own extension is kept in its original case because it
                            ' becomes part of that version's blob name.
                            Dim sVersionLocalFileExtension As String = Path.GetExtension(aDeletedItemVersion.FilePath)

                            bFileExists = False
                            Try
                                bFileExists = File.Exists(aDeletedItemVersion.FilePath)
                            Catch ex As Exception
                                bFileExists = False
                            End Try
                            If bFileExists Then
                                Try
                                    File.Delete(aDeletedItemVersion.FilePath)
                                Catch
                                End Try
                            End If

                            Dim sVersionAzureContainer = "clientdocumentversions"
                            ' A version's blob name is BlobPath without its local extension, then
                            ' "_V", the version and the version's own extension, as at upload. With
                            ' BlobPath "42\1001.docx" and version 2 stored as .doc, this gives
                            ' "42\1001_V2.doc".
                            Dim sVersionAzurePath As String = sAzurePath.Substring(0, sAzurePath.Length - sLocalFileExtension.Length) & "_V" & aDeletedItemVersion.Version.ToString() & sVersionLocalFileExtension

                            ' Reset so that a swallowed exception in the existence check leaves
                            ' Nothing rather than the previous version's result, which would
                            ' otherwise drive a delete for the wrong path.
                            azureResult = Nothing
                            Try
                                azureResult = AzureFunctions.DocumentExistsInAzure(sVersionAzurePath, sVersionAzureContainer)
                            Catch
                            End Try
                            If Not (azureResult Is Nothing) Then
                                If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                                    azureResult = AzureFunctions.DeleteAzureDocument(sVersionAzurePath, sVersionAzureContainer)
                                End If
                            End If

                        Next aDeletedItemVersion
                    End If

                End If

                Try
                    ' Status 3 is written whatever happened above, including when the local file
                    ' was already gone; a failing write is ignored.
                    aDeletedItem.SetStatus(3, "")
                Catch
                End Try
            Next aDeletedItem
        End If

        'Clear out as many deleted documents as we can
        If GetTotalRemaining() < 1000 Then
            ' Reached only when GetTotalRemaining returns less than 1000. The items listed with
            ' True are cleaned up as in the first pass, and each also gets AddDeletedItem after
            ' status 3. Templates below sit inside the same condition, so they are skipped
            ' whenever 1000 or more remain.
            aDeletedItems = Nothing
            Try
                aDeletedItems = DeletedItem.ListDeletedItems(True)
            Catch
            End Try
            If aDeletedItems IsNot Nothing Then
                For Each aDeletedItem As DeletedItem In aDeletedItems
                    Dim sError As String = String.Empty

                    'First, delete the local file in NFS (if it still exists)
                    Dim bFileExists As Boolean = False
                    Try
                        bFileExists = File.Exists(aDeletedItem.FilePath)
                    Catch ex As Exception
                        bFileExists = False
                    End Try
                    If bFileExists Then
                        Try
                            File.Delete(aDeletedItem.FilePath)
                        Catch
                        End Try

                        Dim sLocalFileExtension As String = Path.GetExtension(aDeletedItem.FilePath).ToLower()

                        'Now, delete the latest version from Azure
                        Dim sAzurePath As String = aDeletedItem.BlobPath
                        Dim sAzureContainer = "clientdocuments"
                        Dim azureResult As AzureResult = Nothing
                        Try
                            azureResult = AzureFunctions.DocumentExistsInAzure(sAzurePath, sAzureContainer)
                        Catch
                        End Try
                        If Not (azureResult Is Nothing) Then
                            If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                                azureResult = AzureFunctions.DeleteAzureDocument(sAzurePath, sAzureContainer)
                            End If
                        End If

                        'Now, do the same for all previous versions
                        Dim aDeletedItemVersions As List(Of DeletedItemVersion) = Nothing
                        Try
                            aDeletedItemVersions = DeletedItemVersion.ListDeletedItemVersions(aDeletedItem.TrackReference)
                        Catch
                        End Try
                        If Not (aDeletedItemVersions Is Nothing) Then
                            For Each aDeletedItemVersion As DeletedItemVersion In aDeletedItemVersions
                                Dim sVersionLocalFileExtension As String = Path.GetExtension(aDeletedItemVersion.FilePath)

                                bFileExists = False
                                Try
                                    bFileExists = File.Exists(aDeletedItemVersion.FilePath)
                                Catch ex As Exception
                                    bFileExists = False
                                End Try
                                If bFileExists Then
                                    Try
                                        File.Delete(aDeletedItemVersion.FilePath)
                                    Catch
                                    End Try
                                End If

                                Dim sVersionAzureContainer = "clientdocumentversions"
                                ' Same version blob naming as the first pass, built from the
                                ' item's BlobPath minus the length of its lowercased local
                                ' extension.
                                Dim sVersionAzurePath As String = sAzurePath.Substring(0, sAzurePath.Length - sLocalFileExtension.Length) & "_V" & aDeletedItemVersion.Version.ToString() & sVersionLocalFileExtension

                                azureResult = Nothing
                                Try
                                    azureResult = AzureFunctions.DocumentExistsInAzure(sVersionAzurePath, sVersionAzureContainer)
                                Catch
                                End Try
                                If Not (azureResult Is Nothing) Then
                                    If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                                        azureResult = AzureFunctions.DeleteAzureDocument(sVersionAzurePath, sVersionAzureContainer)
                                    End If
                                End If

                            Next aDeletedItemVersion
                        End If

                    End If

                    Try
                        aDeletedItem.SetStatus(3, "")
                    Catch
                    End Try

                    Try
                        ' Attempted after status 3 even when that SetStatus call failed; its own
                        ' exception is ignored too.
                        aDeletedItem.AddDeletedItem()
                    Catch
                    End Try
                Next aDeletedItem
            End If

            'Templates
            If Not TemplateReversion() Then
                ' TemplateReversion returning False disconnects and ends the pass before any
                ' precedent is processed.
                Try
                    Disconnect()
                Catch
                End Try
                Exit Sub
            End If

            Dim aPrecedents As List(Of Precedent) = Nothing
            Try
                ' Precedents go to the templates container under their TemplatePath unchanged,
                ' with no version suffix and no extension rewriting; a failing query skips the
                ' loop.
                aPrecedents = Precedent.GetPrecedents()
            Catch
            End Try
            If aPrecedents IsNot Nothing Then
                For Each aPrecedent As Precedent In aPrecedents
                    Dim sMessage As String = String.Empty
                    'Make sure the file is actually there and if not, set status error
                    Dim bFound As Boolean = False
                    Try
                        bFound = File.Exists(aPrecedent.FilePath)
                        If Not bFound Then
                            Try
                                ' A missing file leaves a precedent at status 1 or 2 untouched, so
                                ' one already uploaded or already marked failed is not rewritten;
                                ' any other status becomes 2 with "file not found".
                                If aPrecedent.Status = 1 Then
                                    'It has already been copied so there is no harm done
                                ElseIf aPrecedent.Status = 2 Then
                                    'It has already been set to error status
                                Else
                                    aPrecedent.SetStatus(2, "file not found")
                                End If
                            Catch
                            End Try
                        End If
                    Catch ex As Exception
                        bFound = False
                        ' Same fallback chain as for documents: exception message, then a generic
                        ' message, and if both writes throw, disconnect and end the pass.
                        Try
                            aPrecedent.SetStatus(2, "Error checking file existence: " & ex.Message)
                        Catch
                            Try
                                aPrecedent.SetStatus(2, "Error checking file existence: unknown error")
                            Catch
                                Try
                                    Disconnect()
                                    Exit Sub
                                Catch
                                End Try
                            End Try
                        End Try
                    End Try
                    If Not bFound Then Continue For

                    Dim sError As String = String.Empty
                    Dim bCopyDocument As Boolean = False

                    Dim sAzureBlobPath As String = aPrecedent.TemplatePath
                    Dim azureResult As AzureResult = AzureFunctions.DocumentExistsInAzure(sAzureBlobPath, "templates")
                    ' Same existence, one-second staleness and delete-then-upload steps as for
                    ' documents. The difference is that an up-to-date blob writes status 1 only
                    ' when the precedent is not already at 1.
                    If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                        'The blob exists. Is it up to date?
                        Dim dt As DateTime = AzureFunctions.GetDocumentFileTime(sAzureBlobPath, "templates", AzureFunctions.FileTimeValue.LastModifiedTime, azureResult)
                        If azureResult Is Nothing Then
                            'No result back - just skip this one
                            aPrecedent.SetStatus(2, "Could not check document modify date, no result")

                        ElseIf azureResult.ErrorCode <> AzureResult.AzureResultCode.Success Then
                            'An error occured trying to determine the modified time
                            sError = azureResult.ErrorCode.ToString()
                            If azureResult.Ex IsNot Nothing Then
                                If Not String.IsNullOrEmpty(azureResult.Ex.Message) Then sError &= vbNewLine & azureResult.Ex.Message
                            End If
                            aPrecedent.SetStatus(2, "Could not check document modify date: " & sError)

                        Else
                            'The existing Blob has a modified date
                            If DateTime.Compare(dt.AddSeconds(1), File.GetLastWriteTime(aPrecedent.FilePath)) < 0 Then
                                'The blob is out of date and needs to be deleted
                                azureResult = AzureFunctions.DeleteAzureDocument(sAzureBlobPath, "templates")
                                If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                                    bCopyDocument = True
                                Else
                                    sError = azureResult.ErrorCode.ToString()
                                    If azureResult.Ex IsNot Nothing Then
                                        If Not String.IsNullOrEmpty(azureResult.Ex.Message) Then sError &= vbNewLine & azureResult.Ex.Message
                                    End If
                                    aPrecedent.SetStatus(2, "Could not delete out of date Blob: " & sError)

                                End If

                            Else
                                'The blob is up to date.
                                If aPrecedent.Status <> 1 Then aPrecedent.SetStatus(1, "")
                            End If

                        End If

                    ElseIf azureResult.ErrorCode = AzureResult.AzureResultCode.InvalidInput Then
                        'The document does not exist in Azure and needs to be uploaded
                        bCopyDocument = True

                    Else
                        sError = azureResult.ErrorCode.ToString()
                        If azureResult.Ex IsNot Nothing Then
                            If Not String.IsNullOrEmpty(azureResult.Ex.Message) Then sError &= vbNewLine & azureResult.Ex.Message
                        End If
                        aPrecedent.SetStatus(2, "Could not check document existence in Azure: " & sError)

                    End If

                    If bCopyDocument Then
                        azureResult = AzureFunctions.UploadDocumentToAzure(aPrecedent.FilePath, sAzureBlobPath, "templates")
                        If azureResult.ErrorCode = AzureResult.AzureResultCode.Success Then
                            aPrecedent.SetStatus(1, "")
                        Else
                            sError = azureResult.ErrorCode.ToString()
                            If azureResult.Ex IsNot Nothing Then
                                If Not String.IsNullOrEmpty(azureResult.Ex.Message) Then sError &= vbNewLine & azureResult.Ex.Message
                            End If
                            aPrecedent.SetStatus(2, "Could not upload document: " & sError)

                        End If
                    End If

                Next
            End If
            ' Written in every pass that reaches the template block, even when some precedents
            ' failed or the list could not be loaded.
            WriteEventLogEntry("Templates were processed. Ready to switch to Blob Storage?", EventLogEntryType.Information)
        End If

        Try
            ' The final disconnect is reached on every path that did not exit earlier; its
            ' exceptions are ignored.
            Disconnect()
        Catch
        End Try

    End Sub

    ''' <summary>
    ''' Builds the InstallUtil path from the .NET Framework InstallRoot registry value. It writes a
    ''' temporary install batch that runs InstallUtil against KHBlobUploaderService.exe in this
    ''' assembly's folder, writes Uninstall.bat into that folder, and starts the install batch. A
    ''' failure while writing or starting shows a message asking for setup to be run as
    ''' administrator.
    ''' </summary>
    Private Shared Sub InstallThis()
        Dim KHBlobUploaderRegistryKey As RegistryKey = Nothing
        Try
            'Work out location form registry
            KHBlobUploaderRegistryKey = Registry.LocalMachine.OpenSubKey("Software\Microsoft\.NetFramework", RegistryKeyPermissionCheck.ReadSubTree)
        Catch ex As Exception
        End Try

        ' Without the .NET Framework key InstallUtil cannot be located, so the install ends
        ' without any message.
        If KHBlobUploaderRegistryKey Is Nothing Then Exit Sub

        Dim sFilename As String = String.Empty

        If KHBlobUploaderRegistryKey Is Nothing Then Exit Sub

        Dim sCversion As String = ""
        Try
            ' InstallRoot is concatenated without adding a separator, so the stored value must
            ' already end with one for the InstallUtil path to resolve.
            sCversion = KHBlobUploaderRegistryKey.GetValue("InstallRoot") + "v4.0.30319\InstallUtil.exe"
        Catch ex As Exception
        End Try

        Dim sInstallLocation As String = ""
        Dim UnistallFileName As String = ""
        Dim sServiceName As String = ""
        Try
            sServiceName = (System.Reflection.Assembly.GetExecutingAssembly().GetName()).ToString()
            If String.IsNullOrEmpty(sServiceName) Then sServiceName = ""
            If Not (sServiceName.IndexOf(",") < 0) Then sServiceName = sServiceName.Substring(0, sServiceName.IndexOf(","))
            ' CodeBase is a file URI; Uri.LocalPath turns it into the assembly's file path, whose
            ' folder is used for both the service executable and Uninstall.bat.
            Dim Updater As Uri = New Uri(System.Reflection.Assembly.GetExecutingAssembly().CodeBase)
            sFilename = Updater.LocalPath
            sInstallLocation = Path.GetDirectoryName(sFilename)
            UnistallFileName = Path.Combine(sInstallLocation, "Uninstall.bat")
            sInstallLocation = Path.Combine(sInstallLocation, "KHBlobUploaderService.exe")
        Catch ex As Exception
        End Try

        ' If the location could not be worked out, no batch files are written and nothing is
        ' started.
        If String.IsNullOrEmpty(sInstallLocation) Then Exit Sub

        'Create, Write and Execute temporary batch file
        Dim sBatchFile As String = Path.Combine(Path.GetTempPath(), "InstallBlobUploaderService.bat")
        Try
            ' Clearing attributes first lets a read-only leftover batch be deleted; failures are
            ' ignored, and any remaining problem surfaces when the file is written below.
            If File.Exists(sBatchFile) Then
                Try
                    File.SetAttributes(sBatchFile, FileAttributes.Normal)
                Catch
                End Try
                Try
                    File.Delete(sBatchFile)
                Catch
                End Try
            End If
        Catch
        End Try

        Try
            ' The install batch runs InstallUtil on the quoted service path, prints where
            ' Uninstall.bat is and that it must be run as administrator before uninstalling
            ' through Control Panel, then pauses so the output stays visible.
            Dim sBatchData As String = "ECHO OFF" & vbNewLine & sCversion & " """ & sInstallLocation & """" & vbNewLine & "ECHO -" & vbNewLine & "ECHO -" & vbNewLine & "ECHO PLEASE TAKE NOTE OF THE FOLLOWING INSTRUCTION:" & vbNewLine & "ECHO To uninstall, run " & UnistallFileName & " using ""Run As Administrator""" & vbNewLine & "ECHO -" & vbNewLine & "ECHO -" & vbNewLine & "ECHO Do this BEFORE uninstalling the software through the Control Panel" & vbNewLine & "pause" & vbNewLine & "exit"

            File.WriteAllText(sBatchFile, sBatchData)

            ' The uninstall batch stops the service and waits twice for the user to confirm. It
            ' then runs InstallUtil /u on the service executable, removes the product quietly
            ' through msiexec, and finally deletes every file in its own folder and the folder
            ' itself via %~dp0, the batch's own directory.
            Dim sUnInstallData As String = "ECHO OFF"
            sUnInstallData &= vbNewLine
            sUnInstallData &= "NET STOP KHBlobUploaderService"
            sUnInstallData &= vbNewLine
            sUnInstallData &= "ECHO ." & vbNewLine
            sUnInstallData &= "ECHO ." & vbNewLine
            sUnInstallData &= "ECHO *****************************************************************" & vbNewLine
            sUnInstallData &= "ECHO *                                                               *" & vbNewLine
            sUnInstallData &= "ECHO * PLEASE WAIT                                                   *" & vbNewLine
            sUnInstallData &= "ECHO *                                                               *" & vbNewLine
            sUnInstallData &= "ECHO * Launch your Task Manager and see whether KHBlobUploader.exe   *" & vbNewLine
            sUnInstallData &= "ECHO * is running. If it is, wait for it to finish. Do not end it.   *" & vbNewLine
            sUnInstallData &= "ECHO *                                                               *" & vbNewLine
            sUnInstallData &= "ECHO * When KHBlobUploader.exe is no long running                    *" & vbNewLine
            sUnInstallData &= "ECHO * hit Return to proceed                                         *" & vbNewLine
            sUnInstallData &= "ECHO *                                                               *" & vbNewLine
            sUnInstallData &= "ECHO *****************************************************************" & vbNewLine
            sUnInstallData &= vbNewLine
            sUnInstallData &= "pause"
            sUnInstallData &= vbNewLine
            sUnInstallData &= "cls"
            sUnInstallData &= vbNewLine
            sUnInstallData &= "ECHO *****************************************************************" & vbNewLine
            sUnInstallData &= "ECHO *                                                               *" & vbNewLine
            sUnInstallData &= "ECHO * BEFORE YOU PROCEED                                            *" & vbNewLine
            sUnInstallData &= "ECHO *                                                               *" & vbNewLine
            sUnInstallData &= "ECHO * Uninstalling this software will remove the Log from the       *" & vbNewLine
            sUnInstallData &= "ECHO * Event Viewer. If you think you will need this Log for future  *" & vbNewLine
            sUnInstallData &= "ECHO * reference, please save it now before proceeding.              *" & vbNewLine
            sUnInstallData &= "ECHO *                                                               *" & vbNewLine
            sUnInstallData &= "ECHO * Hit Return to proceed                                         *" & vbNewLine
            sUnInstallData &= "ECHO *                                                               *" & vbNewLine
            sUnInstallData &= "ECHO *****************************************************************" & vbNewLine
            sUnInstallData &= vbNewLine
            sUnInstallData &= "pause"
            sUnInstallData &= vbNewLine
            sUnInstallData &= "cls"
            sUnInstallData &= vbNewLine


            sUnInstallData &= sCversion + " /u """ + sInstallLocation + """"
            sUnInstallData &= vbNewLine
            sUnInstallData &= "pause" & vbNewLine
            sUnInstallData &= "ECHO ." & vbNewLine

            sUnInstallData &= "msiexec /x{5A6DC82C-F092-4A56-8BDD-E3533AD07D4E} /q" & vbNewLine
            sUnInstallData &= "pause" & vbNewLine
            sUnInstallData &= "DEL %~dp0*.* /Q" & vbNewLine
            sUnInstallData &= "RMDIR %~dp0 /S /Q" & vbNewLine
            sUnInstallData &= "exit"

            ' Writing into the program folder can fail without sufficient rights; that failure,
            ' like one from Process.Start, lands in the Catch below and shows the message box.
            File.WriteAllText(UnistallFileName, sUnInstallData)

            ' Process.Start opens the .bat through the shell, so the install runs in its own
            ' console window and this method returns without waiting for it.
            Process.Start(sBatchFile)
        Catch ex As Exception
            ' The message gives sFilename followed by /install as the command to run elevated.
            MsgBox("Unable to register the server." & vbNewLine & vbNewLine & "The Setup should be run As Administrator" & vbNewLine & vbNewLine & "To register the service, run the following As Administrator" & vbNewLine & sFilename + " /install",
                   MsgBoxStyle.OkOnly + MsgBoxStyle.Exclamation, "Cannot register Service")
        End Try
    End Sub

    ''' <summary>
    ''' Each log write and the shutdown sit in separate Try blocks, so one failing, for example with
    ''' a NullReferenceException when TargetSite is Nothing, does not stop the rest. The three
    ''' entries record the error, its stack trace and the module of the failing method.
    ''' </summary>
    Private Sub Application_DispatcherUnhandledException(sender As Object, e As DispatcherUnhandledExceptionEventArgs) Handles Me.DispatcherUnhandledException
        Try
            WriteEventLogError("Unhandled Error in KHBlobUploader application", e.Exception)
        Catch ex As Exception
        End Try
        Try
            WriteEventLogEntry("Unhandled Error in KHBlobUploader application (Stack Trace)" & vbNewLine & e.Exception.StackTrace, EventLogEntryType.Error)
        Catch ex As Exception
        End Try
        Try
            WriteEventLogEntry("Unhandled Error in KHBlobUploader application (Target)" & vbNewLine & e.Exception.TargetSite.Module.FullyQualifiedName, EventLogEntryType.Error)
        Catch ex As Exception
        End Try
        Try
            ' Shutdown is requested after logging so the application does not carry on after an
            ' unhandled exception.
            Shutdown()
        Catch

        End Try
    End Sub

    ''' <summary>
    ''' Each read builds a new AssemblyInfo for the executing assembly; DebuggerHidden keeps the
    ''' debugger from stepping into the getter.
    ''' </summary>
    <DebuggerHidden()>
    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
