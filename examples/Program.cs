// The three libraries as a caller uses them: KHData reads the documents, AzureFunctions uploads
// one and finds it, NetworkSecurity checks it out and undoes the checkout. scripts/example.sh sets
// up the database, the console's sam.ini and the stand-ins, then runs it with the checkout root.
using System;
using System.IO;
using GalvoNix;
using KHAzureFunctions;
using KHNetworkSecurity;

internal static class Program
{
    /// <summary>
    /// Main returns 1 when the database reports an error or holds no documents, and 0 after the
    /// checkout round trip. Azure results are only printed, so a failed upload does not stop it.
    /// </summary>
    private static int Main(string[] args)
    {
        int nTrackReference = 0;
        string sFile = null;
        using (KHData oData = new KHData())
        {
            if (oData.KHErrorCode() > 0)
            {
                Console.WriteLine("KHData: " + oData.KHErrorCode() + " - " + oData.KHError());
                return 1;
            }
            Console.WriteLine("Database " + oData.GalvoNixbase() + " on " + oData.EvlavelServer());
            if (oData.GetSQLTable("SELECT TrackReference, MatterUniqueID, FilePath FROM dbo.Documents ORDER BY TrackReference") && oData.ReadFirst())
            {
                // The first row, the lowest track reference, is the document that the rest of Main
                // uploads and checks out. The do-while then prints every row, starting with that
                // one.
                nTrackReference = int.Parse(oData.RowItemString("TrackReference").ToString());
                sFile = oData.RowItemString("FilePath").ToString();
                do
                {
                    Console.WriteLine("  document " + oData.RowItemString("TrackReference") + " of matter " + oData.RowItemString("MatterUniqueID") + ": " + oData.RowItemString("FilePath"));
                } while ((bool)oData.ReadNext());
            }
        }
        if (sFile == null) return 1;

        AzureFunctions.AccountName = "devstoreaccount1";
        AzureFunctions.AccountKey = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw==";
        // The blob goes under folder 10 whatever the row's matter is; for example, track reference
        // 1 with a.docx gives 10\1.docx.
        string sBlob = "10\\" + nTrackReference + Path.GetExtension(sFile);
        Console.WriteLine("Container examples: " + AzureFunctions.GetOrCreateAzureContainer("examples").ErrorCode);
        Console.WriteLine("Upload " + sBlob + ": " + AzureFunctions.UploadDocumentToAzure(sFile, sBlob, "examples").ErrorCode);
        Console.WriteLine("Exists " + sBlob + ": " + AzureFunctions.DocumentExistsInAzure(sBlob, "examples").ErrorCode);

        // args[0] is read without a check, so running with no argument throws before any checkout.
        NetworkSecurity.LocalPath = args[0];
        NetworkSecurity.UseCheckoutFunctionality = true;
        NetworkSecurity.ClientDocumentsSecurityUser = "cduser";
        NetworkSecurity.LogHandledErrorEvent += ex => Console.WriteLine("NetworkSecurity: " + ex.Message);
        int nCheckoutTrackReference = 0, nVersion = 0;
        // The checkout fills its own ref variables; the undo below uses the track reference read
        // from the database.
        Console.WriteLine("Checked out to: " + NetworkSecurity.FileCheckout(sFile, null, "UH", ref nCheckoutTrackReference, ref nVersion));
        NetworkSecurity.UndoCheckoutByTrackReference(nTrackReference, "UH");
        Console.WriteLine("Checkout undone");
        return 0;
    }
}
