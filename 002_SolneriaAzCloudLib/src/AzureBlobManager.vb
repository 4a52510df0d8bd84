' Wraps an Azure storage account's blob service in three layers: AzCloudClient turns a connection
' string into a CloudBlobClient, AzCloudContainer binds that client to one named container, and
' the container hands out AzCloudBlockBlob or AzCloudAppendBlob wrappers for single blobs. The
' client's file methods each open a short-lived container by name and delegate to it. The
' container's file methods then build a block-blob wrapper for the path and delegate again, so one
' file call crosses all three layers. Listing is a flat prefix search over the container. Failures
' are caught, tagged with arguments in the exception's Data where a method adds them, and rethrown
' as a new Exception whose message is built by xGetExceptionInfo.
Imports System.IO
Imports Microsoft.WindowsAzure.Storage
Imports Microsoft.WindowsAzure.Storage.File
Imports Microsoft.WindowsAzure.Storage.Table
Imports Microsoft.WindowsAzure.Storage.Auth
Imports Solneria.ExtensionLib.ExtensionLib
Imports Microsoft.WindowsAzure.Storage.Blob


''' <summary>
''' Plain data holder for one blob's details. DirListDetails returns one per listed blob, taken from
''' the wrapper's BlockBlobInfo, for append blobs as well as block blobs. The fields are public and
''' not checked.
''' </summary>
Public Class BlockBlobInfo
    '=================================================================================================================================================================
    Public Name As String
    Public Modified As DateTime
    Public Size As Long
    Public Uri As Uri
    Public ContentType As String
    '=================================================================================================================================================================
End Class
''' <summary>
''' What DirList returns for each blob: its name in the container, or its full URI.
''' </summary>
Public Enum BlobNameTypes
    BlobName
    URI
End Enum
''' <summary>
''' A plain class, not derived from Exception, that pairs a caught exception with one of three
''' categories; the category picks the message text.
''' </summary>
Public Class AzCloudLibException
    Public Enum ExceptionTypes
        UnknownException
        CloudConnectionFailed
        RemoteFileNotFound
    End Enum
    Public ReadOnly Exception As Exception
    Public ReadOnly ExceptionType As ExceptionTypes
    ''' <summary>
    ''' For UnknownException the text embeds the wrapped exception's message, so that case needs a
    ''' non-Nothing Exception or reading the property fails. The other two cases use fixed text and
    ''' ignore it. A value outside the three categories yields "".
    ''' </summary>
    Private ReadOnly Property GetExceptionTypeMessage As String
        Get
            Dim myMsg As String = ""
            Select Case ExceptionType
                Case ExceptionTypes.UnknownException
                    myMsg = String.Format("Unknown exception: {0}", Exception.Message)
                Case ExceptionTypes.CloudConnectionFailed
                    myMsg = "Cloud connection failed."
                Case ExceptionTypes.RemoteFileNotFound
                    myMsg = "Remote file not found."
            End Select
            Return myMsg
        End Get
    End Property
        ''' <summary>
        ''' Both fields are ReadOnly, so the pair is fixed once it is constructed.
        ''' </summary>
        Public Sub New(pv_Exception As Exception, pv_ExceptionType As ExceptionTypes)
            Exception = pv_Exception
            ExceptionType = pv_ExceptionType
        End Sub
End Class
Public Class AzCloudClient : Implements IDisposable
    'NOTE: Batch billing is charged by the number of transactions.  Therefore, if the batch request has 50 operations, each operation counts as a separate transaction.
    '      A batch is limited to a maximum of 100 operations.
    'NOTE: A Storage Account allows up to 20k transactions/sec whether files, blobs, tables, or queues...
    ' https://docs.microsoft.com/en-us/azure/architecture/best-practices/retry-service-specific#general-storage-account-guidelines
    'WAIS - C# - ASP.NET Web Api Integrated Sample:  https://azure.microsoft.com/en-us/resources/samples/app-service-web-dotnet-get-started/
    '              WAIS uses Git Deployment and VSTS Build Definitions
    ' NOTE:  Nuget package version 6.4.0 has been deprecated, and the latest version is 10.0.2
    '        If you have problems, you may need to update to latest vers, which I think depends on .Net 4.6.2 or later
    ' NOTE:  See NOTES section at bottom of AzureTableManager.vb for a very informative discussion...


    Private _CloudBlobClient As CloudBlobClient
    ''' <summary>
    ''' The single CloudBlobClient that every AzCloudContainer built from this instance uses to get
    ''' its container reference. It is Nothing after Dispose.
    ''' </summary>
    Public ReadOnly Property CloudBlobClient As CloudBlobClient
        Get
            Return _CloudBlobClient
        End Get
    End Property

    ''' <summary>
    ''' Builds an HTTPS connection string by plain interpolation, with no checks or escaping. For
    ''' example, account "myacct" gives
    ''' "DefaultEndpointsProtocol=https;AccountName=myacct;AccountKey=" followed by the key. A bad
    ''' name shows up only when GetStorageAccount parses the string.
    ''' </summary>
    Public Shared Function GetStorageConnString(pv_AccountName As String, pv_AccountKey As String) As String
        Dim myConnString As String = ""
        Try
            myConnString = $"DefaultEndpointsProtocol=https;AccountName={pv_AccountName};AccountKey={pv_AccountKey}"
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myConnString
    End Function
    '--------------------------------------------------------------------------------------------------
    Private Shared Function GetStorageAccount(pv_StorageConnectionString As String) As CloudStorageAccount
        Dim myCloudStorageAccount As CloudStorageAccount = Nothing
        Try
            ' Parse throws on a malformed string. The string is added to Data before the exception
            ' is rewrapped, so the error details show what was parsed.
            myCloudStorageAccount = CloudStorageAccount.Parse(pv_StorageConnectionString)
        Catch ex As Exception
            ex.Data.Add("pv_StorageConnectionString", pv_StorageConnectionString)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myCloudStorageAccount
    End Function

    '--------------------------------------------------------------------------------------------------
    Private Shared Function GetCloudBlobClient(pv_CloudStorageAccount As CloudStorageAccount) As CloudBlobClient
        Dim myCloudBlobClient As CloudBlobClient = Nothing
        Try
            ' CreateCloudBlobClient builds a client object from the account's endpoint and
            ' credentials; no request is sent to the service at this point.
            myCloudBlobClient = pv_CloudStorageAccount.CreateCloudBlobClient()
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myCloudBlobClient
    End Function

    '=================================================================================================================================================================
    ' Purpose ..... get the CloudBlobClient from the storage account
    Sub New(pv_StorageConnectionString As String)
        Try
            _CloudBlobClient = GetCloudBlobClient(GetStorageAccount(pv_StorageConnectionString))
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub
    '--------------------------------------------------------------------------------------------------
    ' Purpose ..... get the CloudBlobClient from the storage account
    Sub New(pv_AccountName As String, pv_AccountKey As String)
        Try
            _CloudBlobClient = GetCloudBlobClient(GetStorageAccount(GetStorageConnString(pv_AccountName, pv_AccountKey)))
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub
    '=================================================================================================================================================================
    ' Purpose ..... more of a finalize
    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            _CloudBlobClient = Nothing
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub
    '=================================================================================================================================================================
    Public Function GetContainer(pv_ContainerName As String) As AzCloudContainer
        Dim myAzContainer As AzCloudContainer = Nothing
        Try
            myAzContainer = New AzCloudContainer(Me, pv_ContainerName)
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myAzContainer
    End Function
    '=================================================================================================================================================================
	Public Sub UploadFile(pv_ContainerName As String, pv_LocalFilepath As String, pv_RemoteFilepath As String)
		Try
			Using myContainer As AzCloudContainer = GetContainer(pv_ContainerName)
				myContainer.UploadFile(pv_LocalFilepath, pv_RemoteFilepath)
			End Using
		Catch ex As Exception
			' The exception caught here is already the rewrapped one from the container layer.
			' These keys therefore go into a fresh Data dictionary and cannot collide with the
			' keys the container added.
			ex.Data.Add("pv_ContainerName", pv_ContainerName)
			ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
			ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
			Throw New Exception(xGetExceptionInfo(ex, ""))
		End Try
	End Sub

	'=================================================================================================================================================================
	Public Sub DownloadFile(pv_ContainerName As String, pv_RemoteFilepath As String, pv_LocalFilepath As String)
		Try
			Using myContainer As AzCloudContainer = GetContainer(pv_ContainerName)
				myContainer.DownloadFile(pv_RemoteFilepath, pv_LocalFilepath)
			End Using
		Catch ex As Exception
			ex.Data.Add("pv_ContainerName", pv_ContainerName)
			ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
			ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
			Throw New Exception(xGetExceptionInfo(ex, ""))
		End Try
	End Sub
	'=================================================================================================================================================================
	' Purpose: 
	'   When attempting to delete an blob that doesn't exist: The operation completes successfully.
	'=================================================================================================================================================================
	Public Sub DeleteFile(pv_ContainerName As String, pv_RemoteFilepath As String)
		Try
			Using myContainer As AzCloudContainer = GetContainer(pv_ContainerName)
				myContainer.DeleteFile(pv_RemoteFilepath)
			End Using
		Catch ex As Exception
			ex.Data.Add("pv_ContainerName", pv_ContainerName)
			ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
			Throw New Exception(xGetExceptionInfo(ex, ""))
		End Try
	End Sub
	'=================================================================================================================================================================
	Public Sub RenameFile(pv_ContainerName As String, pv_RemoteFilepathSource As String, pv_RemoteFilepathDest As String)
		Try
			Using myContainer As AzCloudContainer = GetContainer(pv_ContainerName)
				myContainer.RenameFile(pv_RemoteFilepathSource, pv_RemoteFilepathDest)
			End Using
		Catch ex As Exception
			ex.Data.Add("pv_ContainerName", pv_ContainerName)
			ex.Data.Add("pv_RemoteFilepathSource", pv_RemoteFilepathSource)
			ex.Data.Add("pv_RemoteFilepathDest", pv_RemoteFilepathDest)
			Throw New Exception(xGetExceptionInfo(ex, ""))
		End Try
	End Sub


End Class

'=================================================================================================================================================================
Public Class AzCloudContainer : Implements IDisposable
    '=================================================================================================================================================================
    Private _AzCloudClient As AzCloudClient
    Private _ContainerName As String
    Public ReadOnly Property ContainerName As String
        Get
            Return _ContainerName
        End Get
    End Property
    Public ReadOnly Property AzCloudClient As AzCloudClient
        Get
            Return _AzCloudClient
        End Get
    End Property

    Private _CloudBlobContainer As CloudBlobContainer
    Public ReadOnly Property CloudBlobContainer As CloudBlobContainer
        Get
            Return _CloudBlobContainer
        End Get
    End Property

    Sub New(pv_AzCloudClient As AzCloudClient, pv_ContainerName As String)
        Try
            _AzCloudClient = pv_AzCloudClient
            _ContainerName = pv_ContainerName
            ' GetContainerReference only builds a local reference. Use ExistsOnServer or
            ' CreateIfNotExists to check for the container or to make it.
            _CloudBlobContainer = pv_AzCloudClient.CloudBlobClient.GetContainerReference(pv_ContainerName)
        Catch ex As Exception
            ex.Data.Add("pv_ContainerName", pv_ContainerName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Try
            ' After Dispose, _CloudBlobContainer is Nothing, so ExistsOnServer, CreateIfNotExists
            ' and the listing methods fail with a null reference.
            _CloudBlobContainer = Nothing
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub
    '=================================================================================================================================================================
    Public Function GetBlockBlob(pv_BlockBlobName As String) As AzCloudBlockBlob
        Dim myAzCloudBlockBlob As AzCloudBlockBlob = Nothing
        Try
            myAzCloudBlockBlob = New AzCloudBlockBlob(Me, pv_BlockBlobName)
        Catch ex As Exception
            ex.Data.Add("Container", _ContainerName)
            ex.Data.Add("pv_BlockBlobName", pv_BlockBlobName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myAzCloudBlockBlob
    End Function
    '=================================================================================================================================================================
    Public Function GetAppendBlob(pv_AppendBlobName As String) As AzCloudAppendBlob
        Dim myAzCloudAppendBlob As AzCloudAppendBlob = Nothing
        Try
            myAzCloudAppendBlob = New AzCloudAppendBlob(Me, pv_AppendBlobName)
        Catch ex As Exception
            ex.Data.Add("Container", _ContainerName)
            ex.Data.Add("pv_AppendBlobName", pv_AppendBlobName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myAzCloudAppendBlob
    End Function
    '=================================================================================================================================================================
    ' NOTE:  The CloudBlobContainer object must be created before useing this method...
    Public Function ExistsOnServer() As Boolean
        Dim myExists As Boolean = False
        Try
            ' Exists sends a request to the service, so every call costs a network round trip.
            myExists = _CloudBlobContainer.Exists()
        Catch ex As Exception
            ex.Data.Add("Container", _ContainerName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myExists
    End Function
    '=================================================================================================================================================================
    '=================================================================================================================================================================
    ' NOTE:  The CloudBlobContainer object must be created before useing this method...
    Public Sub CreateIfNotExists()
        Try
            ' The Boolean from CreateIfNotExists is not passed on, so calling this on an existing
            ' container looks the same to the caller as creating it.
            _CloudBlobContainer.CreateIfNotExists()
        Catch ex As Exception
            ex.Data.Add("Container", _ContainerName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
    End Sub
    '=================================================================================================================================================================
    ' Purpose ..... I was having problems calling the ListBlobs() method, so I just wrote this ugly function that gets a flattened list of blobs in a container
    Private Function ListBlobsFlat(Optional pv_Folderpath As String = Nothing, Optional pv_FilePrefixes As String() = Nothing) As IEnumerable(Of IListBlobItem)
        Dim myListBlobItems As IEnumerable(Of IListBlobItem) = Nothing
        Try
            If pv_Folderpath Is Nothing And pv_FilePrefixes Is Nothing Then
                myListBlobItems = _CloudBlobContainer.ListBlobs(useFlatBlobListing:=True)
            Else
                If pv_Folderpath IsNot Nothing And pv_FilePrefixes Is Nothing Then
                    ' The folder gets a "/", so "docs" lists "docs/a.txt" but not "docs2/a.txt".
                    myListBlobItems = _CloudBlobContainer.ListBlobs(prefix:=pv_Folderpath & "/", useFlatBlobListing:=True)
                Else
                    Dim myFilePath As String = ""
                    ' Example: folder "docs" with prefixes {"a", "b"} runs the prefixes "docs/a"
                    ' and "docs/b"; without a folder the prefixes are used as given. Overlapping
                    ' prefixes such as "a" and "ab" list blobs starting with "ab" twice, because
                    ' the results are joined, not merged.
                    For Each myFilePrefix In pv_FilePrefixes
                        If pv_Folderpath IsNot Nothing Then
                            myFilePath = pv_Folderpath & "/" & myFilePrefix
                        Else
                            myFilePath = myFilePrefix
                        End If
                        If myListBlobItems Is Nothing Then
                            myListBlobItems = _CloudBlobContainer.ListBlobs(prefix:=myFilePath, useFlatBlobListing:=True)
                        Else
							' Concat is deferred, so the joined listings are read only when the
							' caller walks the result, outside this Try block. Errors from that
							' point reach the caller's Catch instead.
							myListBlobItems = myListBlobItems.Concat(_CloudBlobContainer.ListBlobs(prefix:=myFilePath, useFlatBlobListing:=True))
						End If
                    Next
                    ' An empty pv_FilePrefixes array lists nothing.
                    If myListBlobItems Is Nothing Then myListBlobItems = New List(Of IListBlobItem)
                End If
            End If
        Catch ex As Exception
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myListBlobItems
    End Function
    '=================================================================================================================================================================
    Public Function DirList(pv_BlobNameType As BlobNameTypes, Optional pv_Folderpath As String = Nothing, Optional pv_FilePrefixes As String() = Nothing) As List(Of String)
        Dim myRemoteFiles As List(Of String) = Nothing
        Try
            myRemoteFiles = New List(Of String)
            ' The listing is walked here, so a request failure during enumeration lands in this
            ' Catch, with the container and the name type attached.
            For Each myItem In ListBlobsFlat(pv_Folderpath, pv_FilePrefixes)
                ' Block, append and page blobs are all listed.
                Dim myBlob As CloudBlob = CType(myItem, CloudBlob)
                ' Any other enum value adds nothing for the item, so the returned list would then
                ' be shorter than the listing.
                Select Case pv_BlobNameType
                    Case BlobNameTypes.BlobName
                        myRemoteFiles.Add(myBlob.Name)
                    Case BlobNameTypes.URI
                        myRemoteFiles.Add(myBlob.Uri.ToString)
                End Select
            Next
        Catch ex As Exception
            ex.Data.Add("Container", _ContainerName)
            ex.Data.Add("pv_BlobNameType", pv_BlobNameType)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myRemoteFiles
    End Function
    '=================================================================================================================================================================
    Public Function DirListDetails(Optional pv_Folderpath As String = Nothing, Optional pv_FilePrefixes As String() = Nothing) As List(Of BlockBlobInfo)
        Dim myBlobInfos As List(Of BlockBlobInfo) = Nothing
        Try
            myBlobInfos = New List(Of BlockBlobInfo)
            For Each myItem In ListBlobsFlat(pv_Folderpath, pv_FilePrefixes)
                Dim myBlob As CloudBlob = CType(myItem, CloudBlob)
                ' The listed item is used only for its name. The details come from a new
                ' AzCloudBlockBlob (or AzCloudAppendBlob) built for that name, in listing order.
                If TypeOf myBlob Is CloudAppendBlob Then
                    myBlobInfos.Add(GetAppendBlob(myBlob.Name).BlockBlobInfo)
                    Continue For
                End If
                Dim myBlockBlob As AzCloudBlockBlob = GetBlockBlob(myBlob.Name)
                myBlobInfos.Add(myBlockBlob.BlockBlobInfo)
            Next
        Catch ex As Exception
            ex.Data.Add("Container", _ContainerName)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myBlobInfos
    End Function
    '=================================================================================================================================================================
    Public Function FileExists(pv_RemoteFilepath As String)
        Dim myExists As Boolean
        Try
            Using myBlob As AzCloudBlockBlob = GetBlockBlob(pv_RemoteFilepath)
                myExists = myBlob.ExistsOnServer
            End Using
        Catch ex As Exception
            ex.Data.Add("Container", _ContainerName)
            ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
            Throw New Exception(xGetExceptionInfo(ex, ""))
        End Try
        Return myExists
    End Function
    '=================================================================================================================================================================
	Public Sub UploadFile(pv_LocalFilepath As String, pv_RemoteFilepath As String)
		Try
			Using myBlob As AzCloudBlockBlob = GetBlockBlob(pv_RemoteFilepath)
				myBlob.Upload(pv_LocalFilepath)
			End Using
		Catch ex As Exception
			ex.Data.Add("Container", _ContainerName)
			ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
			ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
			Throw New Exception(xGetExceptionInfo(ex, ""))
		End Try
	End Sub

	'=================================================================================================================================================================
	Public Sub DownloadFile(pv_RemoteFilepath As String, pv_LocalFilepath As String)
		Try
			Using myBlob As AzCloudBlockBlob = GetBlockBlob(pv_RemoteFilepath)
				myBlob.Download(pv_LocalFilepath)
			End Using
		Catch ex As Exception
			ex.Data.Add("Container", _ContainerName)
			ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
			ex.Data.Add("pv_LocalFilepath", pv_LocalFilepath)
			Throw New Exception(xGetExceptionInfo(ex, ""))
		End Try
	End Sub
	'=================================================================================================================================================================
	Public Sub DeleteFile(pv_RemoteFilepath As String)
		Try
			Using myBlob As AzCloudBlockBlob = GetBlockBlob(pv_RemoteFilepath)
				myBlob.Delete()
			End Using
		Catch ex As Exception
			ex.Data.Add("Container", _ContainerName)
			ex.Data.Add("pv_RemoteFilepath", pv_RemoteFilepath)
			Throw New Exception(xGetExceptionInfo(ex, ""))
		End Try
	End Sub
	'=================================================================================================================================================================
	Public Sub RenameFile(pv_RemoteFilepathSource As String, pv_RemoteFilepathDest As String)
		Try
			Using myBlob As AzCloudBlockBlob = GetBlockBlob(pv_RemoteFilepathSource)
				myBlob.Rename(pv_RemoteFilepathDest)
			End Using
		Catch ex As Exception
			ex.Data.Add("Container", _ContainerName)
			ex.Data.Add("pv_RemoteFilepathSource", pv_RemoteFilepathSource)
			ex.Data.Add("pv_RemoteFilepathDest", pv_RemoteFilepathDest)
			Throw New Exception(xGetExceptionInfo(ex, ""))
		End Try
	End Sub

End Class
'====================================================================================================================================================================================================

'NOTES:
'------
' All ideas based on these URI's:
' https://azure.microsoft.com/en-us/documentation/articles/storage-dotnet-how-to-use-blobs/#list-the-blobs-in-your-container
' https://docs.microsoft.com/en-us/azure/storage/storage-dotnet-how-to-use-blobs
