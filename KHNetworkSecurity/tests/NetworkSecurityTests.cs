/*
 * Drives NetworkSecurity end to end against a real database, temporary files and Azurite, checking
 * both what each call returns and what it records. xUnit makes a new instance for every test, so
 * the constructor builds a fresh temporary tree each time. It also creates the database with its
 * console settings and inserts one document with a stored version, one folder and two handlers.
 * NetworkSecurity's settings and events are static, so the constructor resets LocalPath,
 * UseCheckoutFunctionality and ClientDocumentsSecurityUser. Each test that subscribes to an event
 * removes its handler in a finally block.
 */
using System;
using System.IO;
using GalvoNix;
using GalvoNix.Tests;
using KHAzureFunctions;
using KHBlobUploader;
using KHNetworkSecurity;
using Xunit;

namespace KHNetworkSecurity.Tests
{
    /// <summary>
    /// NetworkSecurity as a caller uses it: settings handed in, events handled, on a database
    /// with one document (two versions) and a folder, files in a share, and Azurite.
    /// </summary>
    public class NetworkSecurityTests : IDisposable
    {
        private const string Database = "kh_security_tests";
        /// <summary>
        /// A GUID in the folder name gives each test instance its own root, so files written by one
        /// test do not meet another's.
        /// </summary>
        private readonly string msRoot = Path.Combine(Path.GetTempPath(), "khsecurity-" + Guid.NewGuid().ToString("N"));
        private readonly string msFile;
        private readonly string msVersionFile;

        public NetworkSecurityTests()
        {
            msFile = Path.Combine(msRoot, "share", "a.docx");
            msVersionFile = Path.Combine(msRoot, "share", "versions", "a_1.docx");
            Directory.CreateDirectory(Path.GetDirectoryName(msVersionFile));
            File.WriteAllText(msFile, "current");
            File.WriteAllText(msVersionFile, "version 1");
            // A fixed past timestamp lets the checkout test tell whether the local copy keeps the
            // share file's write time rather than getting the time of copying.
            File.SetLastWriteTime(msFile, new DateTime(2024, 3, 4, 5, 6, 7));
            Evlavel.CreateDatabase(Database);
            Evlavel.InstallConsole(Evlavel.SamIni(Database));
            using (KHData oData = new KHData())
            {
                // Document 1 is a file at current version 2, whose version 1 is stored in
                // a_1.docx; document 2 is the share folder itself. Both belong to matter 10, which
                // the blob test expects as the first part of the blob names. The handler codes map
                // to the display names that the events report.
                oData.RunSQLCommand("INSERT INTO dbo.Documents (TrackReference, MatterUniqueID, FilePath, Type, CurrentVersion) VALUES (1, 10, '" + msFile + "', 'doc', 2), (2, 10, '" + Path.Combine(msRoot, "share") + "', 'fol', 1);" +
                                    "INSERT INTO dbo.DocumentVersions VALUES (1, 1, '" + msVersionFile + "');" +
                                    "INSERT INTO dbo.Handlers VALUES ('UH', 'Una Handler'), ('OH', 'Otto Handler')");
            }
            // Checkouts go under local inside the test root; an empty security user is the case in
            // which the tests expect files back unchanged.
            NetworkSecurity.LocalPath = Path.Combine(msRoot, "local");
            NetworkSecurity.UseCheckoutFunctionality = true;
            NetworkSecurity.ClientDocumentsSecurityUser = "";
        }

        public void Dispose()
        {
            // Runs after every test, whether it passed or failed, because xUnit disposes each test
            // class instance.
            Evlavel.RemoveConsole();
        }

        [Fact]
        public void AFileOutsideNetworkSecurityIsItselfWithItsTrackReference()
        {
            // With no security user, the checkout hands back the share path itself, yet still
            // fills both ref values from document 1's row: track reference 1 and current version
            // 2.
            int nTrackReference = 0, nVersion = 0;
            Assert.Equal(msFile, NetworkSecurity.FileCheckout(msFile, null, "UH", ref nTrackReference, ref nVersion));
            Assert.Equal(1, nTrackReference);
            Assert.Equal(2, nVersion);
        }

        [Fact]
        public void ACheckoutIsALocalCopyHeldByItsHandlerUntilUndone()
        {
            // Naming a security user is what turns FileCheckout into a real checkout in these
            // tests: the result is a copy under LocalPath's Checkout folder, recorded in the
            // Checkouts row for track reference 1.
            NetworkSecurity.ClientDocumentsSecurityUser = "cduser";
            int nTrackReference = 0, nVersion = 0;
            string sLocal = NetworkSecurity.FileCheckout(msFile, null, "UH", ref nTrackReference, ref nVersion);
            Assert.StartsWith(Path.Combine(msRoot, "local", "Checkout"), sLocal);
            Assert.Equal("current", File.ReadAllText(sLocal));
            Assert.Equal(File.GetLastWriteTime(msFile), File.GetLastWriteTime(sLocal));
            Assert.Equal(sLocal, CheckoutColumn("LocalPath"));

            string sHeldBy = null, sNavigatedTo = null;
            // The handlers only record what the events pass in; nResult is not changed.
            NetworkSecurity.DocumentAlreadyCheckedOutEventHandler oHeld = (object oOwner, string sFile, string sHandlerName, DateTime dtAt, ref int nResult) => sHeldBy = sHandlerName;
            NetworkSecurity.NavigateToOpenDocumentEventHandler oNavigate = (sPath, oOwner) => sNavigatedTo = sPath;
            NetworkSecurity.DocumentAlreadyCheckedOutEvent += oHeld;
            NetworkSecurity.NavigateToOpenDocumentEvent += oNavigate;
            try
            {
                // A second handler is refused with an empty result, and the event names the holder
                // by its display name from dbo.Handlers, not by its code. When the holder asks
                // again it is also refused, but the navigate event points it at its existing local
                // copy.
                Assert.Equal("", NetworkSecurity.FileCheckout(msFile, null, "OH", ref nTrackReference, ref nVersion));
                Assert.Equal("Una Handler", sHeldBy);
                Assert.Equal("", NetworkSecurity.FileCheckout(msFile, null, "UH", ref nTrackReference, ref nVersion));
                Assert.Equal(sLocal, sNavigatedTo);
            }
            finally
            {
                // The events are static, so handlers left attached would fire again in later
                // tests.
                NetworkSecurity.DocumentAlreadyCheckedOutEvent -= oHeld;
                NetworkSecurity.NavigateToOpenDocumentEvent -= oNavigate;
            }

            // Undo takes the track reference and the holder's code, not the file path.
            NetworkSecurity.UndoCheckoutByTrackReference(1, "UH");
            Assert.Equal("", CheckoutColumn("Handler"));

            // A local path too long to be recorded leaves no checkout behind.
            NetworkSecurity.LocalPath = Path.Combine(msRoot, new string('l', 200), new string('l', 200), new string('l', 200));
            // Three 200-character segments add over 600 characters to the path. The undo above
            // already emptied Handler, so this check shows that the failed checkout wrote no
            // holder back.
            Assert.Equal("", NetworkSecurity.FileCheckout(msFile, null, "UH", ref nTrackReference, ref nVersion));
            Assert.Equal("", CheckoutColumn("Handler"));
        }

        /// <summary>
        /// Reads the named column of the checkout for track reference 1 as text, which the checkout
        /// test compares with paths and with an empty string.
        /// </summary>
        private static string CheckoutColumn(string sColumn)
        {
            using (KHData oData = new KHData())
            {
                oData.GetSQLTable("SELECT * FROM dbo.Checkouts WHERE TrackReference = 1");
                return oData.RowItemString(sColumn).ToString();
            }
        }

        [Fact]
        public void WithBlobStorageADocumentIsOpenedFromItsBlob()
        {
            // Points AzureFunctions at the local emulator account and creates both containers
            // before blob storage is turned on. The test checks afterwards that each open left a
            // blob of the file in its container.
            AzureFunctions.AccountName = "devstoreaccount1";
            AzureFunctions.AccountKey = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==";
            AzureFunctions.GetOrCreateAzureContainer(Globals.AzureBlobStorageClientFolder);
            AzureFunctions.GetOrCreateAzureContainer(Globals.AzureBlobStorageClientVersionsFolder);
            Globals.UseAzureBlobStorage = true;
            string sTarget = Path.Combine(msRoot, "open");
            Directory.CreateDirectory(sTarget);

            // Given a folder as target, the file keeps its own name a.docx inside it. The blob is
            // named from matter and track reference plus the file's extension: 10\1.docx.
            Assert.Equal(Path.Combine(sTarget, "a.docx"), NetworkSecurity.FileGetForOpen(1, 2, sTarget));
            Assert.Equal("current", File.ReadAllText(Path.Combine(sTarget, "a.docx")));
            Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.DocumentExistsInAzure("10\\1.docx", "clientdocuments").ErrorCode);

            // Version 1 with target old.tmp gives old.docx: the target's name is kept but its
            // extension becomes the document's. The content comes from the version file, and the
            // blob name gains _V and the version number: 10\1_V1.docx.
            Assert.Equal(Path.Combine(sTarget, "old.docx"), NetworkSecurity.FileGetForOpen(1, 1, Path.Combine(sTarget, "old.tmp")));
            Assert.Equal("version 1", File.ReadAllText(Path.Combine(sTarget, "old.docx")));
            Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.DocumentExistsInAzure("10\\1_V1.docx", "clientdocumentversions").ErrorCode);

            // A document of type fol comes back as its recorded folder path.
            Assert.Equal(Path.Combine(msRoot, "share"), NetworkSecurity.FileGetForOpen(2, 1, sTarget));

            Globals.UseAzureBlobStorage = false;
            // With blob storage off, the current version is answered with its share path.
            Assert.Equal(msFile, NetworkSecurity.FileGetForOpen(1, 2, sTarget));
        }

        [Fact]
        public void FileGetLocalAnswersForMissingPlainAndSecuredFiles()
        {
            // A path that does not exist gives null, while an existing file with no security user
            // gives its own path.
            Assert.Null(NetworkSecurity.FileGetLocal(msFile + ".missing", null, "UH"));
            Assert.Equal(msFile, NetworkSecurity.FileGetLocal(msFile, null, "UH"));

            // Under Mono the secured copy ends at FileInfo.SetAccessControl.
            NetworkSecurity.ClientDocumentsSecurityUser = "cduser";
            string sFailedCopy = null;
            NetworkSecurity.CannotCheckoutDocumentLocalCopyFailEventHandler oFailed = (object oOwner, string sFile, string sMessage, ref int nResult) => sFailedCopy = sFile;
            NetworkSecurity.CannotCheckoutDocumentLocalCopyFailEvent += oFailed;
            try
            {
                // When the secured copy fails, the result is an empty string, not null, and the
                // fail event receives the file being copied.
                Assert.Equal("", NetworkSecurity.FileGetLocal(msFile, null, "UH"));
                Assert.EndsWith("a.docx", sFailedCopy);
            }
            finally
            {
                NetworkSecurity.CannotCheckoutDocumentLocalCopyFailEvent -= oFailed;
            }
        }
    }
}
