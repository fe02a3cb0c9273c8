/*
 * Keeps one shared OleDb connection per object and uses it to run SQL, either loading a query's
 * first result table into a row cursor or executing a statement without results. EvlavelConnection
 * returns the stored connection while it is open, otherwise builds a new one from
 * msConnectionString and stores it in moConn. GetSQLTable and RunSQLCommand both obtain their
 * connection from it. When a step fails they call CloseConnection, reconnect and retry the step
 * once. GetSQLTable leaves its result in moTable, moRow and mnTableRowIndex, which ReadFirst,
 * ReadNext and RowItemString then read and advance. Each step calls SetKHError before it runs and
 * ClearKHError only when it succeeds, and caught exceptions are collected in moExceptionList or
 * appended to msError.
 */
using System;
using System.Collections.Generic;

namespace GalvoNix
{
    public partial class KHData : IDisposable
    {
        /// <summary>
        /// Returns the open connection stored in moConn, or opens and stores a new one; returns
        /// null when the connection string is empty, contains "tcp:;", or cannot be opened. Every
        /// caller in this class checks for null before going on.
        /// </summary>
        public System.Data.OleDb.OleDbConnection EvlavelConnection()
        {
            System.Data.OleDb.OleDbConnection oResult;
            bool bExceptionOccurred;

            //if there is already a connection open, return it
            if (moConn != null)
            {
                // The stored connection is reused only when its State is exactly Open; any other
                // state sends it to the teardown below.
                if (moConn.State == System.Data.ConnectionState.Open)
                {
                    ClearKHError();
                    return moConn;
                }
                else
                {
                    //connection exists but not open, dispose it and create new connection
                    SetKHError(KHErrorCodes.ConnectionFailure, "Connection closed or broken");
                    // Close, Dispose and clearing the field each run in their own try block, so
                    // one failure does not stop the rest. The exceptions are kept in
                    // moExceptionList, which ExceptionList returns.
                    try
                    {
                        moConn.Close();
                    }
                    catch (Exception exCloseConn)
                    {
                        moExceptionList.Add(exCloseConn);
                    }
                    try
                    {
                        moConn.Dispose();
                    }
                    catch (Exception exDisposeConn)
                    {
                        moExceptionList.Add(exDisposeConn);
                    }
                    try
                    {
                        moConn = null;
                    }
                    catch (Exception exSetNullConn)
                    {
                        moExceptionList.Add(exSetNullConn);
                    }
                }
            }
            else
            {
                // When no connection was stored, this error is in place before the connection
                // string is checked, so an empty string returns null with this text. For a broken
                // stored connection, the text "Connection closed or broken" stays instead.
                SetKHError(KHErrorCodes.ConnectionFailure, "Invalid connection string");
            }


            // Both early returns happen after any old connection has been released, so moConn is
            // null whenever null is returned here.
            if (string.IsNullOrEmpty(msConnectionString)) return null;
            if (msConnectionString.IndexOf("tcp:;") > -1) return null;

            //initialize variable
            oResult = null;

            //open connection
            bExceptionOccurred = false;
            try
            {
                // The error is set before opening, so any failure below leaves it in place. It is
                // cleared only when a connection is stored. The stored text includes the
                // connection string with its password masked.
                SetKHError(KHErrorCodes.ConnectionFailure, "Connection failed: " + System.Text.RegularExpressions.Regex.Replace(msConnectionString, "(Password|Pwd)=[^;]*", "$1=*****", System.Text.RegularExpressions.RegexOptions.IgnoreCase));
                // The connection object is assigned to oResult before Open is called, so a failure
                // in Open still leaves an object for the cleanup block below to dispose.
                oResult = new System.Data.OleDb.OleDbConnection();
                oResult.ConnectionString = msConnectionString;
                oResult.Open();
            }
            catch (Exception exConnect)
            {
                if (exConnect.Message != null)
                {
                    // The text after "IP address '" up to the next single quote is copied into
                    // msAzureIP; the offset 12 is the length of that marker, quote included. If
                    // there is no closing quote, the inner Substring throws and the catch leaves
                    // msAzureIP as far as it got.
                    if (exConnect.Message.IndexOf("IP address '") > -1)
                    {
                        try
                        {
                            msAzureIP = exConnect.Message.Substring(exConnect.Message.IndexOf("IP address '") + 12);
                            msAzureIP = msAzureIP.Substring(0, msAzureIP.IndexOf("'"));
                        }
                        catch (Exception exAzureIP)
                        {
                            // ignore
                        }
                    }
                }
                // msAzureIP is never cleared in this method, so a value left by an earlier failed
                // connect also sets this message.
                if (!string.IsNullOrEmpty(msAzureIP)) msAzureError = "Client is not authorised to access the database";
                moExceptionList.Add(exConnect);
                bExceptionOccurred = true;
            }

            //check for failure
            if (bExceptionOccurred)
            {
                // Any half-opened connection is closed if open and then disposed, with every
                // failure ignored, so the method can return null without leaving an open handle
                // behind.
                try
                {
                    if (oResult != null)
                    {
                        try
                        {
                            if (oResult.State == System.Data.ConnectionState.Open)
                                oResult.Close();
                        }
                        catch (Exception exCloseResult)
                        {
                            // close failed, ignore
                        }
                        try
                        {
                            oResult.Dispose();
                        }
                        catch (Exception exDisposeResult)
                        {
                            // ignore
                        }
                    }
                }
                catch (Exception exCheckResult)
                {
                    // ignore
                }
                oResult = null;
            }
            // From here on oResult is a connection whose Open call did not throw.
            if (oResult is null) return null;

            //set connection timeout
            try
            {
                // On each new connection the named stored procedure is run once, using
                // mnCommandTimeout as its command timeout. Any failure in building, running or
                // disposing the command is ignored, so the connection is still stored and
                // returned.
                if (oResult.State == System.Data.ConnectionState.Open)
                {
                    System.Data.OleDb.OleDbCommand oSetTimeout = null;
                    try
                    {
                        oSetTimeout = new System.Data.OleDb.OleDbCommand("[dbo].[ky_NETSPRemoveBlockers]", oResult);
                        oSetTimeout.CommandType = System.Data.CommandType.StoredProcedure;
                        oSetTimeout.CommandTimeout = mnCommandTimeout;
                    }
                    catch (Exception exSetTimeout)
                    {
                        try
                        {
                            oSetTimeout.Dispose();
                            oSetTimeout = null;
                        }
                        catch (Exception exDisposeTimeout)
                        {
                            // ignore
                        }
                    }
                    if (oSetTimeout != null)
                    {
                        try
                        {
                            oSetTimeout.ExecuteNonQuery();
                        }
                        catch (Exception exExecTimeout)
                        {
                            // ignore
                        }
                        try
                        {
                            oSetTimeout.Dispose();
                        }
                        catch (Exception exDisposeTimeout2)
                        {
                            // ignore
                        }
                        oSetTimeout = null;
                    }
                 }
            }
            catch (Exception exOuterTimeout)
            {
                // ignore
            }

            //clear error
            ClearKHError();

            //save connection to object variable and return
            moConn = oResult;
            // Reached only after a successful Open; the new connection stays in moConn and is
            // reused by later calls until CloseConnection or a broken state releases it.
            return oResult;
        }

        /// <summary>
        /// Runs strSQL and keeps the first returned table in moTable, with moRow on its first row,
        /// or null if the table is empty. Returns true when a table was loaded, even one with no
        /// rows, so callers use ReadFirst or moRow to find whether rows exist. Returns false on any
        /// failure, after at most one reconnect and retry for building the adapter and one for
        /// filling it.
        /// </summary>
        public bool GetSQLTable(string strSQL)
        {
            System.Data.OleDb.OleDbConnection oConn;
            System.Data.OleDb.OleDbDataAdapter oSQLAdapter;
            System.Data.DataSet tdsTable;

            // The previous result is dropped before anything else, so a false return always leaves
            // no table and no current row.
            if (moRow != null)
            {
                try
                {
                    moRow = null;
                }
                catch (Exception exClearRow)
                {
                }
            }
            if (moTable != null)
            {
                try
                {
                    moTable.Dispose();
                    moTable = null;
                }
                catch (Exception exDisposeTable)
                {
                }
            }
            mnTableRowIndex = 0;

            // The shared connection is used. A null return means the connection failed, and the
            // error set inside EvlavelConnection is kept.
            oConn = EvlavelConnection();
            if (oConn is null) return false;

            oSQLAdapter = null;
            tdsTable = null;
            // This text stays in place if building the adapter fails; it is replaced by "Unable to
            // retrieve data" before the fill.
            SetKHError(KHErrorCodes.DataError, "Unable to run query");
            try
            {
                oSQLAdapter = new System.Data.OleDb.OleDbDataAdapter(strSQL, oConn);
                tdsTable = new System.Data.DataSet();
            }
            catch (Exception exCreateAdapter)
            {
                //ky-2842 - some form of failure
                //close existing connection
                try
                {
                    // CloseConnection also releases moConn, so the following EvlavelConnection
                    // call has to open a fresh connection instead of handing back the same one.
                    CloseConnection();
                }
                catch (Exception exCloseConn)
                {
                    // ignore
                }
                oConn = null;
                try
                {
                    oConn = EvlavelConnection();
                }
                catch (Exception exReopenConn)
                {
                    //stop if connection failed
                }
                if (oConn is null) return false;

                //retry command
                try
                {
                    oSQLAdapter = new System.Data.OleDb.OleDbDataAdapter(strSQL, oConn);
                    tdsTable = new System.Data.DataSet();
                }
                catch (Exception exRetryAdapter)
                {
                    // ky-2855 - add to error
                    msError += "\r\n" + exCreateAdapter.ToString() + " - " + exCreateAdapter.Message + "\r\n\r\n" + strSQL;
                    //dispose of objects and exit
                    try
                    {
                        tdsTable.Dispose();
                    }
                    catch (Exception exDisposeTdsTable)
                    {
                        // ignore
                    }
                    try
                    {
                        oSQLAdapter.Dispose();
                    }
                    catch (Exception exDisposeAdapter)
                    {
                        // ignore
                    }
                    oSQLAdapter = null;
                    tdsTable = null;
                    return false;
                }
            }

            if (oSQLAdapter is null)
            {
                try
                {
                    tdsTable.Dispose();
                }
                catch (Exception exDisposeTdsTableAdapterNull)
                {
                }
                tdsTable = null;
                return false;
            }

            //ky-2842 - added try/catch to update timeout section
            SetKHError(KHErrorCodes.DataError, "Unable to retrieve data");
            try
            {
                // AddWithKey brings primary key information from the source into the DataTable
                // schema, and Passthrough keeps the source column names as the table's column
                // names.
                oSQLAdapter.MissingSchemaAction = System.Data.MissingSchemaAction.AddWithKey;
                oSQLAdapter.MissingMappingAction = System.Data.MissingMappingAction.Passthrough;
                oSQLAdapter.Fill(tdsTable);
            }
            catch (Exception exFill1)
            {
                // The failed adapter and DataSet are disposed before the retry replaces them with
                // new objects built on a fresh connection.
                oSQLAdapter.Dispose();
                tdsTable.Dispose();
                //close existing connection
                try
                {
                    CloseConnection();
                }
                catch (Exception exCloseConn2)
                {
                    // ignore
                }
                // Unlike the first reconnect, this call is not wrapped in try, which matches
                // EvlavelConnection catching its own open failures and returning null.
                oConn = EvlavelConnection();
                if (oConn is null) return false;
                //retry command
                SetKHError(KHErrorCodes.DataError, "Unable to run query");
                try
                {
                    oSQLAdapter = new System.Data.OleDb.OleDbDataAdapter(strSQL, oConn);
                    tdsTable = new System.Data.DataSet();
                }
                catch (Exception exRetryAdapter2)
                {
                    //close existing connection
                    try
                    {
                        CloseConnection();
                    }
                    catch (Exception exCloseConn3)
                    {
                        // ignore
                    }
                    oConn = null;
                    try
                    {
                        oConn = EvlavelConnection();
                    }
                    catch (Exception exReopenConn2)
                    {
                        //stop if connection failed
                    }
                    if (oConn is null) return false;

                    //retry command
                    try
                    {
                        oSQLAdapter = new System.Data.OleDb.OleDbDataAdapter(strSQL, oConn);
                        tdsTable = new System.Data.DataSet();
                    }
                    catch (Exception exRetryAdapter3)
                    {
                        // ky-2855 - add to error
                        msError += "\r\n" + exRetryAdapter2.ToString() + " - " + exRetryAdapter2.Message + "\r\n\r\n" + strSQL;
                        try
                        {
                            tdsTable.Dispose();
                        }
                        catch (Exception exDisposeTdsTable2)
                        {
                            // ignore
                        }
                        try
                        {
                            oSQLAdapter.Dispose();
                        }
                        catch (Exception exDisposeAdapter2)
                        {
                            // ignore
                        }
                        oSQLAdapter = null;
                        tdsTable = null;
                        return false;
                    }
                }

                if (oSQLAdapter is null)
                {
                    try
                    {
                        tdsTable.Dispose();
                    }
                    catch (Exception exDisposeTdsTable3)
                    {
                    }
                    tdsTable = null;
                    return false;
                }

                try
                {
                    oSQLAdapter.MissingSchemaAction = System.Data.MissingSchemaAction.AddWithKey;
                    oSQLAdapter.MissingMappingAction = System.Data.MissingMappingAction.Passthrough;
                    oSQLAdapter.Fill(tdsTable);
                }
                catch (Exception exFillRetry)
                {
                    // ky-2841 - add exception to error message
                    msError += "\r\n" + exFillRetry.ToString() + " - " + exFillRetry.Message + "\r\n\r\n" + strSQL;
                    //dispose of objects and exit
                    tdsTable = null;
                    // msError receives the full exception text and the SQL text, so the statement
                    // can be seen there after a false return.
                    oSQLAdapter.Dispose();
                    oSQLAdapter = null;
                    return false;
                }
            }

            // The adapter is no longer needed once Fill has run; the rows stay in the DataTable.
            oSQLAdapter.Dispose();
            oSQLAdapter = null;

            //check for returned data
            if (tdsTable.Tables.Count == 0)
            {
                // A batch that returns no result set gives an empty DataSet, and that case is
                // reported as a failure with this message.
                SetKHError(KHErrorCodes.DataError, "No tables returned");
                tdsTable.Dispose();
                return false;
            }
            else
            {
                // Only the first table is kept; any further result sets from a multi-statement
                // batch are dropped with the DataSet.
                moTable = tdsTable.Tables[0];
                mnTableRowIndex = 0;
                // For an empty table moRow stays null, which RowItemString treats by falling back
                // to the table, where the index check returns an empty string.
                if (moTable.Rows.Count > 0)
                {
                    try
                    {
                        moRow = moTable.Rows[0];
                    }
                    catch (Exception exSetRow)
                    {
                    }
                }
                tdsTable.Dispose();
                ClearKHError();
                return true;
            }
        }

        /// <summary>
        /// Puts the cursor back on the first row of the loaded table and makes it the current row.
        /// Returns false when no table is loaded or the table has no rows; in the empty case the
        /// table is also disposed, so later ReadNext and RowItemString calls find none.
        /// </summary>
        public bool ReadFirst()
        {
            int totalRows;

            // Cleared first so that every false return leaves no current row.
            moRow = null;

            if (moTable is null)
            {
                mnTableRowIndex = 0;
                return false;
            }
            else
            {
                totalRows = 0;
                try
                {
                    // If counting the rows throws, totalRows stays 0 and the table is treated as
                    // empty.
                    totalRows = moTable.Rows.Count;
                }
                catch (Exception exCount)
                {
                }
                if (totalRows == 0)
                {
                    try
                    {
                        moTable.Dispose();
                        moTable = null;
                        mnTableRowIndex = 0;
                    }
                    catch (Exception exDisposeEmpty)
                    {
                    }
                    return false;
                }
                else
                {
                    mnTableRowIndex = 0;
                    moRow = moTable.Rows[mnTableRowIndex];
                    return true;
                }
            }
        }

        /// <summary>
        /// Moves to the next row and returns a boxed bool. At the last row it disposes the table
        /// and clears it, so the cursor cannot be started again without a new GetSQLTable. For
        /// example, with 3 rows the index goes 0 to 1 (true), 2 (true), then 3 (false, table
        /// released).
        /// </summary>
        public object ReadNext()
        {
            int totalRows;

            moRow = null;

            if (moTable is null)
            {
                mnTableRowIndex = 0;
                return false;
            }
            else
            {
                totalRows = 0;
                try
                {
                    totalRows = moTable.Rows.Count;
                }
                catch (Exception exCount2)
                {
                }
                // The index is raised before the bounds check, so on an empty table it becomes 1,
                // which is not less than 0, and the call returns false straight away.
                mnTableRowIndex += 1;
                if (mnTableRowIndex >= totalRows)
                {
                    try
                    {
                        moTable.Dispose();
                        moTable = null;
                        mnTableRowIndex = 0;
                    }
                    catch (Exception exDisposeDone)
                    {
                    }
                    return false;
                }
                else
                {
                    moRow = moTable.Rows[mnTableRowIndex];
                    return true;
                }
            }
        }

        /// <summary>
        /// Returns the named column of the current row as a string, with "" for a null database
        /// value and a DateTime as 17 digits running from year to milliseconds with no separators.
        /// </summary>
        public object RowItemString(string sItemName)
        {
            string result;
            if (moRow != null)
            {
                try
                {
                    result = "";
                    // Reading an unknown column name throws here; the catch then falls through to
                    // reading by mnTableRowIndex from moTable.
                    object item = moRow[sItemName];
                    if (item.GetType().ToString() == "System.DBNull")
                    {
                        result = "";
                    }
                    else if (item.GetType().ToString() == "System.DateTime")
                    {
                        DateTime dtValue = Convert.ToDateTime(item);
                        // Only this path gives the fixed digit format; the table fallback below
                        // uses plain ToString, so the same DateTime value can come back in a
                        // different form.
                        result = dtValue.ToString("yyyyMMddHHmmssfff");
                    }
                    else
                    {
                        result = item.ToString();
                    }
                    return result;
                }
                catch (Exception exRowItemString)
                {
                    // fallthrough to table-based access
                }
            }

            // The fallback runs when there is no current row or reading it threw.
            if (moTable is null)
            {
                mnTableRowIndex = 0;
                return "";
            }
            else
            {
                int totalRows = 0;
                try
                {
                    totalRows = moTable.Rows.Count;
                }
                catch (Exception exCountItem)
                {
                }
                // An index at or past the end disposes the table, just as ReadNext does at the
                // end, so a later read finds no table.
                if (mnTableRowIndex >= totalRows)
                {
                    try
                    {
                        moTable.Dispose();
                        moTable = null;
                        mnTableRowIndex = 0;
                    }
                    catch (Exception exDisposeItem)
                    {
                    }
                    return "";
                }
                else
                {
                    string tableValue = "";
                    try
                    {
                        // Any failure here, for example an unknown column, leaves the result as an
                        // empty string.
                        tableValue = moTable.Rows[mnTableRowIndex][sItemName].ToString();
                    }
                    catch (Exception exTableItem)
                    {
                    }
                    return tableValue;
                }
            }
        }

        /// <summary>
        /// Executes strSQL with no result set and returns true when it runs. Returns false only
        /// when reconnecting fails; failures in building or running the command are logged with
        /// LogError, appended to msError and then thrown.
        /// </summary>
        public bool RunSQLCommand(string strSQL)
        {
            System.Data.OleDb.OleDbConnection oConn;
            System.Data.OleDb.OleDbCommand oSQLCommand = null;

            // A null connection returns false with the error left by EvlavelConnection; this is
            // the only path that returns false before the retry.
            oConn = EvlavelConnection();
            if (oConn is null) return false;

            // The error text is set before each stage, so when an exception escapes, the text
            // matches the stage that threw.
            SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object");
            try
            {
                oSQLCommand = new System.Data.OleDb.OleDbCommand(strSQL, oConn);
            }
            catch (Exception exCreateCmd)
            {
                //ky-2855 - log the SQL to the server for analysis.
                try
                {
                    // LogError failures are swallowed, so the exception thrown below is always the
                    // one from building the command and never a logging error.
                    LogError(exCreateCmd, strSQL);
                }
                catch (Exception exLogError)
                {
                    // ignore
                }

                //ky-2855 - add exception text to error
                msError += "\r\n" + exCreateCmd.ToString() + " - " + exCreateCmd.Message;

                oSQLCommand = null;
                throw exCreateCmd;
            }

            SetKHError(KHErrorCodes.CommandFailure, "Failed to execute command");
            try
            {
                oSQLCommand.CommandTimeout = mnCommandTimeout;
                oSQLCommand.ExecuteNonQuery();
            }
            catch (Exception ex)
            {
                oSQLCommand.Dispose();
                // On a connection that is still open, the statement reached the server and may
                // have taken effect, so it is logged and thrown, not run again.
                if (oConn.State == System.Data.ConnectionState.Open)
                {
                    try
                    {
                        LogError(ex, strSQL);
                    }
                    catch (Exception exLogErrorFirst)
                    {
                        // ignore
                    }
                    msError += "\r\n" + ex.ToString() + " - " + ex.Message;
                    throw;
                }
                //close existing connection
                try
                {
                    // A failed execute on a lost connection closes it, which also drops any
                    // table being read, then reconnects and runs the same SQL once more. If the
                    // reconnect fails the method returns false instead of throwing.
                    CloseConnection();
                }
                catch (Exception exCloseConn2)
                {
                    // ignore
                }

                // Reconnecting goes through the normal path, so the new connection is stored in
                // moConn and the stored procedure run there runs again for it.
                oConn = EvlavelConnection();
                if (oConn is null) return false;

                //retry command
                SetKHError(KHErrorCodes.CommandFailure, "Failed to create command object");
                try
                {
                    oSQLCommand = new System.Data.OleDb.OleDbCommand(strSQL, oConn);
                }
                catch (Exception exCreateCmdRetry)
                {
                    //ky-2855 - log the SQL to the server for analysis.
                    try
                    {
                        LogError(exCreateCmdRetry, strSQL);
                    }
                    catch (Exception exLogErrorRetry)
                    {
                        // ignore
                    }

                    //ky-2855 - add exception text to error
                    msError += "\r\n" + ex.ToString() + " - " + exCreateCmdRetry.Message;

                    oSQLCommand = null;
                    throw exCreateCmdRetry;
                }

                try
                {
                    oSQLCommand.CommandTimeout = mnCommandTimeout;
                    // This second attempt is the last one; a failure here is logged, appended to
                    // msError and thrown with no further reconnect.
                    oSQLCommand.ExecuteNonQuery();
                }
                catch (Exception exExecRetry)
                {
                    //ky-2855 - log the SQL to the server for analysis.
                    try
                    {
                        LogError(exExecRetry, strSQL);
                    }
                    catch (Exception exLogErrorExec)
                    {
                        // ignore
                    }

                    //ky-2855 - add exception text to error
                    msError += "\r\n" + exExecRetry.ToString() + " - " + exExecRetry.Message;

                    oSQLCommand.Dispose();
                    oSQLCommand = null;
                    throw exExecRetry;
                }
            }
            oSQLCommand.Dispose();
            oSQLCommand = null;
            ClearKHError();
            // The error state is cleared only after a successful execute, on either the first or
            // the retried attempt.
            return true;
        }

        /// <summary>
        /// Releases the cursor state and the shared connection. Table and connection steps each
        /// ignore their own exceptions, so one failing step does not stop the rest. When nothing is
        /// loaded or open, it only sets moRow to null.
        /// </summary>
        public void CloseConnection()
        {
            // The cursor is cleared before the connection is closed, so the loaded rows go away
            // along with it; ReadFirst and ReadNext return false afterwards until GetSQLTable runs
            // again.
            moRow = null;
            if (moTable != null)
            {
                try
                {
                    moTable.Dispose();
                }
                catch (Exception exDisposeTable)
                {
                }
                try
                {
                    moTable = null;
                }
                catch (Exception exNullTable)
                {
                }
            }
            // After this moConn is null, which makes the next EvlavelConnection call open a new
            // connection instead of reusing one.
            if (moConn != null)
            {
                try
                {
                    moConn.Close();
                }
                catch (Exception exCloseConn)
                {
                }
                try
                {
                    moConn.Dispose();
                }
                catch (Exception exDisposeConn)
                {
                }
                moConn = null;
            }
        }

        /// <summary>
        /// Returns the exceptions collected while opening and tearing down connections.
        /// </summary>
        public List<Exception> ExceptionList()
        {
            if (moExceptionList is null) return new List<Exception>();
            // The stored list itself is returned, so callers see later additions and can clear it.
            // When the field is null, a new empty list is returned instead and is not stored.
            return moExceptionList;
        }
    }
}
