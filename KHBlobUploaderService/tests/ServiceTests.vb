Imports Microsoft.Win32

''' <summary>
''' The service started as the README starts it, under mono-service, on a database, registry and
''' folders that each test makes, read back from its local event log.
''' </summary>
Public Class ServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own temporary folder, named with a 32-digit hex GUID, so lock
    ''' files, event logs and shares from different tests never share a path.
    ''' </summary>
    Private ReadOnly sRun As String = Path.Combine(Path.GetTempPath(), "khservice-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly sShare As String = Path.Combine(sRun, "share")

    Public Sub New()
        Directory.CreateDirectory(sShare)
        Evlavel.InstallDatabaseAndConsole("kh_service_tests")
        ' The registry value persists under the current user between runs, so it is reset to False
        ' here; only the debug-mode test turns it on.
        SetDebugMode("False")
        Using oKHData As New KHData()
            ' Stores the share folder created above in SystemConfig, so the folder exists when the
            ' service looks for it.
            oKHData.RunSQLCommand("INSERT INTO dbo.SystemConfig (SCWPFolder) VALUES ('" & sShare & "')")
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' StopService does nothing if the service has already gone, so tests that waited for the
        ' service to stop still dispose cleanly.
        StopService()
        Evlavel.RemoveConsole()
    End Sub

    Private Shared Sub SetDebugMode(ByVal sValue As String)
        Using oKey As RegistryKey = Registry.CurrentUser.CreateSubKey("software\Evlavel\KHBlobUploader")
            oKey.SetValue("DebugMode", sValue)
        End Using
    End Sub

    Private ReadOnly Property LockFile As String
        Get
            Return Path.Combine(sRun, "service.lock")
        End Get
    End Property

    Private Sub StartService()
        Dim sFolder As String = AppDomain.CurrentDomain.BaseDirectory
        ' mono-service writes the host's process id to the -l lock file and runs from the -d
        ' folder, which here is the test output folder holding the service executable.
        Dim oStart As New ProcessStartInfo("mono-service", "-l:" & LockFile & " -d:" & sFolder & " " & Path.Combine(sFolder, "KHBlobUploaderService.exe")) With {.UseShellExecute = False}
        ' Lets Mono resolve paths regardless of case and backslash separators.
        oStart.EnvironmentVariables("MONO_IOMAP") = "all"
        ' Sends the service's event log to plain files under the run folder, which Entries reads
        ' back.
        oStart.EnvironmentVariables("MONO_EVENTLOG_TYPE") = "local:" & Path.Combine(sRun, "eventlog")
        Process.Start(oStart).WaitForExit()
    End Sub

    Private Function ServiceRunning() As Boolean
        If Not File.Exists(LockFile) Then Return False
        Try
            ' The lock file holds a process id; unreadable text or a process that no longer exists
            ' both count as not running.
            Return Not Process.GetProcessById(CInt(File.ReadAllText(LockFile).Trim())).HasExited
        Catch
            Return False
        End Try
    End Function

    Private Sub StopService()
        If Not ServiceRunning() Then Return
        ' kill sends SIGTERM by default, which mono-service turns into a service stop.
        Process.Start("kill", File.ReadAllText(LockFile).Trim()).WaitForExit()
        ' Polls every 200 ms for up to 30 seconds, then returns even if the process is still
        ' alive.
        Dim dtUntil As DateTime = DateTime.Now.AddSeconds(30)
        While ServiceRunning() AndAlso DateTime.Now < dtUntil
            Threading.Thread.Sleep(200)
        End While
    End Sub

    ''' <summary>The messages of the service's log, oldest first.</summary>
    Private Function Entries() As List(Of String)
        Dim oEntries As New List(Of String)
        Dim sLog As String = Path.Combine(sRun, "eventlog", "KHBlobUploaderServiceLog")
        If Not Directory.Exists(sLog) Then Return oEntries
        ' Each entry is a numbered file, so the files are sorted as integers; a string sort would
        ' put 10.log before 9.log.
        For Each sFile As String In Directory.GetFiles(sLog, "*.log").OrderBy(Function(f) CInt(Path.GetFileNameWithoutExtension(f)))
            Dim sText As String = File.ReadAllText(sFile)
            ' An entry that is still being written is read on the next look.
            If sText.IndexOf("ReplacementStrings:") < 0 Then Exit For
            ' Keeps only the text from ReplacementStrings onward, where the logged message sits.
            oEntries.Add(sText.Substring(sText.IndexOf("ReplacementStrings:")))
        Next
        Return oEntries
    End Function

    ''' <summary>Waits for an entry holding the text; the entries up to it.</summary>
    Private Function WaitForEntry(ByVal sText As String) As List(Of String)
        Dim dtUntil As DateTime = DateTime.Now.AddSeconds(60)
        Do
            Dim oEntries As List(Of String) = Entries()
            ' With a match at index 2, the first three entries are returned, so callers can check
            ' what came before it.
            Dim nIndex As Integer = oEntries.FindIndex(Function(e) e.Contains(sText))
            If nIndex >= 0 Then Return oEntries.GetRange(0, nIndex + 1)
            ' After 60 seconds without a match, the test fails and the message lists every entry
            ' seen.
            Assert.True(DateTime.Now < dtUntil, "No entry """ & sText & """ in:" & vbLf & String.Join(vbLf, oEntries))
            Threading.Thread.Sleep(250)
        Loop
    End Function

    ''' <summary>
    ''' The service stopped itself: OnStop wrote its entry. (mono-service, unlike Windows' service
    ''' control manager, keeps the host process until it is signalled.)
    ''' </summary>
    Private Sub WaitForStop()
        WaitForEntry("Evlavel Blob Uploader Service Stopped")
    End Sub

    <Fact>
    Public Sub StartsChecksTheFoldersRelaunchesTheUploaderAndStops()
        StartService()
        Dim oEntries As List(Of String) = WaitForEntry("Relaunch KHBlobUploader.exe")
        ' The starting message must be the very first entry, not just somewhere before the
        ' relaunch.
        Assert.Contains("Evlavel Blob Uploader Service Starting", oEntries(0))
        Assert.Contains(oEntries, Function(e) e.Contains("Connection to the Database succeeded") AndAlso e.Contains("Database: kh_service_tests"))
        Assert.Contains(oEntries, Function(e) e.Contains("Evlavel Blob Uploader Service Started"))
        StopService()
        WaitForStop()
    End Sub

    <Fact>
    Public Sub AFolderThatDoesNotExistStopsTheService()
        Using oKHData As New KHData()
            oKHData.RunSQLCommand("INSERT INTO dbo.UNCAlias (UNCAlias) VALUES ('" & sShare & "-missing')")
        End Using
        StartService()
        WaitForEntry("Error trying to access folder: " & sShare & "-missing - Folder does not exist")
        WaitForEntry("The Service is unable to access the Network locations")
        WaitForStop()
        ' Read again after the stop so the check covers the whole log.
        Assert.DoesNotContain(Entries(), Function(e) e.Contains("Service Started"))
    End Sub

    <Fact>
    Public Sub WithoutAConsoleItReportsWhereItLookedAndStops()
        Evlavel.RemoveConsole()
        StartService()
        Dim sEntry As String = WaitForEntry("Cannot locate Console").Last()
        Assert.Contains("3 - Cannot locate Console", sEntry)
        Assert.Contains("Console:  BLANK", sEntry)
        WaitForStop()
    End Sub

    <Fact>
    Public Sub DebugModeNamesTheUploaderBesideTheService()
        SetDebugMode("True")
        StartService()
        WaitForEntry("Activating Debug Mode")
        ' The uploader is expected in the same folder as the service executable.
        WaitForEntry("KHBlobUploader.exe Path: " & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "KHBlobUploader.exe"))
    End Sub
End Class
