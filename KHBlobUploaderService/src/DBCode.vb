''' <summary>
''' Runs a SQL query through an OLE DB data adapter and returns a new DataSet, either inside a
''' read-uncommitted transaction on the given connection or with no transaction. Both functions
''' build the adapter and DataSet, set a 20-second timeout and key-aware schema loading, fill, then
''' dispose the adapter. Any exception is swallowed, the objects are disposed and Nothing is
''' returned, so callers must test the result for Nothing rather than catch exceptions.
''' </summary>
Public Class DBCode

    ''' <summary>
    ''' oConn must already be open, because BeginTransaction needs an open connection, and that call
    ''' sits outside the Try, so its exception reaches the caller instead of becoming Nothing.
    ''' </summary>
    Public Shared Function FillDataSetFromSQLStatement(ByVal oConn As OleDb.OleDbConnection, ByVal strSQL As String) As DataSet
        Dim dta As OleDb.OleDbDataAdapter = Nothing
        Dim dts As DataSet = Nothing
        ' ReadUncommitted lets the query read rows that other transactions have not committed, so
        ' it does not wait on their locks.
        Dim trn As OleDb.OleDbTransaction = oConn.BeginTransaction(IsolationLevel.ReadUncommitted)

        Try
            dta = New OleDb.OleDbDataAdapter(strSQL, oConn)
            dts = New DataSet()
        Catch ex As Exception
            Try
                If Not dts Is Nothing Then dts.Dispose()
            Catch
            End Try
            Try
                If Not dta Is Nothing Then dta.Dispose()
            Catch
            End Try
            dta = Nothing
            dts = Nothing
            If Not trn Is Nothing Then
                Try
                    trn.Rollback()
                Catch : End Try
                Try
                    trn.Dispose()
                Catch : End Try
                trn = Nothing
            End If
            Return Nothing
        End Try
        If dta Is Nothing Then
            Try
                If Not dts Is Nothing Then dts.Dispose()
            Catch ex As Exception
            End Try
            dts = Nothing
            If Not trn Is Nothing Then
                Try
                    trn.Rollback()
                Catch : End Try
                Try
                    trn.Dispose()
                Catch : End Try
                trn = Nothing
            End If
            Return Nothing
        Else
            Try
                ' OLE DB refuses to run a command on a connection with a pending local transaction
                ' unless the command is enlisted in it.
                dta.SelectCommand.Transaction = trn
                dta.SelectCommand.CommandTimeout = 20
                ' AddWithKey loads primary key information so the filled tables get PrimaryKey
                ' set, and Passthrough keeps the source column names.
                dta.MissingSchemaAction = MissingSchemaAction.AddWithKey
                dta.MissingMappingAction = MissingMappingAction.Passthrough
                dta.Fill(dts)
                ' A failed commit is ignored and the already filled DataSet is still returned.
                If Not trn Is Nothing Then
                    Try
                        trn.Commit()
                    Catch
                    End Try
                    Try
                        trn.Dispose()
                    Catch : End Try
                    trn = Nothing
                End If
                Try
                    dta.Dispose()
                Catch : End Try
                dta = Nothing
            Catch ex As Exception
                Try
                    If Not dts Is Nothing Then dts.Dispose()
                Catch : End Try
                Try
                    If Not dta Is Nothing Then dta.Dispose()
                Catch
                End Try
                dta = Nothing
                dts = Nothing
                If Not trn Is Nothing Then
                    Try
                        trn.Rollback()
                    Catch : End Try
                    Try
                        trn.Dispose()
                    Catch : End Try
                    trn = Nothing
                End If
                Return Nothing
            End Try
            Return dts
        End If
    End Function

    ''' <summary>
    ''' Fill opens a closed oConn for the call and closes it again, and leaves an open one open.
    ''' </summary>
    Public Shared Function FillDataSetWithoutTransactionFromSQLStatement(ByVal oConn As OleDb.OleDbConnection, ByVal strSQL As String) As DataSet
        Dim dta As OleDb.OleDbDataAdapter = Nothing
        Dim dts As DataSet = Nothing
        Try
            dta = New OleDb.OleDbDataAdapter(strSQL, oConn)
            dts = New DataSet()
        Catch ex As Exception
            Try
                If Not dts Is Nothing Then dts.Dispose()
            Catch
            End Try
            Try
                If Not dta Is Nothing Then dta.Dispose()
            Catch
            End Try
            dta = Nothing
            dts = Nothing
            Return Nothing
        End Try
        If dta Is Nothing Then
            Try
                If Not dts Is Nothing Then dts.Dispose()
            Catch ex As Exception
            End Try
            dts = Nothing
            Return Nothing
        Else
            Try
                ' CommandTimeout is in seconds, so a query running past 20 seconds fails and the
                ' function returns Nothing.
                dta.SelectCommand.CommandTimeout = 20
                dta.MissingSchemaAction = MissingSchemaAction.AddWithKey
                dta.MissingMappingAction = MissingMappingAction.Passthrough
                dta.Fill(dts)
                Try
                    dta.Dispose()
                Catch
                End Try
                dta = Nothing
            Catch ex As Exception
                Try
                    If Not dts Is Nothing Then dts.Dispose()
                Catch
                End Try
                Try
                    If Not dta Is Nothing Then dta.Dispose()
                Catch
                End Try
                dta = Nothing
                dts = Nothing
                Return Nothing
            End Try
            Return dts
        End If
    End Function

End Class
