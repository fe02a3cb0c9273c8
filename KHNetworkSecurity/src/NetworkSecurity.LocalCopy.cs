/*
 * Makes local working copies of documents, finds the path a tracked document should be opened
 * from, and undoes a checkout. FileGetLocal copies a file that uses network security into a new
 * timestamped subfolder of LocalPath and copies the source's timestamps onto it. It then restricts
 * that folder and, under the client-documents security account, grants the current Windows user
 * full control of the copy. FileGetForOpen reads a document's path, blob name and type through a
 * stored procedure and tries to download it from Azure blob storage into the target. If that fails
 * it uploads the file and downloads it again, and as a last resort it falls back to the
 * single-argument FileGetLocal. UndoCheckoutByTrackReference runs the undo-checkout procedure for
 * a track reference and handler.
 */
using System;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Security.AccessControl;
using System.Security.Principal;
using System.Security.Permissions;
using System.Windows.Forms;
using Microsoft.VisualBasic.CompilerServices;
using KHAzureFunctions;

namespace KHNetworkSecurity
{
    public partial class NetworkSecurity
    {
        #region Checkout

        /// <summary>
        /// There are three kinds of result. A missing source gives null, and a file that does not
        /// use network security gives its own path back. Any later failure gives an empty string
        /// after the matching CannotCheckoutDocument event is raised with the owner window, the
        /// path involved and a message. Only a complete copy returns the new local path.
        /// </summary>
        public static string FileGetLocal(string sFile, object oOwnerWindow, string sCurrentHandler)
        {
            // The user's identity name is read before impersonation begins.
            // Under impersonation, WindowsIdentity.GetCurrent would return the impersonated
            // account, and the grant at the end would go to the wrong user.
            string sUserName = null;
            try
            {
                sUserName = WindowsIdentity.GetCurrent().Name;
            }
            catch (Exception)
            {
                sUserName = string.Empty;
            }
            try
            {
                // Null here lets callers tell "no such file" apart from the empty string that
                // marks a failed checkout.
                if (!FileExists(sFile))
                {
                    return null;
                }
                if (!FileUsesNetworkSecurity(sFile))
                {
                    return sFile;
                }
            }
            catch (Exception ex)
            {
                LogHandledErrorEvent?.Invoke(ex);
                return string.Empty;
            }
            // LocalPath is the base checkout folder shared by every checkout, and it is created on
            // first use.
            string sLocalPath = LocalPath;
            try
            {
                if (!DirectoryExists(sLocalPath))
                {
                    DirectoryCreate(sLocalPath);
                }
            }
            catch (Exception ex)
            {
                LogDebugErrorEvent?.Invoke(ex, "Globals.CheckoutDocument", "Create Checkout Folder");
                int nResult = 0;
                CannotCheckoutDocumentCreateFolderEvent?.Invoke(oOwnerWindow, sLocalPath, ex.Message, ref nResult);
                return string.Empty;
            }
            // This second check covers a DirectoryCreate call that returned without throwing but
            // left no folder. The handler then gets a fixed message instead of exception text.
            if (!DirectoryExists(sLocalPath))
            {
                int nResult = 0;
                CannotCheckoutDocumentCreateFolderEvent?.Invoke(oOwnerWindow, sLocalPath, "Folder was not created. No errors were reported", ref nResult);
                return string.Empty;
            }
            // Access is set on each folder just after it is confirmed to exist: first the base
            // folder, then the per-copy subfolder.
            DirectorySetAccessToCDUser(sLocalPath);
            ImpersonationClass impersonationClass = null;
            // Each checkout gets its own subfolder named "Local" plus the current tick count, such
            // as Local followed by eighteen digits. Two checkouts of the same file name therefore
            // land in different folders unless they happen within the same tick.
            sLocalPath = Path.Combine(sLocalPath, "Local" + DateTime.Now.Ticks.ToString());
            try
            {
                if (!DirectoryExists(sLocalPath))
                {
                    DirectoryCreate(sLocalPath);
                }
            }
            catch (Exception ex)
            {
                LogDebugErrorEvent?.Invoke(ex, "Globals.CheckoutDocument", "Create Checkout Folder");
                int nResult = 0;
                CannotCheckoutDocumentCreateFolderEvent?.Invoke(oOwnerWindow, sLocalPath, ex.Message, ref nResult);
                return string.Empty;
            }
            if (!DirectoryExists(sLocalPath))
            {
                int nResult = 0;
                CannotCheckoutDocumentCreateFolderEvent?.Invoke(oOwnerWindow, sLocalPath, "Folder was not created. No errors were reported", ref nResult);
                return string.Empty;
            }
            DirectorySetAccessToCDUser(sLocalPath);
            // The copy keeps the source's file name. A source ending in Letter.docx becomes
            // <LocalPath>\Local<ticks>\Letter.docx.
            sLocalPath = Path.Combine(sLocalPath, Path.GetFileName(sFile));
            try
            {
                FileCopy(sFile, false, sLocalPath, false, false);
                // Each timestamp is read and written in its own try, so one failure does not stop
                // the others. A read that fails leaves default(DateTime), which is still passed to
                // the matching setter, and any setter error is ignored.
                DateTime creationTime = new DateTime();
                DateTime lastAccessTime = new DateTime();
                DateTime lastWriteTime = new DateTime();
                try
                {
                    creationTime = FileGetCreationTime(sFile);
                }
                catch (Exception)
                {
                }
                try
                {
                    lastAccessTime = FileGetLastAccessTime(sFile);
                }
                catch (Exception)
                {
                }
                try
                {
                    lastWriteTime = FileGetLastWriteTime(sFile);
                }
                catch (Exception)
                {
                }
                try
                {
                    FileSetCreationTime(sLocalPath, creationTime);
                }
                catch (Exception)
                {
                }
                try
                {
                    FileSetLastAccessTime(sLocalPath, lastAccessTime);
                }
                catch (Exception)
                {
                }
                try
                {
                    FileSetLastWriteTime(sLocalPath, lastWriteTime);
                }
                catch (Exception)
                {
                }
                // The order matters here. The folder is restricted only after the copy and its
                // timestamps are done, and the user's grant on the file is added only after the
                // restriction.
                DirectoryRestrictAccessToCDUser(Path.GetDirectoryName(sLocalPath));
                impersonationClass = new ImpersonationClass("");
                try
                {
                    // If impersonation fails, the exception is swallowed and the ACL work below
                    // runs under the caller's own identity.
                    impersonationClass.StartImpersonation(NetworkSecurity.ClientDocumentsSecurityUser, NetworkSecurity.ClientDocumentsSecurityDomain, NetworkSecurity.ClientDocumentsSecurityPassword);
                }
                catch (Exception)
                {
                }
                FileInfo fileInfo = null;
                FileSecurity fileSecurity = null;
                fileInfo = new FileInfo(sLocalPath);
                try
                {
                    // If the file's current ACL cannot be read, a new empty FileSecurity is used
                    // so the user's rule can still be added.
                    fileSecurity = fileInfo.GetAccessControl();
                }
                catch (Exception)
                {
                }
                if (fileSecurity == null)
                {
                    fileSecurity = new FileSecurity();
                }
                // sUserName was captured before impersonation began. If reading it failed it is
                // empty, and building the rule from an empty account name throws. The catch below
                // then disposes the impersonation, raises the local-copy-fail event and returns an
                // empty string.
                fileSecurity.AddAccessRule(new FileSystemAccessRule(sUserName, FileSystemRights.FullControl, AccessControlType.Allow));
                // Unlike most steps here, writing the ACL is not wrapped in its own try. A failure
                // goes to the outer catch and fails the whole checkout.
                fileInfo.SetAccessControl(fileSecurity);
                try
                {
                    // Disposing ends the impersonation, so the existence check below runs as the
                    // caller.
                    impersonationClass.Dispose();
                }
                catch (Exception)
                {
                }
            }
            catch (Exception ex)
            {
                // An ACL failure after impersonation began must not leave the thread impersonating.
                impersonationClass?.Dispose();
                LogDebugErrorEvent?.Invoke(ex, "Globals.CheckoutDocument", "Copy Local");
                int nResult = 0;
                CannotCheckoutDocumentLocalCopyFailEvent?.Invoke(oOwnerWindow, sLocalPath, ex.Message, ref nResult);
                return string.Empty;
            }
            // This catches a copy that reported no error but left no file at the destination.
            if (!FileExists(sLocalPath))
            {
                int nResult = 0;
                CannotCheckoutDocumentLocalCopyFailEvent?.Invoke(oOwnerWindow, sLocalPath, "No local copy created, no error reported.", ref nResult);
                return string.Empty;
            }
            return sLocalPath;
        }

        /// <summary>
        /// Returns a path to open for the given track reference and version, or an empty string
        /// when nothing usable is found. A track reference of 0 returns at once without touching
        /// the database.
        /// </summary>
        public static string FileGetForOpen(int nSourceTrackReference, int nSourceVersion, string sTarget)
        {
            if (nSourceTrackReference == 0)
            {
                return string.Empty;
            }
            string sBlobName = String.Empty;
            string sFilePath = String.Empty;
            string sType = String.Empty;
            // OleDb binds procedure parameters by position, so TrackReference must stay ahead of
            // Version.
            OleDbParameter[] param = new OleDbParameter[2]
            {
                new OleDbParameter("TrackReference", OleDbType.Integer)
                {
                    Value = nSourceTrackReference
                },
                new OleDbParameter("Version", OleDbType.Integer)
                {
                    Value = nSourceVersion
                }
            };

            // This is set when the row says the requested version is not the current one, and it
            // selects the versions container for every Azure call below.
            bool isVersion = false;
            GalvoNix.KHData kHData = null;
            try
            {
                // If GetKHD throws or returns null, the method ends with an empty string and
                // nothing is logged.
                kHData = GetKHD();
            }
            catch (Exception)
            {
            }
            if (kHData == null)
            {
                return string.Empty;
            }
            DataSet dataSet = null;
            try
            {
                // A failed query leaves dataSet null. With no row read, sType and sFilePath stay
                // empty, both Azure branches and the type checks are skipped, and the result comes
                // from FileGetLocal on an empty path.
                dataSet = kHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", param, false);
            }
            catch (Exception)
            {
            }
            if (dataSet != null)
            {
                // Only the first row of the first table is used.
                if (dataSet.Tables != null && dataSet.Tables.Count > 0 && dataSet.Tables[0].Rows != null && dataSet.Tables[0].Rows.Count > 0)
                {
                    DataRow dataRow = dataSet.Tables[0].Rows[0];
                    sFilePath = dataRow["FilePath"].ToString().Trim();
                    // The blob name is the matter ID and track reference joined by a backslash,
                    // plus the extension of FilePath. For matter M1, track 42 and a .docx path,
                    // the current version gives M1\42.docx. Version 3 gives M1\42_V3.docx.
                    sBlobName = dataRow["MatterUniqueID"].ToString().Trim() + "\\" + dataRow["TrackReference"].ToString().Trim();
                    // The type is lower-cased before the comparisons with "fol", which marks an
                    // entry whose FilePath is a folder rather than a file.
                    sType = dataRow["Type"].ToString().Trim().ToLower();
                    if (Conversions.ToBoolean(dataRow["IsCurrent"]))
                    {
                        sBlobName += Path.GetExtension(sFilePath);
                    }
                    else
                    {
                        sBlobName = sBlobName + "_V" + dataRow["RetrievedVersion"].ToString().Trim() + Path.GetExtension(sFilePath);
                        isVersion = true;
                    }
                    dataRow = null;
                }
                try
                {
                    dataSet.Dispose();
                }
                catch (Exception)
                {
                }
                dataSet = null;
            }
            try
            {
                // The data object is released here, before any blob transfer, so no database
                // connection stays open during downloads.
                kHData.Dispose();
            }
            catch (Exception)
            {
            }
            kHData = null;

            // The first Azure attempt is only a download, and only for non-folder entries while
            // blob storage is turned on. If it fails, control falls through to the disk checks and
            // the upload path below.
            if (!string.IsNullOrEmpty(sType) && sType != "fol" && Globals.UseAzureBlobStorage)
            {
                if (string.IsNullOrEmpty(sBlobName))
                {
                    if (FileExists(sFilePath))
                    {
                        return sFilePath;
                    }

                    return string.Empty;
                }
                // sTarget can be read in two ways. If it is an existing folder, the file is saved
                // inside it under the source's file name. Otherwise it is treated as a file path
                // whose name is kept but whose extension is replaced by the source's, so
                // Temp\Open1.tmp with a Letter.docx source yields Temp\Open1.docx.
                bool bTargetIsFolder = false;
                try
                {
                    // If the folder test throws, sTarget is treated as a file path.
                    if (Directory.Exists(sTarget))
                    {
                        bTargetIsFolder = true;
                    }
                }
                catch (Exception)
                {
                }
                if (!bTargetIsFolder)
                {
                    // A non-current version is fetched from the versions container, and a current
                    // one from the main client container. An ErrorCode of 0 is the only result
                    // taken as success.
                    if (isVersion)
                    {
                        if (AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlobName, Globals.AzureBlobStorageClientVersionsFolder, Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(sFilePath)).ErrorCode == 0)
                        {
                            return Path.Combine(Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(sFilePath));
                        }
                    }
                    else
                    {
                        if (AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlobName, Globals.AzureBlobStorageClientFolder, Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(sFilePath)).ErrorCode == 0)
                        {
                            return Path.Combine(Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(sFilePath));
                        }
                    }
                }
                else if (isVersion)
                {
                    if (AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlobName, Globals.AzureBlobStorageClientVersionsFolder, sTarget, Path.GetFileName(sFilePath)).ErrorCode == 0)
                    {
                        return Path.Combine(sTarget, Path.GetFileName(sFilePath));
                    }
                }
                else
                {
                    if (AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlobName, Globals.AzureBlobStorageClientFolder, sTarget, Path.GetFileName(sFilePath)).ErrorCode == 0)
                    {
                        return Path.Combine(sTarget, Path.GetFileName(sFilePath));
                    }
                }
            }
            // This is reached when the download was skipped or failed. A file entry whose path is
            // missing gives an empty string, and a folder entry returns its path only if that
            // folder exists.
            if (!string.IsNullOrEmpty(sType))
            {
                if (sType != "fol")
                {
                    if (!FileExists(sFilePath))
                    {
                        return string.Empty;
                    }
                }
                else
                {
                    if (DirectoryExists(sFilePath))
                    {
                        return sFilePath;
                    }

                    return string.Empty;
                }
            }
            // Once the file is known to exist on disk, it is uploaded to the same blob name and
            // container that the download used. The download into sTarget is then retried. Any
            // exception in this block is swallowed, and the method falls back to a local copy.
            if (Globals.UseAzureBlobStorage)
            {
                try
                {
                    if (!string.IsNullOrEmpty(sType) && sType != "fol")
                    {
                        AzureResult azureResult;
                        if (isVersion)
                        {
                            azureResult = AzureFunctions.UploadDocumentToAzure(sFilePath, sBlobName, Globals.AzureBlobStorageClientVersionsFolder);
                        }
                        else
                        {
                            azureResult = AzureFunctions.UploadDocumentToAzure(sFilePath, sBlobName, Globals.AzureBlobStorageClientFolder);
                        }
                        // The retry happens only after a successful upload. A failed upload goes
                        // straight to the local-copy fallback.
                        if (azureResult.ErrorCode == 0)
                        {
                            bool bTargetIsFolder = false;
                            try
                            {
                                if (Directory.Exists(sTarget))
                                {
                                    bTargetIsFolder = true;
                                }
                            }
                            catch (Exception)
                            {
                            }
                            if (!bTargetIsFolder)
                            {
                                if (isVersion)
                                {
                                    azureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlobName, Globals.AzureBlobStorageClientVersionsFolder, Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(sFilePath));
                                    if (azureResult.ErrorCode == 0)
                                    {
                                        return Path.Combine(Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(sFilePath));
                                    }
                                }
                                else
                                {
                                    azureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlobName, Globals.AzureBlobStorageClientFolder, Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(sFilePath));
                                    if (azureResult.ErrorCode == 0)
                                    {
                                        return Path.Combine(Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(sFilePath));
                                    }
                                }
                            }
                            else
                            {
                                if (isVersion)
                                {
                                    azureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlobName, Globals.AzureBlobStorageClientVersionsFolder, sTarget, Path.GetFileName(sFilePath));
                                    if (azureResult.ErrorCode == 0)
                                    {
                                        return Path.Combine(sTarget, Path.GetFileName(sFilePath));
                                    }
                                }
                                else
                                {
                                    azureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlobName, Globals.AzureBlobStorageClientFolder, sTarget, Path.GetFileName(sFilePath));
                                    if (azureResult.ErrorCode == 0)
                                    {
                                        return Path.Combine(sTarget, Path.GetFileName(sFilePath));
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }
            }
            // This uses the overload that raises no events. A missing file gives null here, not an
            // empty string.
            return FileGetLocal(sFilePath);
        }

        /// <summary>
        /// Follows the same steps as the three-argument overload: it copies into a tick-named
        /// subfolder, carries over the timestamps, restricts the folder and grants the user access
        /// under impersonation. Failures only produce an empty string. Apart from the handled-error
        /// log on the first check, no log entry or event is raised.
        /// </summary>
        public static string FileGetLocal(string sFile)
        {
            string sUserName = null;
            try
            {
                sUserName = WindowsIdentity.GetCurrent().Name;
            }
            catch (Exception)
            {
                sUserName = string.Empty;
            }
            try
            {
                if (!FileExists(sFile))
                {
                    return null;
                }
                if (!FileUsesNetworkSecurity(sFile))
                {
                    return sFile;
                }
            }
            catch (Exception ex)
            {
                LogHandledErrorEvent?.Invoke(ex);
                return string.Empty;
            }
            // The base folder is created if missing and checked again, because DirectoryCreate may
            // return without creating it.
            string sLocalPath = LocalPath;
            try
            {
                if (!DirectoryExists(sLocalPath))
                {
                    DirectoryCreate(sLocalPath);
                }
            }
            catch (Exception)
            {
                return string.Empty;
            }
            if (!DirectoryExists(sLocalPath))
            {
                return string.Empty;
            }
            DirectorySetAccessToCDUser(sLocalPath);
            ImpersonationClass impersonationClass = null;
            // A fresh "Local" plus ticks subfolder keeps this copy apart from earlier checkouts of
            // the same file name.
            sLocalPath = Path.Combine(sLocalPath, "Local" + DateTime.Now.Ticks.ToString());
            try
            {
                if (!DirectoryExists(sLocalPath))
                {
                    DirectoryCreate(sLocalPath);
                }
            }
            catch (Exception)
            {
                return string.Empty;
            }
            if (!DirectoryExists(sLocalPath))
            {
                return string.Empty;
            }
            DirectorySetAccessToCDUser(sLocalPath);
            // The copy keeps the source's file name inside the new subfolder.
            sLocalPath = Path.Combine(sLocalPath, Path.GetFileName(sFile));
            try
            {
                FileCopy(sFile, false, sLocalPath, false, false);

                {
                    // A timestamp read that fails leaves default(DateTime), which is still passed
                    // to the setter. Each get and set fails on its own without stopping the rest.
                    DateTime creationTime = new DateTime();
                    DateTime lastAccessTime = new DateTime();
                    DateTime lastWriteTime = new DateTime();
                    try
                    {
                        creationTime = FileGetCreationTime(sFile);
                    }
                    catch (Exception)
                    {
                    }
                    try
                    {
                        lastAccessTime = FileGetLastAccessTime(sFile);
                    }
                    catch (Exception)
                    {
                    }
                    try
                    {
                        lastWriteTime = FileGetLastWriteTime(sFile);
                    }
                    catch (Exception)
                    {
                    }
                    try
                    {
                        FileSetCreationTime(sLocalPath, creationTime);
                    }
                    catch (Exception)
                    {
                    }
                    try
                    {
                        FileSetLastAccessTime(sLocalPath, lastAccessTime);
                    }
                    catch (Exception)
                    {
                    }
                    try
                    {
                        FileSetLastWriteTime(sLocalPath, lastWriteTime);
                    }
                    catch (Exception)
                    {
                    }
                    // The folder is restricted before the grant below, which runs under the
                    // client-documents security account.
                    DirectoryRestrictAccessToCDUser(Path.GetDirectoryName(sLocalPath));
                    impersonationClass = new ImpersonationClass("");
                    try
                    {
                        // A failed impersonation is ignored, and the grant is then attempted under
                        // the caller's own identity.
                        impersonationClass.StartImpersonation(NetworkSecurity.ClientDocumentsSecurityUser, NetworkSecurity.ClientDocumentsSecurityDomain, NetworkSecurity.ClientDocumentsSecurityPassword);
                    }
                    catch (Exception)
                    {
                    }
                    FileInfo fileInfo = null;
                    FileSecurity fileSecurity = null;
                    fileInfo = new FileInfo(sLocalPath);
                    try
                    {
                        // An unreadable ACL is replaced by an empty FileSecurity so the rule can
                        // still be added.
                        fileSecurity = fileInfo.GetAccessControl();
                    }
                    catch (Exception)
                    {
                    }
                    if (fileSecurity == null)
                    {
                        fileSecurity = new FileSecurity();
                    }
                    // sUserName was read before impersonation. If it is empty, building the rule
                    // throws and the copy is reported as failed.
                    fileSecurity.AddAccessRule(new FileSystemAccessRule(sUserName, FileSystemRights.FullControl, AccessControlType.Allow));
                    fileInfo.SetAccessControl(fileSecurity);
                    try
                    {
                        impersonationClass.Dispose();
                    }
                    catch (Exception)
                    {
                    }
                }
            }
            catch (Exception)
            {
                // Impersonation is ended before returning, so the thread does not keep the
                // security account's identity.
                impersonationClass?.Dispose();
                return string.Empty;
            }
            // This covers a copy that raised no error but left no file.
            if (!FileExists(sLocalPath))
            {
                return string.Empty;
            }
            return sLocalPath;
        }
        #endregion

        #region Undo Checkout
        /// <summary>
        /// If no data object can be obtained, nothing runs and nothing is reported. An exception
        /// from the procedure itself reaches the caller, but only after the connection is closed
        /// and the data object is disposed.
        /// </summary>
        public static void UndoCheckoutByTrackReference(int nTrackReference, string sCurrentHandler)
        {
            // The parameters are positional for OleDb, so TrackReference must come before Handler,
            // which is declared as VarChar of length 10.
            OleDbParameter[] param = new OleDbParameter[2]
            {
                new OleDbParameter("TrackReference", OleDbType.Integer)
                {
                    Value = nTrackReference
                },
                new OleDbParameter("Handler", OleDbType.VarChar, 10)
                {
                    Value = sCurrentHandler
                }
            };

            GalvoNix.KHData kHData = null;
            try
            {
                kHData = GetKHD();
            }
            catch (Exception)
            {
            }
            if (kHData != null)
            {
                // The connection is closed and the data object disposed once the procedure
                // returns or throws. Errors in that cleanup are swallowed.
                try
                {
                    kHData.ExecuteNonQuery("[dbo].[ky_NETSPUndoCheckout]", param, false);
                }
                finally
                {
                    try
                    {
                        kHData.CloseConnection();
                    }
                    catch (Exception)
                    {
                    }
                    try
                    {
                        kHData.Dispose();
                    }
                    catch (Exception)
                    {
                    }
                }
                kHData = null;
            }
        }
        #endregion
        
    }
}
