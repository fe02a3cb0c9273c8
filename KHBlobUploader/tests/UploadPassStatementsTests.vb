''' <summary>
''' The statements of KHBlobUploader.SQL, read through ResCode and run through KHData in the order
''' that MyMain runs them, on a database filled with documents and their versions, precedents,
''' briefs and deleted items.
''' </summary>
Public Class UploadPassStatementsTests
    Implements IDisposable

    ''' <summary>
    ''' One connection serves the whole test, shared by Run, Rows and the direct RunSQLCommand
    ''' calls, and is disposed in Dispose.
    ''' </summary>
    Private ReadOnly oKHData As KHData

    ''' <summary>
    ''' Each test starts with three documents: document 1 is current at version 2 and has a version
    ''' 1 row, document 2 is a folder (Type FOL), and document 3 has an upper-case .DOCX path.
    ''' CreateTableIfNotExist and NewDocuments then queue them before the test body runs.
    ''' </summary>
    Public Sub New()
        Evlavel.InstallDatabaseAndConsole("kh_uploader_tests")
        oKHData = New KHData()
        Assert.Equal(0, oKHData.KHErrorCode())
        oKHData.RunSQLCommand("INSERT INTO dbo.Matters VALUES (10, 'M10');" &
            "INSERT INTO dbo.Documents (TrackReference, MatterUniqueID, FilePath, Type, CurrentVersion) VALUES (1, 10, '/share/1.docx', 'doc', 2), (2, 10, '/share/folder', 'FOL', 1), (3, 10, '/share/3.DOCX', 'doc', 1);" &
            "INSERT INTO dbo.DocumentVersions VALUES (1, 1, '/share/versions/1_1.doc'), (2, 1, '/share/folder');" &
            "INSERT INTO dbo.Precedents (FilePath, TemplatePath) VALUES ('/prec/letter.dotx', 'letters/letter.dotx');" &
            "INSERT INTO dbo.Briefs VALUES (7, '/share/briefs/7.tmp', 'briefs/7.tmp', '2024-01-02');")
        Run("CreateTableIfNotExist")
        Run("NewDocuments")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        oKHData.Dispose()
        Evlavel.RemoveConsole()
    End Sub

    ''' <summary>
    ''' A missing resource name makes GetSQLStatement return "", so the first assert fails with the
    ''' name as its message instead of running an empty command.
    ''' </summary>
    Private Sub Run(ByVal sName As String, ParamArray sValues As String())
        Dim sSQL As String = ResCode.GetSQLStatement(sName, sValues)
        Assert.False(String.IsNullOrEmpty(sSQL), sName)
        Assert.True(oKHData.RunSQLCommand(sSQL), sName)
    End Sub

    ''' <summary>Each row of the statement's result, as "column=value" joined by ";".</summary>
    Private Function Rows(ByVal sSQL As String, ParamArray sColumns As String()) As List(Of String)
        Dim oRows As New List(Of String)
        Assert.True(oKHData.GetSQLTable(sSQL), sSQL)
        ' An empty result gives an empty list; otherwise rows are read until ReadNext returns
        ' false, with columns in the order passed, which the expected strings rely on.
        If Not oKHData.ReadFirst() Then Return oRows
        Do
            oRows.Add(String.Join(";", sColumns.Select(Function(c) c & "=" & oKHData.RowItemString(c).ToString())))
        Loop While CBool(oKHData.ReadNext())
        Return oRows
    End Function

    Private Function Statement(ByVal sName As String, ParamArray sValues As String()) As String
        ' Unlike Run, nothing is checked or executed here, so tests can run queries or fill
        ' placeholders themselves.
        Return ResCode.GetSQLStatement(sName, sValues)
    End Function

    Private Function Queue() As List(Of String)
        Return Rows(Statement("GetAThousandDocumentsAndTheirVersions"), "MatterUniqueID", "TrackReference", "Version", "FilePath", "CurrentVersion")
    End Function

    <Fact>
    Public Sub DocumentsAndTheirVersionsAreQueuedAndMarked()
        ' Of these rows, only attachment (1, 1) and the link to matter 10 refer to rows that
        ' exist, and the three cleanup statements leave just those.
        oKHData.RunSQLCommand("INSERT INTO dbo.Diary (DiaryID) VALUES (1); INSERT INTO dbo.KHDiaryLink VALUES (1, 10), (1, 99); INSERT INTO dbo.Attachments (DiaryID, TrackReference) VALUES (1, 1), (1, 404), (2, 1)")
        Run("ClearOrphanedAttachments")
        Run("ClearOrphanedAttachments2")
        Run("FixDiaryMatters")
        Assert.Equal({"DiaryID=1;TrackReference=1"}, Rows("SELECT * FROM dbo.Attachments", "DiaryID", "TrackReference"))
        Assert.Equal({"MatterUniqueID=10"}, Rows("SELECT * FROM dbo.KHDiaryLink", "MatterUniqueID"))

        Run("RemoveOldTableVersion")
        Run("CreateTableIfNotExist")
        Run("CreateIX_StatusIfNotExist")
        ' PostgreSQL stores an unquoted index name in lower case, hence ix_status.
        Assert.Single(Rows("SELECT indexname FROM pg_indexes WHERE indexname = 'ix_status'", "indexname"))
        Run("ResetCurrentStatusForNewlyVersionedDocs")
        Run("DocumentReversion")
        Run("NewDocuments")
        Run("ReprocessDocuments")
        ' The folder, document 2, is not queued; document 1 is queued for both of its versions,
        ' with only version 2 flagged current.
        Assert.Equal({"MatterUniqueID=10;TrackReference=1;Version=1;FilePath=/share/versions/1_1.doc;CurrentVersion=False",
                      "MatterUniqueID=10;TrackReference=1;Version=2;FilePath=/share/1.docx;CurrentVersion=True",
                      "MatterUniqueID=10;TrackReference=3;Version=1;FilePath=/share/3.DOCX;CurrentVersion=True"}, Queue())

        ' SetBSTStatus, with its values put in as Globals.UpdateDocumentStatus does.
        oKHData.RunSQLCommand(Statement("SetBSTStatus").Replace("%01", "1").Replace("%02", "1").Replace("%03", "2").Replace("%04", "''").Replace("%05", "0"))
        ' In both calls %01 is the status, %02 the item, %03 the version and %04 an error text
        ' that already carries its quotes, while %05 is 0 here and 2 for the brief below. Status 1
        ' takes document 1 version 2 off the queue, and status 2 records an error on document 3.
        oKHData.RunSQLCommand(Statement("SetBSTStatus").Replace("%01", "2").Replace("%02", "3").Replace("%03", "1").Replace("%04", "'file not found'").Replace("%05", "0"))
        Assert.Equal({"TrackReference=1;Version=1"}, Rows(Statement("GetAThousandDocumentsAndTheirVersions"), "TrackReference", "Version"))
        Assert.Equal({"Status=2;ErrorText=file not found"}, Rows("SELECT * FROM dbo.BlobStorageTransferTable WHERE ItemID = 3", "Status", "ErrorText"))

        ' A new version: version 2 is kept apart and version 3 is current. Both are queued again,
        ' and the document in error is reprocessed.
        oKHData.RunSQLCommand("INSERT INTO dbo.DocumentVersions VALUES (1, 2, '/share/versions/1_2.docx'); UPDATE dbo.Documents SET CurrentVersion = 3 WHERE TrackReference = 1")
        Run("ResetCurrentStatusForNewlyVersionedDocs")
        Run("DocumentReversion")
        Run("NewDocuments")
        Run("ReprocessDocuments")
        Assert.Equal({"TrackReference=1;Version=1;CurrentVersion=False", "TrackReference=1;Version=2;CurrentVersion=False",
                      "TrackReference=1;Version=3;CurrentVersion=True", "TrackReference=3;Version=1;CurrentVersion=True"},
                     Rows(Statement("GetAThousandDocumentsAndTheirVersions"), "TrackReference", "Version", "CurrentVersion"))
        ' Four rows are to do: versions 1 to 3 of document 1, and document 3, whose error was
        ' reset. So nothing counts as done or in error.
        Assert.Equal({"OUTPUT=Blob storage transfer: 4 to do, 0 done, 0 in error, 0 deleted"}, Rows(Statement("StatusReport"), "OUTPUT"))
        Assert.Equal({"TOTALREMAINING=4"}, Rows(Statement("GetTotalRemaining"), "TOTALREMAINING"))
    End Sub

    <Fact>
    Public Sub AChangedOrMovedCurrentFileIsQueuedAgain()
        ' Every row is first marked done, so the queue then holds only what DocumentReversion
        ' sends back. Document 1 returns for its newer Modified time, but only at its current
        ' version.
        oKHData.RunSQLCommand("UPDATE dbo.BlobStorageTransferTable SET Status = 1")
        oKHData.RunSQLCommand("UPDATE dbo.Documents SET Modified = now() + interval '1 minute' WHERE TrackReference = 1")
        ' Moved to another matter's folder, its Modified unchanged: queued at its new path.
        oKHData.RunSQLCommand("UPDATE dbo.Documents SET MatterUniqueID = 11, FilePath = '/share/11/3.DOCX' WHERE TrackReference = 3")
        Run("DocumentReversion")
        Assert.Equal({"MatterUniqueID=10;TrackReference=1;Version=2;FilePath=/share/1.docx;CurrentVersion=True",
                      "MatterUniqueID=11;TrackReference=3;Version=1;FilePath=/share/11/3.DOCX;CurrentVersion=True"}, Queue())
    End Sub

    <Fact>
    Public Sub AnOldTransferTableIsReplaced()
        ' A transfer table with an older three-column shape is put in its place.
        ' RemoveOldTableVersion must drop it so that CreateTableIfNotExist and NewDocuments can
        ' queue the usual three rows.
        oKHData.RunSQLCommand("DROP TABLE dbo.BlobStorageTransferTable; CREATE TABLE dbo.BlobStorageTransferTable (ItemID int, Version int, Status int)")
        Run("RemoveOldTableVersion")
        Run("CreateTableIfNotExist")
        Run("NewDocuments")
        Assert.Equal(3, Queue().Count)
    End Sub

    <Fact>
    Public Sub BriefsAndTemplatesAreQueuedOnceAndAgainWhenChanged()
        ' Brief 7 is queued once, with its Modified shown as a digit string. After it is marked
        ' done with %05 set to 2, BriefReversion leaves it alone until Modified changes.
        Run("BriefReversion")
        Assert.Equal({"TrackReference=7;Modified=20240102000000000;FilePath=/share/briefs/7.tmp;BriefPath=briefs/7.tmp"}, Rows(Statement("GetNext50Briefs"), "TrackReference", "Modified", "FilePath", "BriefPath"))
        oKHData.RunSQLCommand(Statement("SetBSTStatus").Replace("%01", "1").Replace("%02", "7").Replace("%03", "1").Replace("%04", "''").Replace("%05", "2"))
        Run("BriefReversion")
        Assert.Empty(Rows(Statement("GetNext50Briefs"), "TrackReference"))
        oKHData.RunSQLCommand("UPDATE dbo.Briefs SET Modified = '2024-02-03'")
        Run("BriefReversion")
        Assert.Single(Rows(Statement("GetNext50Briefs"), "TrackReference"))

        Run("TemplateReversion")
        ' Running TemplateReversion twice still leaves one precedent row, so repeated passes do
        ' not queue a template twice.
        Run("TemplateReversion")
        Assert.Equal({"Status=0;Precedent=1;FilePath=/prec/letter.dotx;TemplatePath=letters/letter.dotx"}, Rows(Statement("GetAllPrecedents"), "Status", "Precedent", "FilePath", "TemplatePath"))
    End Sub

    <Fact>
    Public Sub DeletedItemsAreListedUntilClearedOut()
        oKHData.RunSQLCommand("INSERT INTO dbo.DocumentVersions VALUES (3, 1, '/share/versions/3_1.doc'); UPDATE dbo.Documents SET CurrentVersion = 2 WHERE TrackReference = 3")
        Run("ResetCurrentStatusForNewlyVersionedDocs")
        Run("NewDocuments")
        ' Document 3 has two queued versions when it is deleted and logged in DeletionLog.
        oKHData.RunSQLCommand("DELETE FROM dbo.Documents WHERE TrackReference = 3; INSERT INTO dbo.DeletionLog (TrackReference, MatterUniqueID, FilePath) VALUES (3, 10, '/share/3.DOCX')")

        Run("ClearOutDeletionLog")
        ' BlobPath is the matter ID and the file name joined by a backslash. With %01 False, the
        ' item is listed until SetBSTStatusAllVersions marks the versions of item 3.
        Assert.Equal({"TrackReference=3;BlobPath=10\3.DOCX;FilePath=/share/3.DOCX"}, Rows(Statement("ListDeletedItems").Replace("%01", "False"), "TrackReference", "BlobPath", "FilePath"))
        Assert.Equal({"FilePath=/share/versions/3_1.doc;Version=1"}, Rows(Statement("ListDeletedItemVersions").Replace("%01", "3"), "FilePath", "Version"))
        oKHData.RunSQLCommand(Statement("SetBSTStatusAllVersions").Replace("%01", "3").Replace("%02", "3").Replace("%04", "''"))
        Assert.Empty(Rows(Statement("ListDeletedItems").Replace("%01", "False"), "TrackReference"))

        ' With %01 True, the item stays listed until AddDeletedItem records it, after which
        ' ClearOutDeletionLog leaves the log empty. Both versions of document 3 then count as
        ' deleted.
        Assert.Single(Rows(Statement("ListDeletedItems").Replace("%01", "True"), "TrackReference"))
        oKHData.RunSQLCommand(Statement("AddDeletedItem").Replace("%01", "3").Replace("%02", "/share/3.DOCX"))
        Assert.Empty(Rows(Statement("ListDeletedItems").Replace("%01", "True"), "TrackReference"))
        Run("ClearOutDeletionLog")
        Assert.Empty(Rows("SELECT TrackReference FROM dbo.DeletionLog", "TrackReference"))
        Assert.Equal({"OUTPUT=Blob storage transfer: 2 to do, 0 done, 0 in error, 2 deleted"}, Rows(Statement("StatusReport"), "OUTPUT"))
    End Sub

    <Fact>
    Public Sub FoldersAreFlaggedByWhereTheyComeFrom()
        ' Rows come with the SCWP folder first, then the precedent folder, then each alias, each
        ' flagged by the table it comes from.
        oKHData.RunSQLCommand("INSERT INTO dbo.SystemConfig (SCWPFolder, PrecedentFolder) VALUES ('/share', '/prec'); INSERT INTO dbo.UNCAlias (UNCAlias) VALUES ('/alias')")
        Assert.Equal({"Folder=/share;ISSCWPFolder=True;ISPRECEDENTFolder=False", "Folder=/prec;ISSCWPFolder=False;ISPRECEDENTFolder=True", "Folder=/alias;ISSCWPFolder=False;ISPRECEDENTFolder=False"},
                     Rows(Statement("Folders"), "Folder", "ISSCWPFolder", "ISPRECEDENTFolder"))
    End Sub
End Class
