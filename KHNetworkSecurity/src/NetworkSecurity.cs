/*
 * Resolves which copy of a document the caller should open, using the KHData stored procedures and
 * the local file system. FileCheckout takes one of three paths. If the file is not under network
 * security, it looks up the file's track reference and returns the original path. If checkout
 * functionality is off, it does the same lookup and returns whatever FileGetLocal gives. Otherwise
 * it asks the database to check the file out, refuses or redirects when a checkout already exists,
 * copies the file into a fresh local folder and records that path. CloseAndDisposeKHD releases the
 * connection before each exit that opened one.
 */
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System;
using System.Data;
using System.Data.OleDb;
using System.IO;
using GalvoNix;

namespace KHNetworkSecurity
{
    public partial class NetworkSecurity
    {
        /// <summary>
        /// Returns null when a supplied track reference does not resolve to an existing file.
        /// Returns string.Empty on an error or a refused checkout. Otherwise it returns the
        /// original path, FileGetLocal's result or the path of the local copy. The ref outputs are
        /// rewritten only on the first two paths, so the checkout path leaves the caller's values
        /// untouched.
        /// </summary>
        public static string FileCheckout(string sFile, object oOwnerWindow, string sCurrentHandler, ref int npTrackReference, ref int npCurrentVersion)
        {
            // Shared by every path and null until GetKHD succeeds. CloseAndDisposeKHD sets it back
            // to null, which lets the later null checks open a new connection.
            KHData khd = null;
            DataSet ds = null;
            OleDbParameter homeidentifier;
            OleDbParameter[] oledbparmscheckout;
            try
            {
                // A zero track reference skips the existence check. The null returned here is
                // distinct from the empty string used for failures.
                if (npTrackReference != 0 && !FileExists(npTrackReference, npCurrentVersion, sFile))
                {
                    return null;
                }

                // An exception anywhere in this outer try, including from FileUsesNetworkSecurity,
                // is logged and turned into an empty-string result.
                if (!FileUsesNetworkSecurity(sFile))
                {
                    // is not under Network Security - return the file itself
                    try
                    {
                        khd = GetKHD();
                    }
                    catch { }
                    ds = null;
                    homeidentifier = new OleDbParameter("HomeIdentifier", OleDbType.VarChar, 500) { Value = sFile };
                    oledbparmscheckout = new OleDbParameter[] { homeidentifier };
                    // Zeroed before the lookup, so a failed query, an empty result or a zero
                    // TrackReference all leave the caller with 0 and 0.
                    npTrackReference = 0;
                    npCurrentVersion = 0;
                    try
                    { ds = khd.FillDataSet("[dbo].[ky_NETSPGetDocumentTrackreference]", oledbparmscheckout, true); }
                    catch { }
                    if (ds != null)
                    {
                        if (ds.Tables != null && ds.Tables.Count > 0 && ds.Tables[0].Rows != null && ds.Tables[0].Rows.Count > 0)
                        {
                            DataRow dr = ds.Tables[0].Rows[0];
                            // A row whose TrackReference is 0 counts as no row, and CurrentVersion
                            // is read only alongside a non-zero reference.
                            if (Conversions.ToInteger(dr["TrackReference"]) != 0)
                            {
                                npTrackReference = Conversions.ToInteger(dr["TrackReference"]);
                                npCurrentVersion = Conversions.ToInteger(dr["CurrentVersion"]);
                            }
                        }
                        try
                        {
                            ds.Dispose();
                        }
                        catch { }
                        ds = null;
                    }

                    CloseAndDisposeKHD(ref khd);
                    return sFile;
                }
            }
            catch (Exception ex)
            {
                LogHandledErrorEvent?.Invoke(ex);

                CloseAndDisposeKHD(ref khd);

                return string.Empty;
            }

            // This uses the same lookup as the branch above, but returns the handler's local copy
            // through FileGetLocal instead of the original path.
            if (!UseCheckoutFunctionality)
            {
                try
                {
                    khd = GetKHD();
                }
                catch { }
                ds = null;
                homeidentifier = new OleDbParameter("HomeIdentifier", OleDbType.VarChar, 500) { Value = sFile };
                oledbparmscheckout = new OleDbParameter[] { homeidentifier };

                npTrackReference = 0;
                npCurrentVersion = 0;
                try
                {
                    // If the connection could not be opened, no query runs, and both references
                    // stay 0.
                    if (khd != null)
                    {
                        ds = khd.FillDataSet("[dbo].[ky_NETSPGetDocumentTrackreference]", oledbparmscheckout, true);
                    }
                }
                catch { }
                if (ds != null)
                {
                    if (ds.Tables != null && ds.Tables.Count > 0 && ds.Tables[0].Rows != null && ds.Tables[0].Rows.Count > 0)
                    {
                        DataRow dr = ds.Tables[0].Rows[0];
                        if (Conversions.ToInteger(dr["TrackReference"]) != 0)
                        {
                            npTrackReference = Conversions.ToInteger(dr["TrackReference"]);
                            npCurrentVersion = Conversions.ToInteger(dr["CurrentVersion"]);
                        }
                    }
                    try
                    {
                        ds.Dispose();
                    }
                    catch { }
                    ds = null;
                }

                // The connection is closed before FileGetLocal runs, so that call does not share
                // it.
                CloseAndDisposeKHD(ref khd);
                return FileGetLocal(sFile, oOwnerWindow, sCurrentHandler);
            }

            // we check the network share to see if there is a checkout
            //  if so offer to navigate to the open document, deny access to the document
            //  if not allow a checkout to the users local machine
            int nCheckoutDetails = 0;
            int nTrackReference = 0;
            OleDbParameter trackref;
            OleDbParameter handler;
            OleDbParameter lastwritetime;
            try
            {
                // TrackReference is sent as 0. The checkout procedure returns the real reference
                // in its result row. If reading the file's last write time throws, nothing has
                // been checked out yet, so the method only logs and returns empty.
                trackref = new OleDbParameter("TrackReference", OleDbType.Integer) { Value = 0 };
                homeidentifier = new OleDbParameter("HomeIdentifier", OleDbType.VarChar, 500) { Value = sFile };
                handler = new OleDbParameter("Handler", OleDbType.VarChar, 10) { Value = sCurrentHandler };
                lastwritetime = new OleDbParameter("LastWriteTime", OleDbType.Date) { Value = FileGetLastWriteTime(sFile) };
                oledbparmscheckout = new OleDbParameter[] { trackref, homeidentifier, handler, lastwritetime };
            }
            catch (Exception ex)
            {
                CloseAndDisposeKHD(ref khd);
                LogHandledErrorEvent?.Invoke(ex);
                return string.Empty;
            }

            ds = null;
            try
            {
                // khd is still null on this path because both earlier branches close it before
                // returning. A connection is opened here, and a failure is swallowed so that ds
                // simply stays null.
                if (khd == null)
                {
                    try
                    {
                        khd = GetKHD();
                    }
                    catch { }
                }
                if (khd != null)
                {
                    ds = khd.FillDataSet("[dbo].[ky_NETSPCheckoutDocument]", oledbparmscheckout, true);
                }
            }
            catch { }
            // bnav turns false only when the result row shows an existing checkout that blocks
            // this one. bvalidresult turns true only when a row with a non-zero TrackReference
            // comes back.
            bool bnav = true;
            bool bvalidresult = false;

            if (ds != null)
            {
                if (ds.Tables != null && ds.Tables.Count > 0 && ds.Tables[0].Rows != null && ds.Tables[0].Rows.Count > 0)
                {
                    DataRow dr = ds.Tables[0].Rows[0];
                    if (Conversions.ToInteger(dr["TrackReference"]) != 0)
                    {
                        nTrackReference = Conversions.ToInteger(dr["TrackReference"]);
                        bvalidresult = true;
                        // The row blocks the checkout if it differs from the request in any of
                        // four ways: home identifier, handler, a last write time at least 2
                        // seconds away, or an already recorded LocalPath. For example, a recorded
                        // time of 10:00:00 against a file time of 10:00:03 gives a difference of
                        // 3, which counts as a mismatch. A time of 10:00:01 gives 1, which counts
                        // as the same.
                        if (Operators.ConditionalCompareObjectNotEqual(dr["HomeIdentifier"], sFile, false) | Operators.ConditionalCompareObjectNotEqual(dr["Handler"], sCurrentHandler, false) | Math.Abs(DateAndTime.DateDiff(DateInterval.Second, Conversions.ToDate(dr["LastWriteTime"]), Conversions.ToDate(lastwritetime.Value))) >= 2 | !string.IsNullOrEmpty(Conversions.ToString(dr["LocalPath"])))
                        {
                            // The same handler with a matching time means this handler already
                            // holds a checkout, so the caller is sent to its recorded local copy.
                            // Any other mismatch is reported as checked out elsewhere, with the
                            // holder's name and the time. Both cases end with an empty-string
                            // result.
                            if (Operators.ConditionalCompareObjectEqual(dr["Handler"], sCurrentHandler, false) & Math.Abs(DateAndTime.DateDiff(DateInterval.Second, Conversions.ToDate(dr["LastWriteTime"]), Conversions.ToDate(lastwritetime.Value))) < 2)
                            {
                                NavigateToOpenDocumentEvent?.Invoke(Conversions.ToString(dr["LocalPath"]), oOwnerWindow);
                            }
                            else
                            {
                                DocumentAlreadyCheckedOutEvent?.Invoke(oOwnerWindow, sFile, Conversions.ToString(dr["HandlerName"]), Conversions.ToDate(dr["CheckedOutAt"]), ref nCheckoutDetails);
                            }
                            bnav = false;
                        }
                    }
                }
                try
                {
                    ds.Dispose();
                }
                catch { }
                ds = null;
            }

            // With no usable row, the original path is returned, as if the file were not under
            // checkout control.
            if (!bvalidresult)
            {
                CloseAndDisposeKHD(ref khd);
                return sFile;
            }
            else if (!bnav)
            {
                CloseAndDisposeKHD(ref khd);
                return string.Empty;
            }
            else if (nTrackReference == 0)
            {
                CloseAndDisposeKHD(ref khd);
                return string.Empty;
            }
            else
            {
                string nlpath;
                try
                {
                    // The base checkout folder is created on demand. It is tested again afterwards
                    // because DirectoryCreate can return without creating it and without throwing.
                    if (!DirectoryExists(LocalPath))
                    {
                        DirectoryCreate(LocalPath);
                    }
                }
                catch (Exception ex)
                {
                    CloseAndDisposeKHD(ref khd);
                    LogDebugErrorEvent?.Invoke(ex, "Globals.CheckoutDocument", "Create Checkout Folder");
                    CannotCheckoutDocumentCreateFolderEvent?.Invoke(oOwnerWindow, LocalPath, ex.Message, ref nCheckoutDetails);

                    return string.Empty;
                }

                if (!DirectoryExists(LocalPath))
                {
                    CloseAndDisposeKHD(ref khd);
                    CannotCheckoutDocumentCreateFolderEvent?.Invoke(oOwnerWindow, LocalPath, "Folder was not created. No errors were reported", ref nCheckoutDetails);

                    return string.Empty;
                }

                // The ticks value makes a separate subfolder for each checkout. Two checkouts of
                // files that share a name therefore land in different places. For example,
                // LocalPath C:\Co with ticks value T gives C:\Co\CheckoutT.
                nlpath = Path.Combine(LocalPath, "Checkout" + System.DateTime.Now.Ticks.ToString());
                try
                {
                    if (!DirectoryExists(nlpath))
                    {
                        DirectoryCreate(nlpath);
                    }
                }
                catch (Exception ex)
                {
                    CloseAndDisposeKHD(ref khd);
                    LogDebugErrorEvent?.Invoke(ex, "Globals.CheckoutDocument", "Create Checkout Folder");
                    CannotCheckoutDocumentCreateFolderEvent?.Invoke(oOwnerWindow, nlpath, ex.Message, ref nCheckoutDetails);

                    return string.Empty;
                }

                if (!DirectoryExists(nlpath))
                {
                    CloseAndDisposeKHD(ref khd);
                    CannotCheckoutDocumentCreateFolderEvent?.Invoke(oOwnerWindow, nlpath, "Folder was not created. No errors were reported", ref nCheckoutDetails);
                    return string.Empty;
                }

                // The copy keeps the source file's name inside the unique subfolder.
                string nlfile = Path.Combine(nlpath, Path.GetFileName(sFile));
                try
                {
                    // Only the copy itself must succeed. Each timestamp transfer is attempted on
                    // its own, and a failure there is ignored without discarding the copy.
                    FileCopy(sFile, nlfile);
                    try
                    {
                        FileSetCreationTime(nlfile, FileGetCreationTime(sFile));
                    }
                    catch { }
                    try
                    {
                        FileSetLastAccessTime(nlfile, FileGetLastAccessTime(sFile));
                    }
                    catch { }
                    try
                    {
                        FileSetLastWriteTime(nlfile, FileGetLastWriteTime(sFile));
                    }
                    catch { }
                }
                catch (Exception ex)
                {
                    CloseAndDisposeKHD(ref khd);
                    try
                    {
                        // The checkout has already been recorded in the database, so a failed copy
                        // undoes it. Otherwise the document would stay checked out with no local
                        // copy. Errors from the undo are ignored.
                        UndoCheckoutByTrackReference(nTrackReference, sCurrentHandler);
                    }
                    catch { }

                    LogDebugErrorEvent?.Invoke(ex, "Globals.CheckoutDocument", "Copy Local");
                    CannotCheckoutDocumentLocalCopyFailEvent?.Invoke(oOwnerWindow, nlfile, ex.Message, ref nCheckoutDetails);

                    return string.Empty;
                }
                // A copy that reports no error but left no file is handled the same way as a
                // failed copy.
                if (!FileExists(nlfile))
                {
                    CloseAndDisposeKHD(ref khd);
                    try
                    {
                        UndoCheckoutByTrackReference(nTrackReference, sCurrentHandler);
                    }
                    catch { }
                    CannotCheckoutDocumentLocalCopyFailEvent?.Invoke(oOwnerWindow, nlfile, "No local copy created, no error reported.", ref nCheckoutDetails);

                    return string.Empty;
                }

                trackref = new OleDbParameter("TrackReference", OleDbType.Integer) { Value = nTrackReference };
                handler = new OleDbParameter("Handler", OleDbType.VarChar, 10) { Value = sCurrentHandler };
                // The machine name is stored with the local path, so the database row identifies
                // which computer holds the copy.
                OleDbParameter localhost = new OleDbParameter("LocalHost", OleDbType.VarChar, 100) { Value = System.Environment.MachineName };
                OleDbParameter localpath = new OleDbParameter("LocalPath", OleDbType.VarChar, 500) { Value = nlfile };
                OleDbParameter[] oledbparms = { trackref, handler, localhost, localpath };
                DataSet dsSet = null;
                bool bRet = false;
                // The connection is reopened only if it was lost. A failed open or query leaves
                // dsSet null, so bRet stays false and the checkout is undone below.
                try
                {
                    if (khd == null)
                    {
                        try
                        {
                            khd = GetKHD();
                        }
                        catch { }
                    }
                    if (khd != null)
                    {
                        dsSet = khd.FillDataSet("[dbo].[ky_NETSPCheckoutDocumentSetLocalPath]", oledbparms, true);
                    }
                }
                catch { }
                if (dsSet != null)
                {
                    if (dsSet.Tables != null && dsSet.Tables.Count > 0 && dsSet.Tables[0].Rows != null && dsSet.Tables[0].Rows.Count > 0)
                    {
                        DataRow dr = dsSet.Tables[0].Rows[0];
                        // Success requires the row to echo back all four values: the same home
                        // identifier, the same handler, a last write time within 2 seconds and
                        // exactly the new local path. The comparisons are binary, so they are
                        // case-sensitive.
                        if (Operators.ConditionalCompareObjectEqual(dr["HomeIdentifier"], sFile, false) & Operators.ConditionalCompareObjectEqual(dr["Handler"], sCurrentHandler, false) & Math.Abs(DateAndTime.DateDiff(DateInterval.Second, Conversions.ToDate(dr["LastWriteTime"]), Conversions.ToDate(lastwritetime.Value))) < 2 & Operators.ConditionalCompareObjectEqual(dr["LocalPath"], nlfile, false))
                        {
                            bRet = true;
                        }
                    }
                    try
                    {
                        dsSet.Dispose();
                    }
                    catch { }
                    dsSet = null;
                }
                // The connection is closed on both outcomes, before either the local path or an
                // empty string is returned.
                CloseAndDisposeKHD(ref khd);
                if (bRet)
                {
                    return nlfile;
                }
                else
                {
                    // Without its local path recorded, the checkout is undone like a failed copy.
                    try
                    {
                        UndoCheckoutByTrackReference(nTrackReference, sCurrentHandler);
                    }
                    catch { }
                    return string.Empty;
                }
            }
        }

        /// <summary>
        /// Does nothing for null. Close and dispose are tried separately so that one failing does
        /// not skip the other, and errors from both are ignored. Nulling the caller's variable
        /// through ref makes repeat calls harmless and lets a later GetKHD check open a new
        /// connection.
        /// </summary>
        private static void CloseAndDisposeKHD(ref KHData khd)
        {
            if (khd == null)
            {
                return;
            }
            try
            {
                khd.CloseConnection();
            }
            catch { }
            try
            {
                khd.Dispose();
            }
            catch { }
            khd = null;
        }
    }
}
