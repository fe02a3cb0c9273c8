''' <summary>
''' Exercises AzureFunctions against the development account, with every test sharing one container.
''' xUnit builds a new instance for each test, so the constructor runs before each one: it resets
''' the static credentials and ensures that the container exists. Because those credentials are
''' static and one test changes them, the assembly setting runs tests one at a time. Each blob name
''' and each local folder includes a fresh GUID, so tests never clash over names.
''' </summary>
Public Class AzureFunctionsTests
    ' Azurite's documented development account.
    Private Const DevKey As String = "Eby8vdM02xNOcqFlqUwJPLlmEtlCDXJ1OUzFT50uSRZ6IFsuFq2UVErCz4I6tq/K1SZFPTOtr/KBHBeksoGMGw=="
    Private Const Container As String = "aftests"

    ''' <summary>
    ''' The assertion makes every test fail at once when the storage endpoint cannot be reached or
    ''' the container cannot be made.
    ''' </summary>
    Public Sub New()
        AzureFunctions.AccountName = "devstoreaccount1"
        AzureFunctions.AccountKey = DevKey
        Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.GetOrCreateAzureContainer(Container).ErrorCode)
    End Sub

    ''' <summary>
    ''' Each call makes its own GUID folder, so two files from one test never share a folder.
    ''' </summary>
    Private Shared Function NewFile(sText As String) As String
        Dim sFolder As String = Path.Combine(Path.GetTempPath(), "aftests-" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(sFolder)
        Dim sFile As String = Path.Combine(sFolder, "doc.txt")
        File.WriteAllText(sFile, sText)
        Return sFile
    End Function

    <Fact>
    Public Sub UploadedDocumentExistsWithItsFileTime()
        Dim sFile As String = NewFile("one")
        Dim sBlob As String = "M1\" & Guid.NewGuid().ToString("N") & ".docx"
        Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.UploadDocumentToAzure(sFile, sBlob, Container).ErrorCode)
        Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.DocumentExistsInAzure(sBlob, Container).ErrorCode)
        Dim oResult As AzureResult = Nothing
        Dim dtBlob As DateTime = AzureFunctions.GetDocumentFileTime(sBlob, Container, AzureFunctions.FileTimeValue.LastModifiedTime, oResult)
        Assert.Equal(AzureResult.AzureResultCode.Success, oResult.ErrorCode)
        ' GetDocumentFileTime returns local time, which makes the two times comparable. The
        ' five-second window allows for the gap between the local write and the server's stamp.
        Assert.InRange((dtBlob - File.GetLastWriteTime(sFile)).TotalSeconds, -5, 5)
    End Sub

    <Fact>
    Public Sub DownloadsOnlyWhenTheTargetIsMissingOrOlder()
        Dim sBlob As String = Guid.NewGuid().ToString("N") & ".txt"
        AzureFunctions.UploadDocumentToAzure(NewFile("blob text"), sBlob, Container)
        ' The folder is new, so target.txt does not exist yet and the first call must download.
        Dim sTargetFolder As String = Path.GetDirectoryName(NewFile("x"))
        Dim sTarget As String = Path.Combine(sTargetFolder, "target.txt")

        Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlob, Container, sTargetFolder, "target.txt").ErrorCode)
        Assert.Equal("blob text", File.ReadAllText(sTarget))

        File.WriteAllText(sTarget, "older")
        ' A write time in 2000 is older than the blob, so the next call overwrites the file.
        File.SetLastWriteTime(sTarget, New DateTime(2000, 1, 1))
        Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlob, Container, sTargetFolder, "target.txt").ErrorCode)
        Assert.Equal("blob text", File.ReadAllText(sTarget))

        File.WriteAllText(sTarget, "current")
        ' An hour ahead makes the target newer than the blob, so the download is skipped and the
        ' text stays.
        File.SetLastWriteTime(sTarget, DateTime.Now.AddHours(1))
        Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.DownloadDocumentFromAzureIfNewer(sBlob, Container, sTargetFolder, "target.txt").ErrorCode)
        Assert.Equal("current", File.ReadAllText(sTarget))
    End Sub

    <Fact>
    Public Sub ADeletedDocumentIsInvalidInput()
        Dim sBlob As String = Guid.NewGuid().ToString("N") & ".txt"
        AzureFunctions.UploadDocumentToAzure(NewFile("gone"), sBlob, Container)
        Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.DeleteAzureDocument(sBlob, Container).ErrorCode)
        ' A blob that does not exist comes back as InvalidInput rather than as a failure code.
        Assert.Equal(AzureResult.AzureResultCode.InvalidInput, AzureFunctions.DocumentExistsInAzure(sBlob, Container).ErrorCode)
    End Sub

    <Fact>
    Public Sub AContainerMadeTwiceIsSuccess()
        ' The constructor has already made this container, so this checks that CreateIfNotExists
        ' on an existing container still gives Success.
        Assert.Equal(AzureResult.AzureResultCode.Success, AzureFunctions.GetOrCreateAzureContainer(Container).ErrorCode)
    End Sub

    <Fact>
    Public Sub AMissingSourceFileIsSourceFileFailure()
        ' The missing file is caught before any storage call is made.
        Dim oResult As AzureResult = AzureFunctions.UploadDocumentToAzure(Path.Combine(Path.GetTempPath(), "no-such-file.txt"), "x.txt", Container)
        Assert.Equal(AzureResult.AzureResultCode.SourceFileFailure, oResult.ErrorCode)
    End Sub

    <Fact>
    Public Sub AWrongAccountKeyFailsAtTheContainer()
        ' The test expects the rejected key to show up only at CreateIfNotExists. The constructor
        ' restores the key for the next test.
        AzureFunctions.AccountKey = Convert.ToBase64String(New Byte(63) {})
        Dim oResult As AzureResult = AzureFunctions.GetOrCreateAzureContainer("wrongkey")
        Assert.Equal(AzureResult.AzureResultCode.BlobContainerExistenceFailure, oResult.ErrorCode)
        Assert.NotNull(oResult.Ex)
    End Sub
End Class
