' Stand-in for the maker's KHAzureFunctions library: Azure blob storage kept as a local folder.
' A blob "sBlobName" in the container "sContainer" is the file <store>\<sContainer>\<sBlobName>;
' the store is the folder named by the environment variable EVLAVEL_BLOBSTORE, by default
' <LocalAppData>\Evlavel\BlobStore.
Namespace KHAzureFunctions

    ''' <summary>Outcome of a blob call: ErrorCode None means it did what was asked.</summary>
    Public Class AzureResult

        Public Enum AzureResultCode
            None = 0
            NotFound = 1
            Failed = 2
        End Enum

        Public ReadOnly Property ErrorCode As AzureResultCode

        Friend Sub New(eCode As AzureResultCode)
            ErrorCode = eCode
        End Sub

    End Class

    Public Class AzureFunctions

        ' The folder standing for the storage account.
        Private Shared Function BlobStoreFolder() As String
            Dim sFolder As String = Environment.GetEnvironmentVariable("EVLAVEL_BLOBSTORE")
            If String.IsNullOrEmpty(sFolder) Then
                sFolder = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Evlavel", "BlobStore")
            End If
            Return sFolder
        End Function

        ' A blob name may hold "/" or "\" as virtual folders; ".." is refused so a name cannot
        ' leave its container.
        Private Shared Function BlobPath(sBlobName As String, sContainer As String) As String
            If String.IsNullOrEmpty(sBlobName) Then Throw New ArgumentException("No blob name given")
            Dim sRel As String = (If(sContainer, String.Empty) & "/" & sBlobName).Replace("\", "/").Trim("/"c)
            If Array.IndexOf(sRel.Split("/"c), "..") > -1 Then Throw New ArgumentException("Invalid blob name: " & sBlobName)
            Return Path.Combine(BlobStoreFolder(), sRel.Replace("/"c, Path.DirectorySeparatorChar))
        End Function

        Private Shared Function Run(oJob As Func(Of AzureResult.AzureResultCode)) As AzureResult
            Try
                Return New AzureResult(oJob())
            Catch
                Return New AzureResult(AzureResult.AzureResultCode.Failed)
            End Try
        End Function

        ''' <summary>None when the blob exists, NotFound when it does not.</summary>
        Public Shared Function DocumentExistsInAzure(sBlobName As String, sContainer As String) As AzureResult
            Return Run(Function() If(File.Exists(BlobPath(sBlobName, sContainer)), AzureResult.AzureResultCode.None, AzureResult.AzureResultCode.NotFound))
        End Function

        ''' <summary>Deletes the blob: None when deleted, NotFound when there was none.</summary>
        Public Shared Function DeleteAzureDocument(sBlobName As String, sContainer As String) As AzureResult
            Return Run(Function()
                           Dim sPath As String = BlobPath(sBlobName, sContainer)
                           If Not File.Exists(sPath) Then Return AzureResult.AzureResultCode.NotFound
                           File.SetAttributes(sPath, FileAttributes.Normal)
                           File.Delete(sPath)
                           Return AzureResult.AzureResultCode.None
                       End Function)
        End Function

        ''' <summary>Uploads the local file as the blob, replacing any blob of that name.</summary>
        Public Shared Function UploadDocumentToAzure(sLocalFile As String, sBlobName As String, sContainer As String) As AzureResult
            Return Run(Function()
                           If Not File.Exists(sLocalFile) Then Return AzureResult.AzureResultCode.NotFound
                           Dim sPath As String = BlobPath(sBlobName, sContainer)
                           Directory.CreateDirectory(Path.GetDirectoryName(sPath))
                           File.Copy(sLocalFile, sPath, True)
                           Return AzureResult.AzureResultCode.None
                       End Function)
        End Function

    End Class

End Namespace
