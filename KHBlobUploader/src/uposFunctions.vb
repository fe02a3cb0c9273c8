''' <summary>
''' Wraps rows from several database tables as typed objects and writes status changes back to them.
''' Each class pairs a shared loader with instance methods: the loader calls a data-access function,
''' copies every row of the first returned table into a new object and returns the list, while
''' SetStatus (and AddDeletedItem) sends that object's key fields back through another data-access
''' function. Failures are written to the event log and swallowed, so callers see an empty list or a
''' False result instead of an exception. Callers are expected to load a list first and then update
''' each item, because the updates depend on the key properties the loader filled in.
''' </summary>
Public Class Document
    Public Property MatterUniqueID As Integer
    Public Property TrackReference As Integer
    Public Property Version As Integer
    Public Property FilePath As String
    Public Property CurrentVersion As Boolean
    ''' <summary>
    ''' Retrieve a list of the next documents to use from the UPOS table
    ''' </summary>
    Public Shared Function GetDocuments() As List(Of Document)
        ' The list is created before any call that can fail, so every exit path returns a non-null
        ' list and callers can loop over the result without checking for Nothing.
        Dim oDocuments As New List(Of Document)

        Dim dsDocuments As DataSet = Nothing
        Try
            ' Any exception from the data call is logged and turned into an empty list, so to the
            ' caller a database failure looks the same as having no work to do.
            dsDocuments = GetNextDocuments()
        Catch ex As Exception
            WriteEventLogError("GetNextDocuments Error", ex)
            Return oDocuments
        End Try

        ' Nothing and a table with no rows both produce an empty list, but each writes a different
        ' event log message, which is the only way to tell the two cases apart afterwards.
        If dsDocuments Is Nothing Then
            ' No documents to process
            WriteEventLogEntry("No documents returned, no error raised", EventLogEntryType.Information)
            Return oDocuments
        End If

        ' Only the first table is read. Each named column must exist and hold a value convertible
        ' to its property type; a DBNull or a missing column throws during the implicit
        ' conversion, and nothing in this method catches it.
        For Each dr As DataRow In dsDocuments.Tables(0).Rows
            Dim oRecord As New Document
            oRecord.MatterUniqueID = dr("MatterUniqueID")
            oRecord.TrackReference = dr("TrackReference")
            oRecord.Version = dr("Version")
            oRecord.FilePath = dr("FilePath")
            oRecord.CurrentVersion = dr("CurrentVersion")

            oDocuments.Add(oRecord)
        Next dr

        ' This branch only adds a log entry; both paths return the same empty list.
        If oDocuments.Count = 0 Then
            ' No new documents to process
            WriteEventLogEntry("No documents found. Are all documents processed, perhaps?", EventLogEntryType.Information)
            Return oDocuments
        End If

        Return oDocuments
    End Function
    ''' <summary>
    ''' Set the document status
    ''' </summary>
    Public Function SetStatus(nStatus As Integer, sError As String)
        ' With no declared return type the function returns Object: whatever UpdateDocumentStatus
        ' returns, or False after an exception. The row is identified by TrackReference and
        ' Version together, so both must still hold the values the loader set.
        Try
            Return UpdateDocumentStatus(TrackReference, Version, nStatus, sError)
        Catch ex As Exception
            ' Each fallback writes a shorter message in case building or writing the fuller one
            ' fails. If even the plainest message cannot be written, End stops the whole process
            ' rather than returning.
            Try
                WriteEventLogError("Error trying to set status for Trackreference " & TrackReference.ToString() & ", Version  " & Version.ToString(), ex)
            Catch
                Try
                    WriteEventLogEntry("Error trying to set status for Trackreference " & TrackReference.ToString() & ", Version  " & Version.ToString() & ", Unknown Error", EventLogEntryType.Error)
                Catch
                    Try
                        WriteEventLogEntry("Error trying to set status, Unknown Error", EventLogEntryType.Error)
                    Catch
                        End
                    End Try
                End Try
            End Try

        End Try
        ' Reached only after the update call has thrown and one of the log writes has succeeded.
        Return False
    End Function

End Class
Public Class Precedent
    Public Property Status As Integer
    Public Property Precedent As Integer
    Public Property FilePath As String
    Public Property TemplatePath As String
    ''' <summary>
    ''' Retrieve a list of precedents to use from the UPOS table
    ''' </summary>
    Public Shared Function GetPrecedents() As List(Of Precedent)
        Dim oPrecedents As New List(Of Precedent)

        Dim dsPrecedents As DataSet = Nothing
        Try
            ' Takes no arguments, so the list covers whatever set the data function returns rather
            ' than a batch picked by the caller.
            dsPrecedents = GetAllPrecedents()
        Catch ex As Exception
            WriteEventLogError("GetAllPrecedents Error", ex)
            Return oPrecedents
        End Try

        If dsPrecedents Is Nothing Then
            ' No Precedents to process
            WriteEventLogEntry("No precedents returned, no error raised", EventLogEntryType.Information)
            Return oPrecedents
        End If

        For Each dr As DataRow In dsPrecedents.Tables(0).Rows
            Dim oRecord As New Precedent
            oRecord.Status = dr("Status")
            ' This property has the same name as its class; inside the class's instance members,
            ' the bare name Precedent refers to this Integer, which SetStatus uses as the row key.
            oRecord.Precedent = dr("Precedent")
            oRecord.FilePath = dr("FilePath")
            oRecord.TemplatePath = dr("TemplatePath")

            oPrecedents.Add(oRecord)
        Next dr

        If oPrecedents.Count = 0 Then
            ' No new Precedents to process
            WriteEventLogEntry("No precedents found. Are all precedents processed, perhaps?", EventLogEntryType.Information)
            Return oPrecedents
        End If

        Return oPrecedents
    End Function
    ''' <summary>
    ''' Set the Precedent status
    ''' </summary>
    Public Function SetStatus(nStatus As Integer, sError As String)
        Try
            ' The update is keyed on the Precedent number alone, with no version.
            Return UpdatePrecedentStatus(Precedent, nStatus, sError)
        Catch ex As Exception
            Try
                WriteEventLogError("Error trying to set status for Precedent " & Precedent.ToString(), ex)
            Catch
                Try
                    WriteEventLogEntry("Error trying to set status for Precedent " & Precedent.ToString() & ", Unknown Error", EventLogEntryType.Error)
                Catch
                    Try
                        WriteEventLogEntry("Error trying to set status, Unknown Error", EventLogEntryType.Error)
                    Catch
                        End
                    End Try
                End Try
            End Try

        End Try
        Return False
    End Function
End Class
Public Class Brief
    Public Property Status As Integer
    Public Property TrackReference As Integer
    Public Property Modified As DateTime
    Public Property FilePath As String
    Public Property BriefPath As String
    ''' <summary>
    ''' Retrieve a list of next 50 briefs to process in the UPOS table
    ''' </summary>
    Public Shared Function GetNext50Briefs() As List(Of Brief)
        Dim oBriefs As New List(Of Brief)

        Dim dsData As DataSet = Nothing
        Try
            ' The call is qualified with Globals because the bare name GetNext50Briefs, used
            ' inside this class, would resolve to this shared method itself and recurse.
            dsData = Globals.GetNext50Briefs()
        Catch ex As Exception
            WriteEventLogError("GetNext50Briefs Error", ex)
            Return oBriefs
        End Try

        If dsData Is Nothing Then
            ' No briefs to process
            WriteEventLogEntry("No briefs to process. All Ok.", EventLogEntryType.Information)
            Return oBriefs
        End If

        ' The Status column is not copied, so Status stays 0 on every Brief this loader returns.
        For Each dr As DataRow In dsData.Tables(0).Rows
            Dim oRecord As New Brief
            oRecord.TrackReference = dr("TrackReference")
            oRecord.Modified = dr("Modified")
            oRecord.FilePath = dr("FilePath")
            oRecord.BriefPath = dr("BriefPath")

            oBriefs.Add(oRecord)
        Next dr

        If oBriefs.Count = 0 Then
            ' No briefs to process
            WriteEventLogEntry("No briefs found. Are all briefs processed, perhaps?", EventLogEntryType.Information)
            Return oBriefs
        End If

        Return oBriefs
    End Function
    ''' <summary>
    ''' Set the Brief status
    ''' </summary>
    Public Function SetStatus(nStatus As Integer, sError As String)
        Try
            ' Unlike Document, the update is keyed on TrackReference alone, so every version under
            ' that reference is treated as one brief.
            Return UpdateBriefStatus(TrackReference, nStatus, sError)
        Catch ex As Exception
            Try
                WriteEventLogError("Error trying to set status for Brief " & TrackReference.ToString(), ex)
            Catch
                Try
                    WriteEventLogEntry("Error trying to set status for Brief " & TrackReference.ToString() & ", Unknown Error", EventLogEntryType.Error)
                Catch
                    Try
                        WriteEventLogEntry("Error trying to set status, Unknown Error", EventLogEntryType.Error)
                    Catch
                        End
                    End Try
                End Try
            End Try

        End Try
        Return False
    End Function

End Class
Public Class DeletedItem
    Public Property TrackReference As Integer
    Public Property BlobPath As String
    Public Property FilePath As String
    ''' <summary>
    ''' Retrieve a list of all of the deleted items available in the table
    ''' </summary>
    Public Shared Function ListDeletedItems(bFullSet As Boolean) As List(Of DeletedItem)
        Dim oItems As New List(Of DeletedItem)

        Dim dsItems As DataSet = Nothing
        Try
            ' The call is qualified with Globals for the same reason as GetNext50Briefs; bFullSet
            ' is passed through unchanged and only the data function decides what it selects.
            dsItems = Globals.ListDeletedItems(bFullSet)
        Catch ex As Exception
            WriteEventLogError("ListDeletedItems Error", ex)
            Return oItems
        End Try

        If dsItems Is Nothing Then
            ' No Deleted Items to process
            WriteEventLogEntry("No deleted items to process. All Ok.", EventLogEntryType.Information)
            Return oItems
        End If

        For Each dr As DataRow In dsItems.Tables(0).Rows
            Dim oRecord As New DeletedItem
            ' BlobPath is filled here for the caller's use, but AddDeletedItem sends only
            ' TrackReference and FilePath.
            oRecord.TrackReference = dr("TrackReference")
            oRecord.BlobPath = dr("BlobPath")
            oRecord.FilePath = dr("FilePath")

            oItems.Add(oRecord)
        Next dr

        If oItems.Count = 0 Then
            ' No new Deleted Items to process
            WriteEventLogEntry("No deleted items found. Are all deleted items processed, perhaps?", EventLogEntryType.Information)
            Return oItems
        End If

        Return oItems
    End Function

    ''' <summary>
    ''' Set the Deleted Item status and error
    ''' </summary>
    Public Function SetStatus(nStatus As Integer, sError As String)
        Try
            Return UpdateDeletedItemStatus(TrackReference, nStatus, sError)
        Catch ex As Exception
            Try
                WriteEventLogError("Error trying to set status for Deleted Item " & TrackReference.ToString(), ex)
            Catch
                Try
                    WriteEventLogEntry("Error trying to set status for Deleted Item " & TrackReference.ToString() & ", Unknown Error", EventLogEntryType.Error)
                Catch
                    Try
                        WriteEventLogEntry("Error trying to set status, Unknown Error", EventLogEntryType.Error)
                    Catch
                        End
                    End Try
                End Try
            End Try

        End Try
        Return False
    End Function

    ''' <summary>
    ''' Add deleted item to the deleted items table
    ''' </summary>
    Public Function AddDeletedItem()
        Try
            ' The function returns the result of Globals.AddDeletedItem, or False after an
            ' exception, and uses the same fallback chain of log messages as SetStatus.
            Return Globals.AddDeletedItem(TrackReference, FilePath)
        Catch ex As Exception
            Try
                WriteEventLogError("Error trying to Add Deleted Item " & TrackReference.ToString(), ex)
            Catch
                Try
                    WriteEventLogEntry("Error trying to Add Deleted Item " & TrackReference.ToString() & ", Unknown Error", EventLogEntryType.Error)
                Catch
                    Try
                        WriteEventLogEntry("Error trying to Add Deleted Item, Unknown Error", EventLogEntryType.Error)
                    Catch
                        End
                    End Try
                End Try
            End Try

        End Try
        Return False

    End Function


End Class
Public Class DeletedItemVersion
    Public Property FilePath As String
    Public Property Version As Integer
    ''' <summary>
    ''' Retrieve a list of all of the deleted Item Versions available in the table
    ''' </summary>
    Public Shared Function ListDeletedItemVersions(nTrackReference As Integer) As List(Of DeletedItemVersion)
        Dim oVersions As New List(Of DeletedItemVersion)

        Dim dsVersions As DataSet = Nothing
        Try
            ' The versions returned are limited to the given track reference; no other filter is
            ' applied here.
            dsVersions = Globals.ListDeletedItemVersions(nTrackReference)
        Catch ex As Exception
            WriteEventLogError("ListDeletedItemVersions Error", ex)
            Return oVersions
        End Try

        ' Unlike the other loaders, a Nothing result here returns quietly without a log entry,
        ' while an empty table still logs a message worded for deleted items.
        If dsVersions Is Nothing Then
            ' No Deleted Item Versions to process
            Return oVersions
        End If

        For Each dr As DataRow In dsVersions.Tables(0).Rows
            Dim oRecord As New DeletedItemVersion
            oRecord.FilePath = dr("FilePath")
            ' Version must hold a value convertible to Integer; as in the other loaders, a failed
            ' conversion is not caught here.
            oRecord.Version = dr("Version")

            oVersions.Add(oRecord)
        Next dr

        If oVersions.Count = 0 Then
            ' No new Deleted Item Versions to process
            WriteEventLogEntry("No deleted items found. Are all deleted items processed, perhaps?", EventLogEntryType.Information)
            Return oVersions
        End If

        Return oVersions

    End Function
End Class
