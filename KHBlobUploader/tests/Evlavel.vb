Imports Microsoft.Win32

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' What KHData reads on a machine: a database made from db/schema.sql, the console's path in the
''' registry and a sam.ini beside it.
''' </summary>
Friend Module Evlavel
    Public Const PgPort As String = "5499"

    Public Function RepoRoot() As String
        Dim sDir As String = AppDomain.CurrentDomain.BaseDirectory
        While Not File.Exists(Path.Combine(sDir, "scripts", "services.sh"))
            sDir = Path.GetDirectoryName(sDir)
        End While
        Return sDir
    End Function

    ''' <summary>A new database with the program's schema, and a console whose sam.ini names it.</summary>
    Public Function InstallDatabaseAndConsole(ByVal sDatabase As String) As String
        Dim oStart As New ProcessStartInfo("bash", "scripts/services.sh createdb " & sDatabase) With {.WorkingDirectory = RepoRoot(), .UseShellExecute = False}
        Using oProcess As Process = Process.Start(oStart)
            oProcess.WaitForExit()
            Assert.Equal(0, oProcess.ExitCode)
        End Using
        Return InstallConsole("[database]" & vbLf & "server=127.0.0.1" & vbLf & "port=" & PgPort & vbLf & "database=" & sDatabase & vbLf & "WindowsLogon=1" & vbLf)
    End Function

    ''' <summary>A console folder with the given sam.ini, registered as the Evlavel console.</summary>
    Public Function InstallConsole(ByVal sSamIni As String) As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "evlavel-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        If sSamIni IsNot Nothing Then File.WriteAllText(Path.Combine(sFolder, "sam.ini"), sSamIni)
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Evlavel")
            oKey.SetValue("Console", Path.Combine(sFolder, "Evlavel.exe"))
        End Using
        Return sFolder
    End Function

    Public Sub RemoveConsole()
        Using oKey As RegistryKey = Registry.LocalMachine.CreateSubKey("SOFTWARE\Evlavel")
            oKey.DeleteValue("Console", False)
        End Using
    End Sub
End Module
