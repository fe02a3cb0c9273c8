''' <summary>
''' Holds the outcome of an Azure storage operation: an error code that starts at Ok, plus any
''' exception that was caught.
''' </summary>
Public Class AzureResult
    Public Enum AzureResultCode
        Ok
        ''' <summary>
        ''' Success is an alias with the same value as Ok, zero, so the two names compare equal.
        ''' </summary>
        Success = Ok
        AccountCreationFailure
        BlobClientCreationFailure
        BlobContainerReferenceFailure
        BlobContainerExistenceFailure
        BlockBlobFailure
        BlockBlobExistenceFailure
        BlockBlobRetrievalFailure
        BlockBlobRetrievalStreamFailure
        BlockBlobRetrievalStreamIsEmptyFailure
        BlockBlobRetrievalFileFailure
        SourceFileFailure
        BlockBlobUploadFileFailure
        Unhandled
        InvalidInput
    End Enum

    Public Property ErrorCode As AzureResultCode = AzureResultCode.Ok

    Public Property Ex As Exception = Nothing

End Class
