using System;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Runtime.CompilerServices;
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
        /// Copies a file that lives under network security into a fresh, access-restricted local
        /// folder and returns the copy's path. It returns null when sFile does not exist, and
        /// returns sFile itself when the file does not use network security. It returns an empty
        /// string on any failure, after logging and raising a Cannot... event for oOwnerWindow.
        /// Callers must tell null and empty apart.
        /// </summary>
        public static string FileGetLocal(string sFile, object oOwnerWindow, string sCurrentHandler)
        {
            // This is the identity name, not a file name. It is read before impersonation begins.
            // Under impersonation, WindowsIdentity.GetCurrent would return the impersonated
            // account, and the grant at the end would go to the wrong user.
            string FileName = null;
            try
            {
                FileName = WindowsIdentity.GetCurrent().Name;
            }
            catch (Exception ex)
            {
                // An empty account name is passed on as is to the access rule further down.
                FileName = string.Empty;
            }
            try
            {
                // The existence check runs before the security check, so a missing file returns
                // null rather than an empty string.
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
                LogHandledErrorEventHandler logErrorEventHandler = LogHandledErrorEvent;
                if (logErrorEventHandler != null)
                {
                    logErrorEventHandler(ex);
                }
                return string.Empty;
            }
            // LocalPath is the shared root. Each checkout gets its own subfolder below it.
            string text = LocalPath;
            try
            {
                if (!DirectoryExists(text))
                {
                    DirectoryCreate(text);
                }
            }
            catch (Exception ex2)
            {
                LogDebugErrorEventHandler logDebugErrorEventHandler = LogDebugErrorEvent;
                if (logDebugErrorEventHandler != null)
                {
                    logDebugErrorEventHandler(ex2, "Globals.CheckoutDocument", "Create Checkout Folder");
                }
                CannotCheckoutDocumentCreateFolderEventHandler cannotCheckoutDocumentCreateFolderEventHandler = CannotCheckoutDocumentCreateFolderEvent;
                if (cannotCheckoutDocumentCreateFolderEventHandler != null)
                {
                    int num = 0;
                    cannotCheckoutDocumentCreateFolderEventHandler(RuntimeHelpers.GetObjectValue(oOwnerWindow), text, ex2.Message, ref num);
                }
                return string.Empty;
            }
            // This rechecks the folder, because DirectoryCreate can return without throwing and
            // still leave no folder behind.
            if (!DirectoryExists(text))
            {
                CannotCheckoutDocumentCreateFolderEventHandler cannotCheckoutDocumentCreateFolderEventHandler2 = CannotCheckoutDocumentCreateFolderEvent;
                if (cannotCheckoutDocumentCreateFolderEventHandler2 != null)
                {
                    int num2 = 0;
                    cannotCheckoutDocumentCreateFolderEventHandler2(RuntimeHelpers.GetObjectValue(oOwnerWindow), text, "Folder was not created. No errors were reported", ref num2);
                }
                return string.Empty;
            }
            // Access on the root is set before creating the subfolder, so the subfolder can be
            // created and written in the steps that follow.
            DirectorySetAccessToCDUser(text);
            ImpersonationClass impersonationClass = null;
            // The folder is named from the clock tick count, for example "Local" followed by the
            // digits of DateTime.Now.Ticks. Each call normally gets a separate folder. Two calls
            // in the same tick would share one folder, because an existing folder is reused.
            text = Path.Combine(text, "Local" + DateTime.Now.Ticks.ToString());
            try
            {
                if (!DirectoryExists(text))
                {
                    DirectoryCreate(text);
                }
            }
            catch (Exception ex3)
            {
                LogDebugErrorEventHandler logDebugErrorEventHandler2 = LogDebugErrorEvent;
                if (logDebugErrorEventHandler2 != null)
                {
                    logDebugErrorEventHandler2(ex3, "Globals.CheckoutDocument", "Create Checkout Folder");
                }
                CannotCheckoutDocumentCreateFolderEventHandler cannotCheckoutDocumentCreateFolderEventHandler3 = CannotCheckoutDocumentCreateFolderEvent;
                if (cannotCheckoutDocumentCreateFolderEventHandler3 != null)
                {
                    int num3 = 0;
                    cannotCheckoutDocumentCreateFolderEventHandler3(RuntimeHelpers.GetObjectValue(oOwnerWindow), text, ex3.Message, ref num3);
                }
                return string.Empty;
            }
            if (!DirectoryExists(text))
            {
                CannotCheckoutDocumentCreateFolderEventHandler cannotCheckoutDocumentCreateFolderEventHandler4 = CannotCheckoutDocumentCreateFolderEvent;
                if (cannotCheckoutDocumentCreateFolderEventHandler4 != null)
                {
                    int num4 = 0;
                    cannotCheckoutDocumentCreateFolderEventHandler4(RuntimeHelpers.GetObjectValue(oOwnerWindow), text, "Folder was not created. No errors were reported", ref num4);
                }
                return string.Empty;
            }
            // Access on the subfolder must be granted before FileCopy writes into it. It is
            // restricted again only after the copy and the timestamps are done.
            DirectorySetAccessToCDUser(text);
            text = Path.Combine(text, Path.GetFileName(sFile));
            try
            {
                // The copied file keeps the source's name inside the tick folder.
                FileCopy(sFile, false, text, false, false);
                // Each timestamp is read and written in its own try block, so one failure does not
                // stop the others. If a read fails, the default DateTime is what gets written.
                DateTime value = new DateTime();
                DateTime value2 = new DateTime();
                DateTime value3 = new DateTime();
                try
                {
                    value = FileGetCreationTime(sFile);
                }
                catch (Exception ex4)
                {
                    ProjectData.SetProjectError(ex4);
                    ProjectData.ClearProjectError();
                }
                try
                {
                    value2 = FileGetLastAccessTime(sFile);
                }
                catch (Exception ex5)
                {
                    ProjectData.SetProjectError(ex5);
                    ProjectData.ClearProjectError();
                }
                try
                {
                    value3 = FileGetLastWriteTime(sFile);
                }
                catch (Exception ex6)
                {
                    ProjectData.SetProjectError(ex6);
                    ProjectData.ClearProjectError();
                }
                try
                {
                    FileSetCreationTime(text, value);
                }
                catch (Exception ex7)
                {
                    ProjectData.SetProjectError(ex7);
                    ProjectData.ClearProjectError();
                }
                try
                {
                    FileSetLastAccessTime(text, value2);
                }
                catch (Exception ex8)
                {
                    ProjectData.SetProjectError(ex8);
                    ProjectData.ClearProjectError();
                }
                try
                {
                    FileSetLastWriteTime(text, value3);
                }
                catch (Exception ex9)
                {
                    ProjectData.SetProjectError(ex9);
                    ProjectData.ClearProjectError();
                }
                // The folder is locked down to the security user only after the copy is complete.
                // Doing it earlier would block the copy and the timestamp writes.
                DirectoryRestrictAccessToCDUser(Path.GetDirectoryName(text));
                // The ACL change on the copy runs as the client documents security account,
                // because the folder was just restricted to that account.
                impersonationClass = new ImpersonationClass("");
                try
                {
                    // If impersonation fails here, the error is swallowed and the ACL change below
                    // runs under the caller's own identity.
                    impersonationClass.StartImpersonation(NetworkSecurity.ClientDocumentsSecurityUser, NetworkSecurity.ClientDocumentsSecurityDomain, NetworkSecurity.ClientDocumentsSecurityPassword);
                }
                catch (Exception ex10)
                {
                    ProjectData.SetProjectError(ex10);
                    ProjectData.ClearProjectError();
                }
                FileInfo fileInfo = null;
                FileSecurity fileSecurity = null;
                fileInfo = new FileInfo(text);
                try
                {
                    fileSecurity = fileInfo.GetAccessControl();
                }
                catch (Exception ex11)
                {
                    ProjectData.SetProjectError(ex11);
                    ProjectData.ClearProjectError();
                }
                // When the existing ACL cannot be read, a blank FileSecurity is used instead, so
                // AddAccessRule always has an object to work on.
                if (fileSecurity == null)
                {
                    fileSecurity = new FileSecurity();
                }
                // This gives the user captured at the start full control of the copied file only,
                // not of the restricted folder.
                fileSecurity.AddAccessRule(new FileSystemAccessRule(FileName, FileSystemRights.FullControl, AccessControlType.Allow));
                fileInfo.SetAccessControl(fileSecurity);
                try
                {
                    impersonationClass.Dispose();
                }
                catch (Exception ex12)
                {
                    ProjectData.SetProjectError(ex12);
                    ProjectData.ClearProjectError();
                }
            }
            catch (Exception ex13)
            {
                // An ACL failure after impersonation began must not leave the thread impersonating.
                impersonationClass?.Dispose();
                ProjectData.SetProjectError(ex13);
                Exception ex14 = ex13;
                LogDebugErrorEventHandler logDebugErrorEventHandler3 = LogDebugErrorEvent;
                if (logDebugErrorEventHandler3 != null)
                {
                    logDebugErrorEventHandler3(ex14, "Globals.CheckoutDocument", "Copy Local");
                }
                CannotCheckoutDocumentLocalCopyFailEventHandler cannotCheckoutDocumentLocalCopyFailEventHandler = CannotCheckoutDocumentLocalCopyFailEvent;
                if (cannotCheckoutDocumentLocalCopyFailEventHandler != null)
                {
                    // The ref value passed back by handlers is not read afterwards.
                    int num5 = 0;
                    cannotCheckoutDocumentLocalCopyFailEventHandler(RuntimeHelpers.GetObjectValue(oOwnerWindow), text, ex14.Message, ref num5);
                }
                return string.Empty;
            }
            // This final existence check catches a copy that reported no error but produced no
            // file.
            if (!FileExists(text))
            {
                CannotCheckoutDocumentLocalCopyFailEventHandler cannotCheckoutDocumentLocalCopyFailEventHandler2 = CannotCheckoutDocumentLocalCopyFailEvent;
                if (cannotCheckoutDocumentLocalCopyFailEventHandler2 != null)
                {
                    int num6 = 0;
                    cannotCheckoutDocumentLocalCopyFailEventHandler2(RuntimeHelpers.GetObjectValue(oOwnerWindow), text, "No local copy created, no error reported.", ref num6);
                }
                return string.Empty;
            }
            return text;
        }

        /// <summary>
        /// Resolves a tracked document to an openable path. For non-folder types with blob storage
        /// on, it tries a blob download first. If that fails, it falls back to the network file: it
        /// uploads that file to the blob, then downloads it again. As a last resort it returns a
        /// secured local copy made by FileGetLocal. A TrackReference of 0 returns an empty string
        /// without touching the database.
        /// </summary>
        public static string FileGetForOpen(int nSourceTrackReference, int nSourceVersion, string sTarget)
        {
            if (nSourceTrackReference == 0)
            {
                return string.Empty;
            }
            string text = String.Empty;
            string text2 = String.Empty;
            string text3 = String.Empty;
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

            // This is true when the row describes a version that is not current. That choice
            // selects the versions blob folder instead of the client folder.
            bool isVersion = false;
            GalvoNix.KHData kHData = null;
            try
            {
                kHData = GetKHD();
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
            }
            // Any failure to get the data object is swallowed and reported as an empty string.
            if (kHData == null)
            {
                return string.Empty;
            }
            DataSet dataSet = null;
            try
            {
                dataSet = kHData.FillDataSetWithoutTransaction("[dbo].[ky_NETSPGetAzureDATInfo]", param, false);
            }
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                ProjectData.ClearProjectError();
            }
            if (dataSet != null)
            {
                // If no row is returned, the name, path and type all stay empty. The flow then
                // skips the blob and type branches and ends in FileGetLocal with an empty path.
                if (dataSet.Tables != null && dataSet.Tables.Count > 0 && dataSet.Tables[0].Rows != null && dataSet.Tables[0].Rows.Count > 0)
                {
                    DataRow dataRow = dataSet.Tables[0].Rows[0];
                    text2 = dataRow["FilePath"].ToString().Trim();
                    // The blob name is MatterUniqueID\TrackReference plus the source extension.
                    // For example, matter "M1", reference 42 and "x.docx" give "M1\42.docx". An
                    // older version 3 gives "M1\42_V3.docx".
                    text = dataRow["MatterUniqueID"].ToString().Trim() + "\\" + dataRow["TrackReference"].ToString().Trim();
                    // The type is lowered here, so the "fol" comparisons below match regardless of
                    // the stored case.
                    text3 = dataRow["Type"].ToString().Trim().ToLower();
                    if (Conversions.ToBoolean(dataRow["IsCurrent"]))
                    {
                        text += Path.GetExtension(text2);
                    }
                    else
                    {
                        text = text + "_V" + dataRow["RetrievedVersion"].ToString().Trim() + Path.GetExtension(text2);
                        isVersion = true;
                    }
                    dataRow = null;
                }
                try
                {
                    dataSet.Dispose();
                }
                catch (Exception ex3)
                {
                    ProjectData.SetProjectError(ex3);
                    ProjectData.ClearProjectError();
                }
                dataSet = null;
            }
            try
            {
                kHData.Dispose();
            }
            catch (Exception ex4)
            {
                ProjectData.SetProjectError(ex4);
                ProjectData.ClearProjectError();
            }
            kHData = null;

            // Folders ("fol") never go through blob storage. Only a non-empty, non-folder type
            // with blob storage enabled tries the download.
            if (!string.IsNullOrEmpty(text3) && Operators.CompareString(text3, "fol", false) != 0 && Globals.UseAzureBlobStorage)
            {
                if (string.IsNullOrEmpty(text))
                {
                    if (FileExists(text2))
                    {
                        return text2;
                    }

                    return string.Empty;
                }
                bool flag = false;
                try
                {
                    // sTarget may name a folder or a file. A folder keeps the source file name. A
                    // file path keeps its directory and base name but takes the source extension.
                    // For example, "C:\T\doc.tmp" with "x.pdf" gives "C:\T\doc.pdf".
                    if (Directory.Exists(sTarget))
                    {
                        flag = true;
                    }
                }
                catch (Exception ex7)
                {
                    ProjectData.SetProjectError(ex7);
                    ProjectData.ClearProjectError();
                }
                // A failed download is not returned as an error. Control falls through to the
                // network file checks below.
                if (!flag)
                {
                    if (isVersion)
                    {
                        if (AzureFunctions.DownloadDocumentFromAzureIfNewer(text, Globals.AzureBlobStorageClientVersionsFolder, Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(text2)).ErrorCode == 0)
                        {
                            return Path.Combine(Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(text2));
                        }
                    }
                    else
                    {
                        if (AzureFunctions.DownloadDocumentFromAzureIfNewer(text, Globals.AzureBlobStorageClientFolder, Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(text2)).ErrorCode == 0)
                        {
                            return Path.Combine(Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(text2));
                        }
                    }
                }
                else if (isVersion)
                {
                    if (AzureFunctions.DownloadDocumentFromAzureIfNewer(text, Globals.AzureBlobStorageClientVersionsFolder, sTarget, Path.GetFileName(text2)).ErrorCode == 0)
                    {
                        return Path.Combine(sTarget, Path.GetFileName(text2));
                    }
                }
                else
                {
                    if (AzureFunctions.DownloadDocumentFromAzureIfNewer(text, Globals.AzureBlobStorageClientFolder, sTarget, Path.GetFileName(text2)).ErrorCode == 0)
                    {
                        return Path.Combine(sTarget, Path.GetFileName(text2));
                    }
                }
            }
            if (!string.IsNullOrEmpty(text3))
            {
                // For documents, a missing network file ends with an empty string before any
                // upload is tried.
                if (Operators.CompareString(text3, "fol", false) != 0)
                {
                    if (!FileExists(text2))
                    {
                        return string.Empty;
                    }
                }
                else
                {
                    // Folders are returned as the network path itself, never copied.
                    if (DirectoryExists(text2))
                    {
                        return text2;
                    }

                    return string.Empty;
                }
            }
            // This point is reached when the blob download failed or blob storage is off. The
            // network file is uploaded so the blob has a copy, and then it is downloaded to the
            // target using the same naming rules as above.
            if (Globals.UseAzureBlobStorage)
            {
                try
                {
                    // This repeats the type check, because rows with no type also reach this
                    // block.
                    if (!string.IsNullOrEmpty(text3) && Operators.CompareString(text3, "fol", false) != 0)
                    {
                        AzureResult azureResult;
                        if (isVersion)
                        {
                            azureResult = AzureFunctions.UploadDocumentToAzure(text2, text, Globals.AzureBlobStorageClientVersionsFolder);
                        }
                        else
                        {
                            azureResult = AzureFunctions.UploadDocumentToAzure(text2, text, Globals.AzureBlobStorageClientFolder);
                        }
                        if (azureResult.ErrorCode == 0)
                        {
                            bool flag2 = false;
                            try
                            {
                                if (Directory.Exists(sTarget))
                                {
                                    flag2 = true;
                                }
                            }
                            catch (Exception ex10)
                            {
                                ProjectData.SetProjectError(ex10);
                                ProjectData.ClearProjectError();
                            }
                            if (!flag2)
                            {
                                if (isVersion)
                                {
                                    azureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(text, Globals.AzureBlobStorageClientVersionsFolder, Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(text2));
                                    if (azureResult.ErrorCode == 0)
                                    {
                                        return Path.Combine(Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(text2));
                                    }
                                }
                                else
                                {
                                    azureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(text, Globals.AzureBlobStorageClientFolder, Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(text2));
                                    if (azureResult.ErrorCode == 0)
                                    {
                                        return Path.Combine(Path.GetDirectoryName(sTarget), Path.GetFileNameWithoutExtension(sTarget) + Path.GetExtension(text2));
                                    }
                                }
                            }
                            else
                            {
                                if (isVersion)
                                {
                                    azureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(text, Globals.AzureBlobStorageClientVersionsFolder, sTarget, Path.GetFileName(text2));
                                    if (azureResult.ErrorCode == 0)
                                    {
                                        return Path.Combine(sTarget, Path.GetFileName(text2));
                                    }
                                }
                                else
                                {
                                    azureResult = AzureFunctions.DownloadDocumentFromAzureIfNewer(text, Globals.AzureBlobStorageClientFolder, sTarget, Path.GetFileName(text2));
                                    if (azureResult.ErrorCode == 0)
                                    {
                                        return Path.Combine(sTarget, Path.GetFileName(text2));
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception ex11)
                {
                    // Upload or download exceptions are swallowed, and the code falls back to the
                    // secured local copy.
                    ProjectData.SetProjectError(ex11);
                    ProjectData.ClearProjectError();
                }
            }
            // This uses the silent overload, so no events are raised on failure here.
            return FileGetLocal(text2);
        }

        /// <summary>
        /// This is the same checkout copy as the overload above, but without events or logging
        /// beyond the first check. The return contract is the same: null when the file is missing,
        /// sFile when the file has no network security, an empty string on failure, or the local
        /// copy path.
        /// </summary>
        public static string FileGetLocal(string sFile)
        {
            string FileName = null;
            try
            {
                // The name is captured before impersonation, so the final grant goes to the
                // calling user and not the security account.
                FileName = WindowsIdentity.GetCurrent().Name;
            }
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                FileName = string.Empty;
                ProjectData.ClearProjectError();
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
            catch (Exception ex2)
            {
                ProjectData.SetProjectError(ex2);
                Exception ex3 = ex2;
                LogHandledErrorEventHandler logErrorEventHandler = LogHandledErrorEvent;
                if (logErrorEventHandler != null)
                {
                    logErrorEventHandler(ex3);
                }
                ProjectData.ClearProjectError();
                return string.Empty;
            }
            string text = LocalPath;
            try
            {
                if (!DirectoryExists(text))
                {
                    DirectoryCreate(text);
                }
            }
            catch (Exception ex4)
            {
                ProjectData.SetProjectError(ex4);
                Exception ex5 = ex4;
                ProjectData.ClearProjectError();
                return string.Empty;
            }
            if (!DirectoryExists(text))
            {
                return string.Empty;
            }
            // The root must be accessible before the tick-named subfolder is created inside it.
            DirectorySetAccessToCDUser(text);
            ImpersonationClass impersonationClass = null;
            // The folder name comes from the clock tick count. Calls in the same tick reuse the
            // existing folder.
            text = Path.Combine(text, "Local" + DateTime.Now.Ticks.ToString());
            try
            {
                if (!DirectoryExists(text))
                {
                    DirectoryCreate(text);
                }
            }
            catch (Exception ex6)
            {
                ProjectData.SetProjectError(ex6);
                Exception ex7 = ex6;
                ProjectData.ClearProjectError();
                return string.Empty;
            }
            if (!DirectoryExists(text))
            {
                return string.Empty;
            }
            // Access is opened on the subfolder so FileCopy can write there. It is restricted
            // again after the timestamps are set.
            DirectorySetAccessToCDUser(text);
            text = Path.Combine(text, Path.GetFileName(sFile));
            try
            {
                FileCopy(sFile, false, text, false, false);

                {
                    // Each timestamp is copied independently. A failed read leaves the default
                    // DateTime to be written.
                    DateTime creationTime = new DateTime();
                    DateTime lastAccessTime = new DateTime();
                    DateTime lastWriteTime = new DateTime();
                    try
                    {
                        creationTime = FileGetCreationTime(sFile);
                    }
                    catch (Exception ex8)
                    {
                        ProjectData.SetProjectError(ex8);
                        ProjectData.ClearProjectError();
                    }
                    try
                    {
                        lastAccessTime = FileGetLastAccessTime(sFile);
                    }
                    catch (Exception ex9)
                    {
                        ProjectData.SetProjectError(ex9);
                        ProjectData.ClearProjectError();
                    }
                    try
                    {
                        lastWriteTime = FileGetLastWriteTime(sFile);
                    }
                    catch (Exception ex10)
                    {
                        ProjectData.SetProjectError(ex10);
                        ProjectData.ClearProjectError();
                    }
                    try
                    {
                        FileSetCreationTime(text, creationTime);
                    }
                    catch (Exception ex11)
                    {
                        ProjectData.SetProjectError(ex11);
                        ProjectData.ClearProjectError();
                    }
                    try
                    {
                        FileSetLastAccessTime(text, lastAccessTime);
                    }
                    catch (Exception ex12)
                    {
                        ProjectData.SetProjectError(ex12);
                        ProjectData.ClearProjectError();
                    }
                    try
                    {
                        FileSetLastWriteTime(text, lastWriteTime);
                    }
                    catch (Exception ex13)
                    {
                        ProjectData.SetProjectError(ex13);
                        ProjectData.ClearProjectError();
                    }
                    // The folder is restricted only after all writes to the copy are done.
                    DirectoryRestrictAccessToCDUser(Path.GetDirectoryName(text));
                    // Impersonation is needed to change the ACL on a file inside the
                    // now-restricted folder.
                    impersonationClass = new ImpersonationClass("");
                    try
                    {
                        impersonationClass.StartImpersonation(NetworkSecurity.ClientDocumentsSecurityUser, NetworkSecurity.ClientDocumentsSecurityDomain, NetworkSecurity.ClientDocumentsSecurityPassword);
                    }
                    catch (Exception ex14)
                    {
                        ProjectData.SetProjectError(ex14);
                        ProjectData.ClearProjectError();
                    }
                    FileInfo fileInfo = null;
                    FileSecurity fileSecurity = null;
                    fileInfo = new FileInfo(text);
                    try
                    {
                        fileSecurity = fileInfo.GetAccessControl();
                    }
                    catch (Exception ex15)
                    {
                        ProjectData.SetProjectError(ex15);
                        ProjectData.ClearProjectError();
                    }
                    // When the ACL cannot be read, the code falls back to an empty FileSecurity.
                    if (fileSecurity == null)
                    {
                        fileSecurity = new FileSecurity();
                    }
                    // This grants the calling user full control of the copy itself.
                    fileSecurity.AddAccessRule(new FileSystemAccessRule(FileName, FileSystemRights.FullControl, AccessControlType.Allow));
                    fileInfo.SetAccessControl(fileSecurity);
                    try
                    {
                        impersonationClass.Dispose();
                    }
                    catch (Exception ex16)
                    {
                        ProjectData.SetProjectError(ex16);
                        ProjectData.ClearProjectError();
                    }
                }
            }
            catch (Exception ex17)
            {
                impersonationClass?.Dispose();
                ProjectData.SetProjectError(ex17);
                Exception ex18 = ex17;
                ProjectData.ClearProjectError();
                return string.Empty;
            }
            // This catches a copy that raised no exception but did not produce a file.
            if (!FileExists(text))
            {
                return string.Empty;
            }
            return text;
        }
        #endregion

        #region Undo Checkout
        /// <summary>
        /// Clears the checkout for a document by running the undo stored procedure with the handler
        /// code. If the data object cannot be obtained, nothing happens. Exceptions from the
        /// procedure itself are not caught here and reach the caller.
        /// </summary>
        public static void UndoCheckoutByTrackReference(int nTrackReference, string sCurrentHandler)
        {
            // The handler parameter is declared as VarChar with size 10.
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
            catch (Exception ex)
            {
                ProjectData.SetProjectError(ex);
                ProjectData.ClearProjectError();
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
                    catch (Exception ex2)
                    {
                        ProjectData.SetProjectError(ex2);
                        ProjectData.ClearProjectError();
                    }
                    try
                    {
                        kHData.Dispose();
                    }
                    catch (Exception ex3)
                    {
                        ProjectData.SetProjectError(ex3);
                        ProjectData.ClearProjectError();
                    }
                }
                kHData = null;
            }
        }
        #endregion
        
    }
}
