/*
 * Holds the state that all KHData methods share: one cached connection, the current table, row and
 * row index of the read methods, the error code and text, and the collected exceptions. SetKHError
 * stores a code and its text, while ClearKHError resets only the code, so KHErrorCode is the value
 * to test. The Console path comes from the registry, and the folder holding it is derived from
 * that path. FillDataSet, FillDataSetWithoutTransaction and ExecuteNonQuery all run through
 * RunProcedure. It gets the connection from EvlavelConnection, presets an error, runs the stored
 * procedure, and then commits, or rolls back and logs.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Data.OleDb;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Win32;

namespace GalvoNix
{
    public partial class KHData : IDisposable
    {
        /// <summary>
        /// Error codes kept in KHErrorCode; any code above 0 is a failure. The constructor uses 3
        /// on its own for "Cannot locate Console".
        /// </summary>
        public enum KHErrorCodes
        {
            NoConnectionInfo = 1,
            ConnectionFailure = 2,
            DataError = 4,
            CommandFailure = 5
        }

        /// <summary>
        /// The ref parameters let a handler write back the server, port, database, user, password
        /// and email address. With several handlers attached, each one sees what the previous one
        /// wrote.
        /// </summary>
        public delegate void AzureAuthenticationEventHandler(string sAzureMaster, string sConnectionProvider, ref string sAzureServer, ref string sAzurePort, ref string sAzureDBName, ref string sAzureDBUserName, ref string sAzureDBUserPwd, ref string sAzureEmailAddress);
        public delegate void AzureHandlerEventHandler(string sAzureEmailAddress, ref string sAzureHandler);

        /// <summary>
        /// Raised inside the constructor, so they are static: a caller attaches before it
        /// constructs.
        /// </summary>
        public static event AzureAuthenticationEventHandler AzureAuthenticationEvent;
        public static event AzureHandlerEventHandler AzureHandlerEvent;

        private string msEvlavelConsole;
        private string msExePath;
        private string msEvlavelSAMIni;
        private string msDBType;
        private string msAzureMaster;
        private string msAzureServer;
        private string msAzurePort;
        private string msAzureDBName;
        private string msAzureDBUserName;
        private string msAzureDBUserPwd;
        private string msAzureEmailAddress;
        private string msAzureHandler;
        private string msAzureError;
        private string msAzureIP;
        private string msEvlavelServer;
        private string msGalvoNixbase;
        private string msEvlavelPort;
        private string msDocumentNamingMethod;
        private string msIsolationLevel;
        private System.Data.IsolationLevel moIsolationLevel;
        /// <summary>
        /// The value is passed as CommandTimeout, in seconds, to the commands this class builds.
        /// </summary>
        private int mnCommandTimeout;
        private bool mbWindowsLogon;
        private string msEvlavelUser;
        private string msEvlavelPassword;
        /// <summary>
        /// EvlavelConnection and RunProcedure add to this list and never remove from it.
        /// ExceptionList hands out this same list.
        /// </summary>
        private List<Exception> moExceptionList;
        private string msError;
        private int mnErrorCode;
        private string msConnectionString;
        private string msProvider;
        /// <summary>
        /// EvlavelConnection returns this connection while it is open and replaces it otherwise.
        /// CloseConnection and Dispose clear it.
        /// </summary>
        private OleDbConnection moConn;
        private DataRow moRow;
        /// <summary>
        /// These three fields form the read cursor that GetSQLTable fills and that ReadFirst,
        /// ReadNext and RowItemString advance. Disposing the table ends the cursor.
        /// </summary>
        private DataTable moTable;
        private int mnTableRowIndex;

        public KHData() : this(true)
        {
        }

        /// <summary>
        /// VBByRefStr passes each string by reference, so the string given as lpReturnedString must
        /// be pre-sized, with nSize as its length in characters.
        /// </summary>
        [DllImport("kernel32", EntryPoint = "GetPrivateProfileStringA")]
        private static extern int GetPrivateProfileString([MarshalAs(UnmanagedType.VBByRefStr)] ref string lpApplicationName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpKeyName, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpDefault, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpReturnedString, int nSize, [MarshalAs(UnmanagedType.VBByRefStr)] ref string lpFileName);

        private void SetKHError(KHErrorCodes nCode, string sError)
        {
            mnErrorCode = (int)nCode;
            msError = sError;
        }

        private void ClearKHError()
        {
            // msError is kept, so after a success KHError can still return the text of an earlier
            // failure.
            mnErrorCode = 0;
        }

        public int KHErrorCode()
        {
            return mnErrorCode;
        }

        public string KHError()
        {
            return msError;
        }

        /// <summary>
        /// The full path of the Evlavel console: HKEY_LOCAL_MACHINE\SOFTWARE\Evlavel, value Console.
        /// </summary>
        public string EvlavelConsole()
        {
            // A value read from the registry is not stored here, so each call reads the registry
            // again while the field is empty. A missing key gives "".
            if (!string.IsNullOrEmpty(msEvlavelConsole)) return msEvlavelConsole;
            try
            {
                using (RegistryKey oKey = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\Evlavel"))
                {
                    return oKey == null ? "" : Convert.ToString(oKey.GetValue("Console", ""));
                }
            }
            catch (Exception ex)
            {
                SetKHError(KHErrorCodes.NoConnectionInfo, "Cannot read Console: " + ex.Message);
                return "";
            }
        }

        /// <summary>
        /// The folder that holds the Evlavel console, where sam.ini lives.
        /// </summary>
        public string EvlavelExePath()
        {
            if (!string.IsNullOrEmpty(msExePath)) return msExePath;
            string sConsole = EvlavelConsole();
            // A console path of C:\Evlavel\console.exe gives C:\Evlavel. An empty console path
            // gives "" instead of passing it to GetDirectoryName.
            return string.IsNullOrEmpty(sConsole) ? "" : Path.GetDirectoryName(sConsole);
        }

        public string EvlavelServer()
        {
            return msEvlavelServer;
        }

        public string GalvoNixbase()
        {
            return msGalvoNixbase;
        }

        /// <summary>
        /// Logs a failed command and its SQL to the server (dbo.KHErrorLog), on a connection of
        /// its own so the error state of this object stays as it is. A failure here is ignored.
        /// </summary>
        private void LogError(Exception ex, string strSQL)
        {
            try
            {
                using (OleDbConnection oConn = new OleDbConnection(msConnectionString))
                {
                    oConn.Open();
                    // OleDb matches "?" placeholders by position, so the two parameters must be
                    // added in this order.
                    using (OleDbCommand oCommand = new OleDbCommand("INSERT INTO dbo.KHErrorLog (ErrorMessage, SQLText) VALUES (?, ?)", oConn))
                    {
                        oCommand.Parameters.Add(new OleDbParameter("ErrorMessage", OleDbType.VarChar) { Value = ex.Message });
                        oCommand.Parameters.Add(new OleDbParameter("SQLText", OleDbType.VarChar) { Value = strSQL ?? "" });
                        oCommand.ExecuteNonQuery();
                    }
                }
            }
            catch (Exception)
            {
            }
        }

        public void Dispose()
        {
            // This ends any table read as well as the connection.
            CloseConnection();
        }

        // The last argument of the three calls below, bHandleErrors: True keeps a failure in
        // KHError and ExceptionList and returns Nothing (False); False lets the exception reach
        // the caller.

        /// <summary>Runs a stored procedure with its parameters in order, inside a transaction.</summary>
        public DataSet FillDataSet(string strSQL, OleDbParameter[] oParameters, bool bHandleErrors)
        {
            // A failure handled inside RunProcedure returns null, which arrives here as a null
            // DataSet.
            return RunProcedure(strSQL, oParameters, bHandleErrors, true, true) as DataSet;
        }

        /// <summary>Runs a stored procedure with its parameters in order, without a transaction.</summary>
        public DataSet FillDataSetWithoutTransaction(string strSQL, OleDbParameter[] oParameters, bool bHandleErrors)
        {
            return RunProcedure(strSQL, oParameters, bHandleErrors, false, true) as DataSet;
        }

        public bool ExecuteNonQuery(string strSQL, OleDbParameter[] oParameters, bool bHandleErrors)
        {
            // Without a fill, RunProcedure returns a boxed true on success and null on a handled
            // failure, so only the null check is needed.
            return RunProcedure(strSQL, oParameters, bHandleErrors, false, false) != null;
        }

        private object RunProcedure(string strSQL, OleDbParameter[] oParameters, bool bHandleErrors, bool bTransaction, bool bFill)
        {
            OleDbConnection oConn = EvlavelConnection();
            if (oConn is null) return null;
            // The text is set before any work, so a failure at any step leaves this message, with
            // the exception message appended below.
            SetKHError(bFill ? KHErrorCodes.DataError : KHErrorCodes.CommandFailure, "Unable to run " + strSQL);
            OleDbTransaction oTransaction = null;
            try
            {
                // The transaction uses moIsolationLevel. The command is given the transaction
                // below, because a command on a connection with an open transaction must carry it.
                if (bTransaction) oTransaction = oConn.BeginTransaction(moIsolationLevel);
                using (OleDbCommand oCommand = new OleDbCommand(strSQL, oConn))
                {
                    oCommand.CommandType = CommandType.StoredProcedure;
                    oCommand.CommandTimeout = mnCommandTimeout;
                    oCommand.Transaction = oTransaction;
                    if (oParameters != null)
                    {
                        foreach (OleDbParameter oParameter in oParameters) oCommand.Parameters.Add(oParameter);
                    }
                    // Starting at true gives the non-fill path a non-null result to signal
                    // success.
                    object oResult = true;
                    if (bFill)
                    {
                        DataSet oDataSet = new DataSet();
                        using (OleDbDataAdapter oAdapter = new OleDbDataAdapter())
                        {
                            oAdapter.SelectCommand = oCommand;
                            // The connection is already open, so Fill leaves it open for the
                            // commit and for later calls.
                            oAdapter.Fill(oDataSet);
                        }
                        oResult = oDataSet;
                    }
                    else
                    {
                        oCommand.ExecuteNonQuery();
                    }
                    // Commit runs only after the command or fill has succeeded, and the error code
                    // is cleared only after that.
                    if (oTransaction != null) oTransaction.Commit();
                    ClearKHError();
                    return oResult;
                }
            }
            catch (Exception ex)
            {
                try
                {
                    // A failed rollback is swallowed, so the original exception is still the one
                    // recorded and rethrown.
                    if (oTransaction != null) oTransaction.Rollback();
                }
                catch (Exception)
                {
                }
                moExceptionList.Add(ex);
                msError += "\r\n" + ex.Message;
                LogError(ex, strSQL);
                // A bare throw keeps the original stack trace. The rollback, the list entry and
                // the log entry have already happened by then.
                if (!bHandleErrors) throw;
                return null;
            }
        }
    }
}
