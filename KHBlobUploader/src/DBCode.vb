' Runs SQL text against a shared OLE DB connection taken from oKHD.EvlavelConnection, returning
' query results as a DataSet, a success flag for statements, or an integer from a scalar query.
' Each method first calls ReConnect and stops when it returns False, then reads the connection
' only when IsConnected is true, calling Disconnect if that read throws. Three of the four methods
' wrap their command in a transaction begun on that connection, committing after success and
' rolling back on failure. Errors raised while building or running the command are caught and
' turned into a Nothing, False or 0 result.
Option Explicit On

Imports System.Data.OleDb


Public Class DBCode
#Region "Data Access Functions"
    ''' <summary>
    ''' Fills a new DataSet inside a ReadUncommitted transaction with a 20-second command timeout,
    ''' and returns it, or Nothing on any caught failure.
    ''' </summary>
    Public Shared Function FillDataSetFromSQLStatement(ByVal strSQL As String) As DataSet
        If ReConnect() = False Then
            Return Nothing

        End If

        Dim PCon As OleDbConnection = Nothing
        Try
            ' If reading the connection throws and Disconnect then succeeds, PCon stays Nothing
            ' and the check below returns Nothing.
            If IsConnected() Then PCon = oKHD.EvlavelConnection
        Catch
            Try
                Disconnect()
            Catch
                Return Nothing

            End Try

        End Try
        If PCon Is Nothing Then Return Nothing

        ' ReadUncommitted lets this read see rows that other transactions have not yet committed.
        Dim Trans As OleDbTransaction = PCon.BeginTransaction(IsolationLevel.ReadUncommitted)
        Dim da As OleDbDataAdapter = Nothing
        Dim Ds As DataSet = Nothing

        Try
            da = New OleDbDataAdapter(strSQL, PCon)
            Ds = New DataSet

        Catch ex As Exception
            ' Each cleanup step has its own Try so that one failing Dispose or Rollback does not
            ' skip the steps after it.
            Try
                If Ds IsNot Nothing Then
                    Ds.Dispose()

                End If

            Catch

            End Try

            Try
                If da IsNot Nothing Then
                    da.Dispose()

                End If

            Catch

            End Try

            da = Nothing
            Ds = Nothing

            If Trans IsNot Nothing Then
                Try
                    Trans.Rollback()

                Catch

                End Try

                Try
                    Trans.Dispose()

                Catch

                End Try

                Trans = Nothing

            End If

            Return Nothing

        End Try

        If da Is Nothing Then
            Try
                If Ds IsNot Nothing Then
                    Ds.Dispose()

                End If

            Catch ex As Exception

            End Try

            Ds = Nothing

            If Trans IsNot Nothing Then
                Try
                    Trans.Rollback()

                Catch

                End Try

                Try
                    Trans.Dispose()

                Catch

                End Try

                Trans = Nothing

            End If

            Return Nothing

        End If

        Try
            ' The adapter's command must be enlisted in the pending transaction, since OLE DB
            ' refuses to run a command on a connection that has a pending transaction unless the
            ' command's Transaction is set.
            da.SelectCommand.Transaction = Trans
            da.SelectCommand.CommandTimeout = 20
            ' AddWithKey also loads primary key information, so filled tables have their
            ' PrimaryKey set and support Rows.Find.
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            ' Passthrough keeps source column names for columns that have no table mapping.
            da.MissingMappingAction = MissingMappingAction.Passthrough
            da.Fill(Ds)

            ' A failed commit is ignored here and the filled DataSet is still returned.
            If Trans IsNot Nothing Then
                Try
                    Trans.Commit()

                Catch

                End Try

                Try
                    Trans.Dispose()

                Catch

                End Try

                Trans = Nothing

            End If

            Try
                da.Dispose()

            Catch

            End Try

            da = Nothing

            ' The DataSet is returned undisposed, so the caller owns it and should dispose it.
            Return Ds

        Catch
            ' Reached when Fill or the command setup throws; the partly filled DataSet is
            ' discarded and the transaction rolled back.
            Try
                If Ds IsNot Nothing Then
                    Ds.Dispose()

                End If

            Catch

            End Try

            Try
                If da IsNot Nothing Then
                    da.Dispose()

                End If

            Catch

            End Try

            da = Nothing
            Ds = Nothing

            If Trans IsNot Nothing Then
                Try
                    Trans.Rollback()

                Catch

                End Try

                Try
                    Trans.Dispose()

                Catch

                End Try

                Trans = Nothing

            End If

            Return Nothing

        End Try

    End Function


    ''' <summary>
    ''' Same fill, timeout and schema settings as the method above, but no transaction is begun, so
    ''' there is nothing to commit or roll back.
    ''' </summary>
    Public Shared Function FillDataSetWithoutTransactionFromSQLStatement(ByVal strSQL As String) As DataSet
        If ReConnect() = False Then
            Return Nothing

        End If

        Dim PCon As OleDbConnection = Nothing
        Try
            If IsConnected() Then PCon = oKHD.EvlavelConnection
        Catch
            Try
                Disconnect()
            Catch
                Return Nothing

            End Try

        End Try

        Dim da As OleDbDataAdapter = Nothing
        Dim ds As DataSet = Nothing

        Try
            da = New OleDbDataAdapter(strSQL, PCon)
            ds = New DataSet

        Catch ex As Exception
            Try
                If ds IsNot Nothing Then
                    ds.Dispose()

                End If

            Catch

            End Try

            Try
                If da IsNot Nothing Then
                    da.Dispose()

                End If

            Catch

            End Try

            da = Nothing
            ds = Nothing

            Return Nothing

        End Try

        If da Is Nothing Then
            Try
                If ds IsNot Nothing Then
                    ds.Dispose()

                End If

            Catch ex As Exception

            End Try

            ds = Nothing

            Return Nothing

        End If

        Try
            da.SelectCommand.CommandTimeout = 20
            da.MissingSchemaAction = MissingSchemaAction.AddWithKey
            da.MissingMappingAction = MissingMappingAction.Passthrough
            da.Fill(ds)

            Try
                da.Dispose()

            Catch

            End Try

            da = Nothing

            ' Only the adapter is disposed; the DataSet passes to the caller.
            Return ds

        Catch
            Try
                If ds IsNot Nothing Then
                    ds.Dispose()

                End If

            Catch

            End Try

            Try
                If da IsNot Nothing Then
                    da.Dispose()

                End If

            Catch

            End Try

            da = Nothing
            ds = Nothing

            Return Nothing

        End Try

    End Function

    ''' <summary>
    ''' Runs a statement inside a transaction with a 300-second timeout and reports whether both
    ''' execution and commit succeeded.
    ''' </summary>
    Public Shared Function ExecuteNonQueryFromSQLStatement(ByVal strSQL As String) As Boolean
        If ReConnect() = False Then
            ' Returning Nothing from a Boolean function yields False, so every early exit reports
            ' failure.
            Return Nothing

        End If

        Dim PCon As OleDbConnection = Nothing
        Try
            If IsConnected() Then PCon = oKHD.EvlavelConnection
        Catch
            Try
                Disconnect()
            Catch
                Return Nothing

            End Try

        End Try
        If PCon Is Nothing Then Return Nothing

        Dim Trans As OleDbTransaction = PCon.BeginTransaction
        Dim cmdUpdate As OleDbCommand = Nothing

        Try
            cmdUpdate = New OleDbCommand(strSQL, PCon)
            cmdUpdate.CommandTimeout = 300
            cmdUpdate.Transaction = Trans
            cmdUpdate.ExecuteNonQuery()
            ' If Commit throws, control moves to the Catch, which disposes the command and then
            ' attempts a rollback.
            Trans.Commit()

            Try
                Trans.Dispose()

            Catch

            End Try

            Try
                cmdUpdate.Dispose()

            Catch

            End Try

        Catch ex As Exception
            Try
                cmdUpdate.Dispose()

            Catch

            End Try

            Try
                Trans.Rollback()

            Catch

            End Try

            Try
                Trans.Dispose()

            Catch

            End Try

            Return Nothing

        End Try

        ' The affected-row count from ExecuteNonQuery is not used; True only means no exception
        ' occurred.
        Return True

    End Function

    ''' <summary>
    ''' Runs a query in a transaction with a 300-second timeout and returns the first column of the
    ''' first row as an Integer.
    ''' </summary>
    Public Shared Function ExecuteScalarFromSQLStatement(ByVal strSQL As String) As Integer
        ' Nothing for an Integer is 0, which is also the value every early exit returns.
        Dim RowCount As Integer = Nothing

        If ReConnect() = False Then
            Return Nothing

        End If

        Dim PCon As OleDbConnection = Nothing
        Try
            If IsConnected() Then PCon = oKHD.EvlavelConnection
        Catch
            Try
                Disconnect()
            Catch
                Return Nothing

            End Try

        End Try
        If PCon Is Nothing Then Return Nothing

        Dim Trans As OleDbTransaction = PCon.BeginTransaction
        Dim cmdUpdate As OleDbCommand = Nothing

        Try
            cmdUpdate = New OleDbCommand(strSQL, PCon)
            cmdUpdate.Transaction = Trans
            cmdUpdate.CommandTimeout = 300
            ' CInt rounds fractional values to the nearest even number, so 2.5 gives 2 and 3.5
            ' gives 4; an empty result makes ExecuteScalar return Nothing, which CInt turns into
            ' 0, while a DBNull value throws and is caught below.
            RowCount = CInt(cmdUpdate.ExecuteScalar())
            ' Committing makes any changes the scalar statement made persist, in the same way as
            ' the non-query method.
            Trans.Commit()

            Try
                Trans.Dispose()

            Catch

            End Try

            Try
                cmdUpdate.Dispose()

            Catch

            End Try

        Catch ex As Exception
            Try
                cmdUpdate.Dispose()

            Catch

            End Try

            Try
                Trans.Rollback()

            Catch

            End Try

            Try
                Trans.Dispose()

            Catch

            End Try

            ' A caught failure returns 0, the same value as a scalar that is genuinely zero.
            Return Nothing

        End Try

        Return RowCount

    End Function
#End Region

End Class
