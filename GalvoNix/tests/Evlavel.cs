using System;
using System.Diagnostics;
using System.IO;
using Microsoft.Win32;
using Xunit;

[assembly: CollectionBehavior(DisableTestParallelization = true)]

namespace GalvoNix.Tests
{
    /// <summary>
    /// What KHData reads on a machine: a database made from db/schema.sql, the console's path in
    /// the registry and a sam.ini beside it.
    /// </summary>
    internal static class Evlavel
    {
        public const string PgPort = "5499";

        public static string RepoRoot()
        {
            string sDir = AppDomain.CurrentDomain.BaseDirectory;
            while (!File.Exists(Path.Combine(sDir, "scripts", "services.sh"))) sDir = Path.GetDirectoryName(sDir);
            return sDir;
        }

        /// <summary>A new database with the program's schema.</summary>
        public static void CreateDatabase(string sName)
        {
            var oStart = new ProcessStartInfo("bash", "scripts/services.sh createdb " + sName) { WorkingDirectory = RepoRoot(), UseShellExecute = false };
            using (Process oProcess = Process.Start(oStart))
            {
                oProcess.WaitForExit();
                Assert.Equal(0, oProcess.ExitCode);
            }
            using (var oConn = new System.Data.OleDb.OleDbConnection("Server=127.0.0.1," + PgPort + ";Database=postgres;Trusted_Connection=Yes"))
            {
                oConn.Open();
                new System.Data.OleDb.OleDbCommand("DO $$BEGIN IF NOT EXISTS (SELECT 1 FROM pg_roles WHERE rolname = 'khuser') THEN CREATE ROLE khuser LOGIN SUPERUSER; END IF; END$$", oConn).ExecuteNonQuery();
            }
        }

        /// <summary>A console folder with the given sam.ini, registered as the Evlavel console.</summary>
        public static string InstallConsole(string sSamIni)
        {
            string sFolder = Path.Combine(Path.GetTempPath(), "evlavel-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(sFolder);
            if (sSamIni != null) File.WriteAllText(Path.Combine(sFolder, "sam.ini"), sSamIni);
            using (RegistryKey oKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Evlavel"))
            {
                oKey.SetValue("Console", Path.Combine(sFolder, "Evlavel.exe"));
            }
            return sFolder;
        }

        public static void RemoveConsole()
        {
            using (RegistryKey oKey = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\Evlavel"))
            {
                oKey.DeleteValue("Console", false);
            }
        }

        public static string SamIni(string sDatabase, string sUser = "khuser", string sServer = "127.0.0.1", string sPort = PgPort)
        {
            return "[DATABASE]\nServer = " + sServer + "\nDatabase=" + sDatabase + "\nPort=" + sPort +
                   "\nevlavel=" + KDEncryption.Encrypt(sUser) + "\nTDF=" + KDEncryption.Encrypt("secret") + "\n";
        }
    }
}
