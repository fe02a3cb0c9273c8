''' <summary>
''' Writes one entry to the Windows event log under the source KHBlobUploaderService in the custom
''' log KHBlobUploaderServiceLog. Each call first makes sure the source is registered to that log,
''' re-registering it if it is bound elsewhere, then opens the log, writes the entry and disposes
''' the log object. Failures in setup or writing are swallowed, so logging problems do not reach the
''' caller.
''' </summary>
Public Class Monitor
    Public Shared Sub WriteEventLogEntry(ByVal sEntry As String, ByVal nType As System.Diagnostics.EventLogEntryType)
        Dim oEventLog As System.Diagnostics.EventLog
        Dim oEventSourceData As System.Diagnostics.EventSourceCreationData
        Try
            If System.Diagnostics.EventLog.SourceExists("KHBlobUploaderService") = True Then
                'Check source to see if it is associated with the required log   
                Dim sCheckLogname As String = ""
                Try
                    ' If the lookup fails, the name stays empty, so the next check treats the
                    ' source as misplaced and deletes it.
                    sCheckLogname = System.Diagnostics.EventLog.LogNameFromSourceName("KHBlobUploaderService", System.Environment.MachineName)
                Catch
                End Try
                ' A source can belong to only one log, so it is removed here and recreated below
                ' under the required log.
                If sCheckLogname <> "KHBlobUploaderServiceLog" Then System.Diagnostics.EventLog.DeleteEventSource("KHBlobUploaderService")
            End If
            oEventSourceData = New System.Diagnostics.EventSourceCreationData("KHBlobUploaderService", "KHBlobUploaderServiceLog")
            'Check source. If it does not exist, create it.
            If System.Diagnostics.EventLog.SourceExists("KHBlobUploaderService") = False Then
                System.Diagnostics.EventLog.CreateEventSource(oEventSourceData)
            End If
        Catch
        End Try
        oEventLog = Nothing
        Try
            oEventLog = New System.Diagnostics.EventLog("KHBlobUploaderServiceLog", System.Environment.MachineName, "KHBlobUploaderService")

            oEventLog.WriteEntry(sEntry, nType)
        Catch ex As Exception
        End Try
        If oEventLog IsNot Nothing Then
            Try
                oEventLog.Dispose()
            Catch
            End Try
        End If
        oEventLog = Nothing
        System.GC.Collect()
    End Sub
End Class
