#Region "***** REGION: Namespaces *****"
Imports System.ServiceProcess
Imports System.Runtime.InteropServices
Imports System.Configuration
Imports System.Reflection
Imports System.ComponentModel
Imports System.Threading
Imports GalvoNix
Imports System.IO
Imports Microsoft.Win32
Imports System.Net.Mail
Imports System.ServiceProcess.ServiceController
#End Region

<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Public Class KHBlobUploaderService
    Inherits ServiceBase

#Region "***** REGION: Private Declarations *****"
    ''' <summary>
    ''' This is False until the first timer tick reads DebugMode from the registry. It is then
    ''' refreshed on every tick.
    ''' </summary>
    Private mbDebugMode As Boolean = False
#End Region

#Region "**** REGION: Constructors *****"

    Public Sub New()
        MyBase.New()

        Me.InitializeComponent()
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf CurrentDomain_UnhandledException
        AddHandler System.Windows.Forms.Application.ThreadException, AddressOf Application_ThreadException

        ' With AutoLog off, ServiceBase writes no start and stop entries of its own. All entries
        ' go through Monitor.WriteEventLogEntry.
        Me.AutoLog = False

    End Sub 'New

#End Region

#Region "***** REGION: Component Designer *****"

    'UserService overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    ' Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    ' NOTE: The following procedure is required by the Component Designer
    ' It can be modified using the Component Designer.
    ' Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim evnLog As System.Diagnostics.EventLog = New System.Diagnostics.EventLog

        CType(evnLog, System.ComponentModel.ISupportInitialize).BeginInit()
        '
        evnLog.Log = "KHBlobUploaderEventsLog"
        evnLog.Source = "KHBlobUploaderService"
        '
        Me.ServiceName = "KHBlobUploaderService"
        CType(evnLog, System.ComponentModel.ISupportInitialize).EndInit()

    End Sub

#End Region

#Region "***** REGION: Service Processes *****"


    ''' <summary>
    ''' States of a service as reported to the Service Control Manager
    ''' The ServiceStatus structure is used by the SetServiceStatus Win32 function to set the service's status
    ''' </summary>

    Public Enum ServiceState
        ''' <summary>
        ''' These values match the Win32 SERVICE_* state constants expected by SetServiceStatus.
        ''' </summary>
        SERVICE_STOPPED = 1
        SERVICE_START_PENDING = 2
        SERVICE_STOP_PENDING = 3
        SERVICE_RUNNING = 4
        SERVICE_CONTINUE_PENDING = 5
        SERVICE_PAUSE_PENDING = 6
        SERVICE_PAUSED = 7
    End Enum

    ''' <summary>
    ''' Sequential layout keeps the fields in declared order for marshalling to SetServiceStatus.
    ''' </summary>
    <System.Runtime.InteropServices.StructLayoutAttribute(LayoutKind.Sequential)> _
    Public Structure ServiceStatus
        Public dwServiceType As Integer
        Public dwCurrentState As ServiceState
        Public dwControlsAccepted As Integer
        Public dwWin32ExitCode As Integer
        Public dwServiceSpecificExitCode As Integer
        Public dwCheckPoint As Integer
        Public dwWaitHint As Integer
    End Structure

    <System.Runtime.InteropServices.DllImport("advapi32.dll", CharSet:=CharSet.Auto, SetLastError:=True)> _
    Public Shared Function SetServiceStatus(ByVal handle As IntPtr, ByRef serviceStatus As ServiceStatus) As Boolean
    End Function


#End Region


#Region "***** REGION: Main Method for the Service Application *****"


    ''' <summary>
    ''' The main entry point for the process
    ''' </summary>

    <MTAThread()> _
    <System.Diagnostics.DebuggerNonUserCode()> _
    Shared Sub Main()

        Dim ServicesToRun() As System.ServiceProcess.ServiceBase

        ' More than one NT Service may run within the same process. 
        ' To add another service to this process, change the following line to 
        ' create a second service object. For example,
        '
        '   ServicesToRun = New System.ServiceProcess.ServiceBase () {New Service1, New MySecondUserService}
        '
        ServicesToRun = New System.ServiceProcess.ServiceBase() {New KHBlobUploaderService()}

        System.ServiceProcess.ServiceBase.Run(ServicesToRun)

    End Sub


#End Region

#Region "***** REGION: Referenced Properties *****"

    ''' <summary>
    ''' Because this is WithEvents, each new Timer assigned here is wired to moTimer_Elapsed through
    ''' its Handles clause, so replacing the instance keeps the handler attached.
    ''' </summary>
    Private WithEvents moTimer As System.Timers.Timer

#End Region

#Region "***** REGION: OnStart *****"

    ''' <summary>
    ''' Start this service and drop a info line into the Event log
    ''' </summary>
    ''' <param name="args">Any command line arguments</param>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStart(ByVal args() As String)

        ' A failure to write the starting entry is ignored, so logging problems cannot block
        ' start-up.
        Try
            ' Log a service start message to the Application log.
            Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service Starting", EventLogEntryType.Information)
        Catch ex As Exception
        End Try


        ' NOTE: Testing has shown that if the first thing you do is either connect to the database or get on a network drive, then we put out our OnStart EventLogEntry and outselves in a Paused state quickly.  If it is the second or later thing that we do when we start up, then it is possible that the Time-Out for getting to an Exceptional state may be exceeded in the time it takes you to connect to the DB, or get onto your first network drive.  In that case the User sees a message box that says "The Service did not respond to the start or control request in a timely fashion".  In that case, if you look into your Event Log you will find that you DO have your "Service Starting" entry in the Event Log as the first thing that we do, but you will NOT have a "Service Started" entry.  This generally tracks to a missing path, incorrect Permissions or Service credentials, all of which we are clearly checking.  With this in mind we need to make sure that we are checking the database and Evlavel application, as well as all network paths from within either a Separate thread, or else do our checks before setting our service to the Running state.


        Dim oRUStatus As ServiceStatus

        ' START_PENDING with its wait hint must be reported before the database and folder checks.
        ' Otherwise those checks can outlast the default start timeout. 100000 ms is 100 seconds.
        ' The return value is ignored, so a failed call does not stop start-up.
        oRUStatus.dwCurrentState = ServiceState.SERVICE_START_PENDING
        oRUStatus.dwWaitHint = 100000
        ' Sets the Service State to Start Pending with a time-out of 100 seconds for this startup.
        SetServiceStatus(Me.ServiceHandle, oRUStatus)

#Region "*** Database Connection ***"

        ' Connect to the Database:
        Dim oKHData As KHData = Nothing
        Try
            oKHData = New KHData
        Catch ex As Exception
            Monitor.WriteEventLogEntry("Failed to establish Connection to Evlavel database: " & vbNewLine & vbNewLine & ex.ToString & vbNewLine & ex.Message, EventLogEntryType.Error)
            Try
                ' Each start-up failure sets its own ExitCode before Stop, so the service control
                ' manager reports which check failed.
                Me.ExitCode = 4313 ' An arbitrary, but specific code (Failed to establish Database Connection).   Once defined in Documentation mention will need to be made there of this code being implemented for this exception.  SPECIFIC Service Exit Codes must be above 1000.  These are listed in "Communicating between SCM and Your Service" in the MSDN XP Library.   The actual values are in Winerror.h but it is safer to use the Windows SDK Header Files in case these values change in the future (It appears that Win2K+ uses numbers above 1000 for its Service's Codes)
                Me.Stop()
                Exit Sub
            Catch
                End
            End Try
        End Try

        ' This path has no Exit Sub. The Else below is skipped, so the method still ends after
        ' Stop.
        If oKHData Is Nothing Then
            Monitor.WriteEventLogEntry("System did not create a Evlavel Data Connection. No errors were raised.", EventLogEntryType.Error)
            Try
                Me.ExitCode = 4313 ' Failed to establish Database Connection.
                Me.Stop()
            Catch
                End
            End Try
        Else

            ' ****** Connection to Evlavel was made - check the Evlavel error value:
            Dim sErrMsg As String
            ' A positive KHErrorCode means the data layer came up but reported a problem. The
            ' entry built here gathers the console path, the executable path and where sam.ini was
            ' found, to help diagnose credentials.
            If oKHData.KHErrorCode > 0 Then
                Dim iErrorCode As Integer = oKHData.KHErrorCode
                sErrMsg = iErrorCode.ToString

                ' KHError is checked for Nothing before its text is used, and is trimmed before
                ' being appended.
                If oKHData.KHError IsNot Nothing AndAlso Not String.IsNullOrEmpty(oKHData.KHError()) Then
                    sErrMsg &= " - " & oKHData.KHError().Trim
                End If

                sErrMsg &= vbNewLine & "Console: "
                Try
                    If oKHData.EvlavelConsole Is Nothing Then
                        sErrMsg &= " NOT PRESENT"
                    ElseIf String.IsNullOrEmpty(oKHData.EvlavelConsole) Then
                        sErrMsg &= " BLANK"
                    Else
                        sErrMsg &= " " & oKHData.EvlavelConsole

                        ' Now check for its existence:
                        sErrMsg &= vbNewLine & "Console Exists: "
                        Try
                            If File.Exists(oKHData.EvlavelConsole) Then
                                sErrMsg &= "True"
                            Else
                                sErrMsg &= "False"
                            End If
                        Catch ex As Exception
                            sErrMsg &= "Error trying to establish Console existence - " & ex.Message
                        End Try
                    End If
                Catch
                    sErrMsg &= " UNABLE TO ESTABLISH"
                End Try

                sErrMsg &= vbNewLine & "EXE Path: "
                Try
                    If oKHData.EvlavelExePath Is Nothing Then
                        sErrMsg &= " NOT PRESENT"
                    ElseIf String.IsNullOrEmpty(oKHData.EvlavelExePath) Then
                        sErrMsg &= " BLANK"
                    Else
                        sErrMsg &= " " & oKHData.EvlavelExePath

                        sErrMsg &= vbNewLine & "SAM Exists: "
                        ' sam.ini is looked for first under EvlavelExePath, then next to this
                        ' assembly. The text reports False only when neither file exists.
                        Dim sSAMFile As String = Path.Combine(oKHData.EvlavelExePath, "sam.ini")
                        Try
                            If File.Exists(sSAMFile) Then
                                sErrMsg &= "True"
                                sErrMsg &= vbNewLine & "SAM: " & sSAMFile
                            Else
                                ' CodeBase is a file URI, so LocalPath turns it into a usable
                                ' file-system path.
                                Dim oUri As Uri = New Uri(Assembly.GetExecutingAssembly.CodeBase)
                                sSAMFile = Path.Combine(IO.Path.GetDirectoryName(oUri.LocalPath), "sam.ini")
                                If Not File.Exists(sSAMFile) Then
                                    sSAMFile = String.Empty
                                End If

                                If String.IsNullOrEmpty(sSAMFile) Then
                                    sErrMsg &= "False"
                                Else
                                    sErrMsg &= "True"
                                    sErrMsg &= vbNewLine & "SAM: " & sSAMFile
                                End If
                            End If
                        Catch ex As Exception
                            sErrMsg &= "Error trying to establish SAM existence - " & ex.Message
                        End Try
                    End If
                Catch
                    sErrMsg &= " UNABLE TO ESTABLISH"
                End Try

                sErrMsg &= vbNewLine & vbNewLine & "Please check the ""Log On As"" values for this Service and ensure that you are using Credentials that have full access to the Evlavel Application and the Database from this machine's location"


                Monitor.WriteEventLogEntry(sErrMsg, EventLogEntryType.Error)


                Try
                    Me.ExitCode = 1003 ' Unable to Authenticate Service Start Up with parameters currently available.
                    Me.Stop()
                Catch
                    End
                End Try
            Else

                ' Now check the connection:
                Dim bErrorsReadingPaths As Boolean = True
                Dim sConnMsg As String
                If oKHData.EvlavelConnection() Is Nothing Then
                    sConnMsg = "Connection to the Database failed. No connection object" & vbNewLine & vbNewLine
                Else

                    Try
                        If oKHData.EvlavelConnection.State <> ConnectionState.Open Then
                            oKHData.EvlavelConnection.Open()
                        End If

                        ' State is checked again after Open, because Open may return without
                        ' reaching Open. That case is reported with the state it left.
                        If oKHData.EvlavelConnection.State <> ConnectionState.Open Then
                            sConnMsg = "Connection to the Database failed. Database left in State: " & oKHData.EvlavelConnection.State.ToString & vbNewLine & vbNewLine
                        Else
                            sConnMsg = "Connection to the Database succeeded" & vbNewLine & vbNewLine
                        End If
                    Catch ex As Exception
                        sConnMsg = "Failed to check Database Connection State: " & ex.Message & vbNewLine & vbNewLine
                    End Try
                End If

                sConnMsg &= "Console: " & oKHData.EvlavelConsole() & vbNewLine
                ' This is the same two-place lookup for sam.ini as in the error branch. An empty
                ' value means it was found in neither place.
                Dim sSAM As String = Path.Combine(oKHData.EvlavelExePath, "sam.ini")
                If Not File.Exists(sSAM) Then
                    Dim oUri As Uri = New Uri(Assembly.GetExecutingAssembly.CodeBase)
                    sSAM = Path.Combine(IO.Path.GetDirectoryName(oUri.LocalPath), "sam.ini")
                    If Not File.Exists(sSAM) Then
                        sSAM = String.Empty
                    End If
                End If

                sConnMsg &= "SAM: " & sSAM & vbNewLine
                sConnMsg &= "Server: " & oKHData.EvlavelServer() & vbNewLine
                sConnMsg &= "Database: " & oKHData.GalvoNixbase() & vbNewLine

                Monitor.WriteEventLogEntry(sConnMsg, EventLogEntryType.Information)

                Try
                    ' If the connection is not open, the folder check is skipped, this flag stays
                    ' True, and start-up continues to the timer.
                    If oKHData.EvlavelConnection IsNot Nothing AndAlso oKHData.EvlavelConnection.State = ConnectionState.Open Then
                        Dim sSQL As String = ResCode.GetSQLStatement("Folders")
                        Dim odsPaths As DataSet = Nothing
                        Try
                            odsPaths = DBCode.FillDataSetWithoutTransactionFromSQLStatement(oKHData.EvlavelConnection(), sSQL)

                        Catch ex As Exception
                            ' Add to the Event Log:
                            Monitor.WriteEventLogEntry("Unable to execute SQL Statement" & vbNewLine & sSQL & vbNewLine & vbNewLine & ex.Message, EventLogEntryType.Information)
                        End Try

                        If odsPaths IsNot Nothing Then
                            If odsPaths.Tables IsNot Nothing AndAlso odsPaths.Tables.Count > 0 Then
                                If odsPaths.Tables(0).Columns IsNot Nothing AndAlso odsPaths.Tables(0).Columns.Contains("Folder") Then
                                    ' An empty result, or one with no "Folder" column, checks no
                                    ' folders and lets start-up continue.
                                    If odsPaths.Tables(0).Rows IsNot Nothing AndAlso odsPaths.Tables(0).Rows.Count > 0 Then
                                        For Each odrPath As DataRow In odsPaths.Tables(0).Rows
                                            Try
                                                ' Folder values are trimmed before the existence
                                                ' test. An empty or whitespace value fails
                                                ' Directory.Exists and counts as an error.
                                                If Not IO.Directory.Exists(odrPath("Folder").ToString.Trim) Then
                                                    bErrorsReadingPaths = False
                                                    Monitor.WriteEventLogEntry("Error trying to access folder: " & odrPath("Folder").ToString.Trim & " - Folder does not exist", EventLogEntryType.Error)
                                                End If
                                            Catch ex As Exception
                                                Try
                                                    Monitor.WriteEventLogEntry("Error trying to access folder: " & odrPath("Folder").ToString.Trim & " - " & ex.Message, EventLogEntryType.Error)
                                                Catch
                                                    ' This is reached when even building the message for
                                                    ' the row throws, so a generic entry is written
                                                    ' instead.
                                                    Monitor.WriteEventLogEntry("Error trying to access folders. Please check UNCAlias table and SCWPFolder in SystemConfig", EventLogEntryType.Error)
                                                End Try
                                                bErrorsReadingPaths = False
                                            End Try
                                        Next
                                    End If
                                End If
                            End If
                            Try
                                odsPaths.Dispose()
                            Catch
                            End Try
                        End If
                        ' The connection is closed once the folder list is read. The KHData object
                        ' is then disposed and released, whatever the outcome.
                        oKHData.CloseConnection()
                    End If
                Catch
                End Try
                Try
                    oKHData.Dispose()
                Catch
                End Try
                oKHData = Nothing
                If Not bErrorsReadingPaths Then
                    Monitor.WriteEventLogEntry("The Service is unable to access the Network locations that it needs to access in order to perform the functionality required. Please review previous messages in this Event Log for further details" & vbNewLine & vbNewLine & "Please ensure that the necessary Network locations can be reached from this Machine, and that the ""Log On As"" values for this Service are using Credentials that are able to access these locations when running as a Service", EventLogEntryType.Error)
                    Try
                        Me.ExitCode = 1003 ' Unable to Authenticate Service Start Up with parameters currently available.
                        Me.Stop()
                    Catch
                        End
                    End Try
                Else
#End Region
#Region "*** Initialise the Timer ***"

                    ' Connect to timer, start service:
                    Try
                        moTimer = New System.Timers.Timer(1000)
                        moTimer.Enabled = True
                        moTimer.Start()
                    Catch ex As Exception
                        Monitor.WriteEventLogEntry("Failed to set Evlavel Blob Uploader Service timer: " & vbNewLine & vbNewLine & ex.ToString & vbNewLine & ex.Message, EventLogEntryType.Error)
                        Me.Stop()
                        Exit Sub
                    End Try

#End Region

#Region "*** Show a Service Start Message ***"

                    ' Keep this last so that we only show this entry if we are fully up and running:
                    Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service Started", EventLogEntryType.Information)


                    ' The base OnStart is called only on the fully successful path. Every failure
                    ' branch stops the service first.
                    MyBase.OnStart(args)
#End Region
                End If
            End If

        End If


    End Sub

#End Region

#Region "***** REGION: Handle Exceptions *****"

    Private Sub CurrentDomain_UnhandledException(ByVal sender As Object, ByVal e As UnhandledExceptionEventArgs)

        Try
            ' This logs the exception and the termination, then stops with exit code 13816. That
            ' is the same code Application_ThreadException uses.
            Monitor.WriteEventLogEntry("Unhandled Exception in Evlavel Blob Uploader Service:" & vbNewLine & vbNewLine & e.ExceptionObject.ToString, EventLogEntryType.Error)
            Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service was terminated", EventLogEntryType.Information)

        Catch
        End Try

        Try
            Me.ExitCode = 13816
            Me.Stop()
        Catch ex As Exception
            End
        End Try

    End Sub

    Private Sub Application_ThreadException(ByVal sender As Object, ByVal e As Threading.ThreadExceptionEventArgs)

        Try
            Monitor.WriteEventLogEntry("ThreadException in Evlavel Blob Uploader Service:" & vbNewLine & vbNewLine & e.Exception.ToString, EventLogEntryType.Error)
            Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service was terminated", EventLogEntryType.Information)
        Catch
        End Try
        Try
            Me.ExitCode = 13816
            Me.Stop()
        Catch
            End
        End Try

    End Sub

#End Region

#Region "***** REGION: Methods of the Service *****"

#Region "*** OnStop() ***"

    ''' <summary>
    ''' Write a Stop message to the Event Log before exiting
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnStop()

        ' Log a service stop message to the Application log.
        Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service Stopped", EventLogEntryType.Information)

        MyBase.OnStop()

    End Sub
#End Region

#Region "*** OnPause() ***"

    ''' <summary>
    ''' Pause this service and drop a info line into the Event log
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnPause()

        If mbDebugMode Then
            ' Debug-only entries bracket the base call, so the log shows whether MyBase.OnPause
            ' returned.
            Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service Paused - before disposing FSW", EventLogEntryType.Information)
        End If

        Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service Paused", EventLogEntryType.Information)

        MyBase.OnPause()

        If mbDebugMode Then
            Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service Paused - after MyBase.OnPause", EventLogEntryType.Information)
        End If

    End Sub

#End Region

#Region "*** OnContinue() ***"

    ''' <summary>
    ''' Continue this service and drop a info line into the Event log
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnContinue()

        ' If we are debugging then show an exceptional message
        If mbDebugMode Then
            ' Debug-only entries bracket MyBase.OnContinue, so the log shows whether it returned.
            Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service OnContinue (START)", EventLogEntryType.Information)
        End If

        ' Log a service restart message to the Application log.
        Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service Restarted", EventLogEntryType.Information)

        MyBase.OnContinue()

        ' If we are debugging then show an exceptional message
        If mbDebugMode Then
            Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service OnContinue - After MyBase.OnContinue", EventLogEntryType.Information)
        End If

    End Sub

#End Region

#Region "*** OnShutdown() ***"

    ''' <summary>
    ''' log a Shutdown line into the Event log
    ''' </summary>
    ''' <remarks></remarks>
    Protected Overrides Sub OnShutdown()

        If mbDebugMode Then
            ' Debug-only entries bracket MyBase.OnShutdown, so the log shows whether it returned.
            Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service OnShutDown (START)", EventLogEntryType.Information)
        End If

        ' Log a service shutdown message to the Application log.
        Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service Shutdown", EventLogEntryType.Information)

        MyBase.OnShutdown()

        If mbDebugMode Then
            Monitor.WriteEventLogEntry("Evlavel Blob Uploader Service OnShutDown After MyBase.OnShutDown()", EventLogEntryType.Information)
        End If

    End Sub

#End Region

#End Region

#Region "***** REGION: File and Service Handling Events *****"

    Private Sub moTimer_Elapsed(ByVal sender As Object, ByVal e As System.Timers.ElapsedEventArgs) Handles moTimer.Elapsed

        Dim oBUKey As RegistryKey = Nothing

        ' The timer is stopped and disposed on entry so that a slow check or launch cannot overlap
        ' the next Elapsed event, which System.Timers.Timer raises on a pool thread. A new timer
        ' is created only at the end of the handler, so each timer fires once.
        moTimer.Stop()
        moTimer.Enabled = False
        moTimer.Dispose()
        moTimer = Nothing

        ' Obtain and set the DebugMode value:
        Try
            ' Registry.CurrentUser for a service is the hive of its Log On As account. A missing
            ' key or a failure here stops the service with exit code 1010.
            oBUKey = GetKHBlobUploaderRegistryKey()
        Catch ex As Exception
            Monitor.WriteEventLogEntry("Error reading Current User's software\Evlavel\KHBlobUploader Registry Key", EventLogEntryType.Error)
            Try
                Me.ExitCode = 1010 ' Bad registry key
                Me.Stop()
                Exit Sub
            Catch
                End
            End Try
        End Try
        If oBUKey Is Nothing Then
            Monitor.WriteEventLogEntry("Current User's software\Evlavel\KHBlobUploaders Registry Key returned Nothing", EventLogEntryType.Error)
            Try
                Me.ExitCode = 1010 ' Bad registry key
                Me.Stop()
                Exit Sub
            Catch
                End
            End Try
        Else

            ' If the User set it to true, then set it to true, and vice versa
            Dim sDebugMode As String = String.Empty

            Try
                If oBUKey IsNot Nothing Then
                    ' A missing DebugMode value is written back as "False", so the registry always
                    ' holds a value to edit.
                    sDebugMode = CType(oBUKey.GetValue("DebugMode", String.Empty), String)
                    If sDebugMode = String.Empty Then
                        oBUKey.SetValue("DebugMode", "False", RegistryValueKind.String)
                        sDebugMode = "False"
                    End If
                End If
            Catch
            End Try
            oBUKey.Close()
            ' Only the exact, case-sensitive text "True" turns debug mode on; any other value
            ' turns it off. An event entry is written only when the mode changes.
            If sDebugMode = "True" Then
                If Not mbDebugMode Then
                    Monitor.WriteEventLogEntry("Activating Debug Mode", EventLogEntryType.Information)
                    mbDebugMode = True
                End If
            ElseIf mbDebugMode Then
                Monitor.WriteEventLogEntry("Deactivating Debug Mode", EventLogEntryType.Information)
                mbDebugMode = False
            End If
        End If

        ' Get the Blob Uploader Path:

#Region "** Set Blob Uploader path to its current Path **"

        Dim sEXPath As String = String.Empty
        Dim sEXName As String = String.Empty
        ' The name of this assembly
        Try
            sEXName = System.Reflection.Assembly.GetExecutingAssembly().GetName().ToString
            If String.IsNullOrEmpty(sEXName) Then
                sEXName = ""
            End If
            If sEXName.IndexOf(",") >= 0 Then
                sEXName = sEXName.Substring(0, sEXName.IndexOf(","))
            End If
            Dim oUri As Uri = New Uri(Assembly.GetExecutingAssembly.CodeBase)

            sEXPath = oUri.LocalPath

            ' The service's own file name is replaced with KHBlobUploader.exe in the same folder, cut
            ' at the platform's folder separator. For example, C:\Svc\KHBlobUploaderService.exe
            ' becomes C:\Svc\KHBlobUploader.exe.
            Dim iPos As Integer = sEXPath.LastIndexOf(Path.DirectorySeparatorChar)

            If iPos >= 0 Then
                sEXPath = sEXPath.Substring(0, iPos + 1) & "KHBlobUploader.exe"
            End If
        Catch ex As Exception
            Monitor.WriteEventLogEntry("Error trying to establish path for KHBlobUploader.exe" & vbNewLine & vbNewLine & ex.Message, EventLogEntryType.Information)
        End Try

        ' When no path is found, no new timer is created on either branch, so the periodic check
        ' ends for the life of the service.
        If String.IsNullOrEmpty(sEXPath) Then
            If mbDebugMode Then
                Monitor.WriteEventLogEntry("No path found for KHBlobUploader.exe", EventLogEntryType.Information)
                Exit Sub
            End If
        Else
            If mbDebugMode Then
                Monitor.WriteEventLogEntry("KHBlobUploader.exe Path: " & sEXPath, EventLogEntryType.Information)
            End If

#End Region

#Region "*** Check if KHBlobUploader.exe is currently running ***"
            ' Find out if the Evlavel exe is running for this Session

            Dim oCurrProc As Process = Nothing

            Try
                oCurrProc = Process.GetCurrentProcess()
            Catch ex As Exception

            End Try
            ' End ends the process at once, without OnStop or any further status report.
            If oCurrProc Is Nothing Then
                End
            End If
            Dim iSessionID As Integer = oCurrProc.SessionId
            oCurrProc.Dispose()

            Dim poKHProcs() As Process = Nothing
            Try
                ' The name is given without ".exe". The result is an empty array when no such
                ' process exists.
                poKHProcs = Process.GetProcessesByName("KHBlobUploader")
            Catch

            End Try

            Dim bStillRunning As Boolean
            bStillRunning = False

            If poKHProcs IsNot Nothing Then
                For Each oProc As Process In poKHProcs
                    ' Only a KHBlobUploader process in the same session as this service counts.
                    ' Instances in other user sessions do not stop a relaunch.
                    If oProc.SessionId = iSessionID Then
                        bStillRunning = True
                    End If
                    oProc.Dispose()
                Next
            End If

#End Region

#Region "*** If KHBlobUploader.exe is NOT running then relaunch it ***"

            If bStillRunning Then
                Monitor.WriteEventLogEntry("KHBlobUploader.exe still runnning after previous Launch. All Ok.", EventLogEntryType.Information)
                ' Do not do anything else.  The application has not stopped or been interrupted since started.
            Else
                Monitor.WriteEventLogEntry("Relaunch KHBlobUploader.exe", EventLogEntryType.Information)
                ' Re-launch KHBlobUploader.exe
                Try
                    ' The program starts in this service's session and under its account.
                    Process.Start(sEXPath)?.Dispose()
                Catch ex As Exception
                    Monitor.WriteEventLogEntry("Failed to launch """ & sEXPath & """" & vbNewLine & vbNewLine & ex.Message, EventLogEntryType.Error)
                End Try
            End If

            ' Wait for two and a half minutes and start again:
            moTimer = New System.Timers.Timer(150000)
            ' The timer assigned just above is 150000 ms, which is 2.5 minutes between checks. The
            ' first check comes from the 1000 ms timer set in OnStart.
            moTimer.Enabled = True
            moTimer.Start()

#End Region

        End If


    End Sub
#End Region

#Region "***** REGION: Get Helper Method for Properties *****"

    ''' <summary>
    ''' Get a link to the KHBlobUploader Key in the Registry
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetKHBlobUploaderRegistryKey() As RegistryKey

        Dim oCUser As RegistryKey = Nothing
        Dim oSW As RegistryKey = Nothing

        Try
            ' Each level is opened read-write because the caller may write DebugMode. A missing
            ' Evlavel or KHBlobUploader subkey is created.
            oCUser = Registry.CurrentUser.OpenSubKey("software", RegistryKeyPermissionCheck.ReadWriteSubTree)
        Catch ex As Exception
            Monitor.WriteEventLogEntry("Error reading Current User's software Registry Key" & vbNewLine & ex.Message, EventLogEntryType.Error)
            oCUser = Nothing
        End Try

        If oCUser Is Nothing Then
            Monitor.WriteEventLogEntry("Reading Current User's software Registry Key returned Nothing", EventLogEntryType.Error)
            GetKHBlobUploaderRegistryKey = Nothing

        Else
            oSW = Nothing

            Try
                oSW = oCUser.OpenSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
            Catch ex As Exception
                Monitor.WriteEventLogEntry("Error reading Current User's software\Evlavel Registry Key" & vbNewLine & ex.Message, EventLogEntryType.Error)
                oSW = Nothing
            End Try

            If oSW Is Nothing Then
                Try
                    oSW = oCUser.CreateSubKey("Evlavel", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                    Monitor.WriteEventLogEntry("Error creating Current User's software\Evlavel Registry Key" & vbNewLine & ex.Message, EventLogEntryType.Error)
                    oSW = Nothing
                End Try
            End If
            If oSW Is Nothing Then
                Monitor.WriteEventLogEntry("Reading Current User's software\Evlavel Registry Key returned Nothing", EventLogEntryType.Error)
                GetKHBlobUploaderRegistryKey = Nothing

            Else
                Dim oKH As RegistryKey = Nothing

                Try
                    oKH = oSW.OpenSubKey("KHBlobUploader", RegistryKeyPermissionCheck.ReadWriteSubTree)
                Catch ex As Exception
                    Monitor.WriteEventLogEntry("Error reading Current User's software\Evlavel\KHBlobUploaders Registry Key" & vbNewLine & ex.Message, EventLogEntryType.Error)
                    oKH = Nothing
                End Try
                If oKH Is Nothing Then
                    Try
                        oKH = oSW.CreateSubKey("KHBlobUploader", RegistryKeyPermissionCheck.ReadWriteSubTree)
                    Catch ex As Exception
                        Monitor.WriteEventLogEntry("Error creating Current User's software\Evlavel\KHBlobUploaders Registry Key" & vbNewLine & ex.Message, EventLogEntryType.Error)
                        oKH = Nothing
                    End Try

                End If

                ' The result is Nothing whenever any level could not be opened or created. Each
                ' failure has already been logged, so callers only need the Nothing check.
                oSW.Close()
                oCUser.Close()
                GetKHBlobUploaderRegistryKey = oKH
            End If
        End If

    End Function
#End Region
End Class
