''' <summary>
''' The Azure blob storage calls of the uploader and of NetworkSecurity, over the storage client.
''' Each returns an AzureResult: Success, or the code of the step that failed with Ex holding its
''' exception, or Unhandled for any other failure. The account is AccountName with AccountKey at
''' its public Azure endpoint, unless the application setting AzureBlobStorageEndpoint names
''' another blob endpoint (such as Azurite's).
''' </summary>
Public Class AzureFunctions

    Public Enum FileTimeValue
        LastModifiedTime
    End Enum

    Public Shared Property AccountName As String
    Public Shared Property AccountKey As String

    Private Shared Function Failure(ByVal nCode As AzureResult.AzureResultCode, ByVal ex As Exception) As AzureResult
        Return New AzureResult With {.ErrorCode = nCode, .Ex = ex}
    End Function

    ''' <summary>
    ''' The container's reference, or Nothing with the step that failed in oResult.
    ''' </summary>
    Private Shared Function GetContainer(ByVal sContainer As String, ByRef oResult As AzureResult) As CloudBlobContainer
        Dim oAccount As CloudStorageAccount
        Try
            Dim oCredentials As New StorageCredentials(AccountName, AccountKey)
            Dim sEndpoint As String = System.Configuration.ConfigurationManager.AppSettings("AzureBlobStorageEndpoint")
            If String.IsNullOrEmpty(sEndpoint) Then
                oAccount = New CloudStorageAccount(oCredentials, True)
            Else
                oAccount = New CloudStorageAccount(oCredentials, New Uri(sEndpoint), Nothing, Nothing, Nothing)
            End If
        Catch ex As Exception
            oResult = Failure(AzureResult.AzureResultCode.AccountCreationFailure, ex)
            Return Nothing
        End Try
        Dim oClient As CloudBlobClient
        Try
            oClient = oAccount.CreateCloudBlobClient()
        Catch ex As Exception
            oResult = Failure(AzureResult.AzureResultCode.BlobClientCreationFailure, ex)
            Return Nothing
        End Try
        Try
            Return oClient.GetContainerReference(sContainer)
        Catch ex As Exception
            oResult = Failure(AzureResult.AzureResultCode.BlobContainerReferenceFailure, ex)
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' The blob's reference, or Nothing with the step that failed in oResult.
    ''' </summary>
    Private Shared Function GetBlob(ByVal sBlob As String, ByVal sContainer As String, ByRef oResult As AzureResult) As CloudBlockBlob
        Dim oContainer As CloudBlobContainer = GetContainer(sContainer, oResult)
        If oContainer Is Nothing Then Return Nothing
        Try
            Return oContainer.GetBlockBlobReference(sBlob)
        Catch ex As Exception
            oResult = Failure(AzureResult.AzureResultCode.BlockBlobFailure, ex)
            Return Nothing
        End Try
    End Function

    Public Shared Function GetOrCreateAzureContainer(ByVal sContainer As String) As AzureResult
        Dim oResult As New AzureResult
        Try
            Dim oContainer As CloudBlobContainer = GetContainer(sContainer, oResult)
            If oContainer Is Nothing Then Return oResult
            Try
                oContainer.CreateIfNotExists()
            Catch ex As Exception
                Return Failure(AzureResult.AzureResultCode.BlobContainerExistenceFailure, ex)
            End Try
        Catch ex As Exception
            Return Failure(AzureResult.AzureResultCode.Unhandled, ex)
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Runs one step on the blob: Success, or the code that the step gives; nFailure when the step
    ''' throws, the failing step's code when the blob cannot be reached, Unhandled for anything else.
    ''' </summary>
    Private Shared Function OnBlob(ByVal sBlob As String, ByVal sContainer As String, ByVal nFailure As AzureResult.AzureResultCode, ByVal oStep As Func(Of CloudBlockBlob, AzureResult.AzureResultCode)) As AzureResult
        Dim oResult As New AzureResult
        Try
            Dim oBlob As CloudBlockBlob = GetBlob(sBlob, sContainer, oResult)
            If oBlob Is Nothing Then Return oResult
            Try
                oResult.ErrorCode = oStep(oBlob)
            Catch ex As Exception
                Return Failure(nFailure, ex)
            End Try
        Catch ex As Exception
            Return Failure(AzureResult.AzureResultCode.Unhandled, ex)
        End Try
        Return oResult
    End Function

    ''' <summary>
    ''' Success when the blob exists, InvalidInput when it does not.
    ''' </summary>
    Public Shared Function DocumentExistsInAzure(ByVal sBlob As String, ByVal sContainer As String) As AzureResult
        Return OnBlob(sBlob, sContainer, AzureResult.AzureResultCode.BlockBlobExistenceFailure,
                      Function(oBlob) If(oBlob.Exists(), AzureResult.AzureResultCode.Success, AzureResult.AzureResultCode.InvalidInput))
    End Function

    ''' <summary>
    ''' The blob's last-modified time in local time, to compare with File.GetLastWriteTime.
    ''' </summary>
    Public Shared Function GetDocumentFileTime(ByVal sBlob As String, ByVal sContainer As String, ByVal nFileTimeValue As FileTimeValue, ByRef oResult As AzureResult) As DateTime
        oResult = New AzureResult
        Try
            Dim oBlob As CloudBlockBlob = GetBlob(sBlob, sContainer, oResult)
            If oBlob Is Nothing Then Return DateTime.MinValue
            Try
                oBlob.FetchAttributes()
            Catch ex As Exception
                oResult = Failure(AzureResult.AzureResultCode.BlockBlobRetrievalFailure, ex)
                Return DateTime.MinValue
            End Try
            Return oBlob.Properties.LastModified.Value.LocalDateTime
        Catch ex As Exception
            oResult = Failure(AzureResult.AzureResultCode.Unhandled, ex)
        End Try
        Return DateTime.MinValue
    End Function

    ''' <summary>
    ''' SourceFileFailure when the local file is missing.
    ''' </summary>
    Public Shared Function UploadDocumentToAzure(ByVal sLocalFile As String, ByVal sBlob As String, ByVal sContainer As String) As AzureResult
        If Not File.Exists(sLocalFile) Then Return Failure(AzureResult.AzureResultCode.SourceFileFailure, New FileNotFoundException("Source file not found", sLocalFile))
        Return OnBlob(sBlob, sContainer, AzureResult.AzureResultCode.BlockBlobUploadFileFailure,
                      Function(oBlob)
                          oBlob.UploadFromFile(sLocalFile)
                          Return AzureResult.AzureResultCode.Success
                      End Function)
    End Function

    Public Shared Function DeleteAzureDocument(ByVal sBlob As String, ByVal sContainer As String) As AzureResult
        Return OnBlob(sBlob, sContainer, AzureResult.AzureResultCode.BlockBlobFailure,
                      Function(oBlob)
                          oBlob.Delete()
                          Return AzureResult.AzureResultCode.Success
                      End Function)
    End Function

    ''' <summary>
    ''' Downloads the blob to the target file when that file is missing or older than the blob.
    ''' Success when the target file is then current.
    ''' </summary>
    Public Shared Function DownloadDocumentFromAzureIfNewer(ByVal sBlob As String, ByVal sContainer As String, ByVal sTargetFolder As String, ByVal sTargetFileName As String) As AzureResult
        Dim oResult As New AzureResult
        Try
            Dim oBlob As CloudBlockBlob = GetBlob(sBlob, sContainer, oResult)
            If oBlob Is Nothing Then Return oResult
            Try
                oBlob.FetchAttributes()
            Catch ex As Exception
                Return Failure(AzureResult.AzureResultCode.BlockBlobRetrievalFailure, ex)
            End Try
            Dim sTarget As String = Path.Combine(sTargetFolder, sTargetFileName)
            If File.Exists(sTarget) AndAlso File.GetLastWriteTime(sTarget) >= oBlob.Properties.LastModified.Value.LocalDateTime Then Return oResult
            Try
                Directory.CreateDirectory(sTargetFolder)
                oBlob.DownloadToFile(sTarget, FileMode.Create)
            Catch ex As Exception
                Return Failure(AzureResult.AzureResultCode.BlockBlobRetrievalFileFailure, ex)
            End Try
        Catch ex As Exception
            Return Failure(AzureResult.AzureResultCode.Unhandled, ex)
        End Try
        Return oResult
    End Function

End Class
