Imports Solneria.AzCloudLib
Imports Solneria.AzCloudLib.CloudFileHelpers

' Runs against Azurite (UseDevelopmentStorage=true); each test owns one "test-az-" container and a temp folder.
Public Class AzCloudLibTests : Implements IDisposable
    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets a fresh container name, temp
    ''' folder and container object. The name is lowercase: "test-az-" plus 12 hex digits, 20
    ''' characters in all.
    ''' </summary>
    Private ReadOnly myClient As New AzCloudClient("UseDevelopmentStorage=true")
    Private ReadOnly myName As String = "test-az-" & Guid.NewGuid().ToString("N").Substring(0, 12)
    ''' <summary>
    ''' CreateDirectory returns a DirectoryInfo; only its full path is kept.
    ''' </summary>
    Private ReadOnly myDir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), myName)).FullName
    ''' <summary>
    ''' GetContainer only builds the object; the container exists on the server only after
    ''' CreateIfNotExists, as A2 shows.
    ''' </summary>
    Private ReadOnly myCont As AzCloudContainer = myClient.GetContainer(myName)

    ''' <summary>
    ''' Runs after each test. DeleteIfExists lets tests that never created the container finish
    ''' without an error.
    ''' </summary>
    Public Sub Dispose() Implements IDisposable.Dispose
        myClient.CloudBlobClient.GetContainerReference(myName).DeleteIfExists()
        Directory.Delete(myDir, True)
    End Sub

    ''' <summary>
    ''' Creates any subfolders the name contains and overwrites an existing file, so one name can be
    ''' reused with new text.
    ''' </summary>
    Private Function LocalFile(pv_Name As String, pv_Text As String) As String
        Dim myPath As String = Path.Combine(myDir, pv_Name)
        Directory.CreateDirectory(Path.GetDirectoryName(myPath))
        File.WriteAllText(myPath, pv_Text)
        Return myPath
    End Function

    <Fact>
    Public Sub A1_Client_UploadRenameDownloadDelete()
        ' The connection string joins the protocol, account name and key with ";".
        Assert.Equal("DefaultEndpointsProtocol=https;AccountName=acct;AccountKey=a2V5", AzCloudClient.GetStorageConnString("acct", "a2V5"))
        Assert.Equal("acct", New AzCloudClient("acct", "a2V5").CloudBlobClient.Credentials.AccountName)
        myCont.CreateIfNotExists()
        ' The client-level methods take the container name first; the "/" in "d/a.txt" gives a
        ' virtual folder.
        myClient.UploadFile(myName, LocalFile("up.txt", "one"), "d/a.txt")
        myClient.RenameFile(myName, "d/a.txt", "d/b.txt")
        myClient.DownloadFile(myName, "d/b.txt", Path.Combine(myDir, "down.txt"))
        Assert.Equal("one", File.ReadAllText(Path.Combine(myDir, "down.txt")))
        ' RenameFile leaves no blob under the old name.
        Assert.False(myCont.FileExists("d/a.txt"))
        myClient.DeleteFile(myName, "d/b.txt")
        Assert.False(myCont.FileExists("d/b.txt"))
    End Sub

    <Fact>
    Public Sub A2_Container_DirListFiltersAndFileCalls()
        ' Before CreateIfNotExists the container is absent. Calling CreateIfNotExists a second
        ' time must not throw.
        Assert.False(myCont.ExistsOnServer())
        myCont.CreateIfNotExists()
        myCont.CreateIfNotExists()
        Assert.True(myCont.ExistsOnServer())
        For Each myBlob In {"docs/inv01.txt", "docs/x/inv02.txt", "docs/rep.txt", "docs2/inv03.txt", "top.txt"}
            ' The same local file is rewritten with the blob's own name as its text. So "top.txt"
            ' holds 7 characters, the size checked below.
            myCont.UploadFile(LocalFile("f.txt", myBlob), myBlob)
        Next
        myCont.GetAppendBlob("app.log").Create()
        ' Five uploaded blobs plus the append blob make 6; append blobs are listed too.
        Assert.Equal(6, myCont.DirList(BlobNameTypes.BlobName).Count)
        ' A folder lists what lies below it; with file prefixes each is looked up right below the folder.
        Assert.Equal({"docs/inv01.txt", "docs/rep.txt", "docs/x/inv02.txt"}, myCont.DirList(BlobNameTypes.BlobName, "docs").ToArray())
        ' The prefix is joined to the folder, giving "docs/inv", so "docs/x/inv02.txt" is left
        ' out.
        Assert.Equal({"docs/inv01.txt"}, myCont.DirList(BlobNameTypes.BlobName, "docs", {"inv"}).ToArray())
        ' Results come in prefix order: the "rep" match first, then everything under "x/".
        Assert.Equal({"docs/rep.txt", "docs/x/inv02.txt"}, myCont.DirList(BlobNameTypes.BlobName, "docs", {"rep", "x/"}).ToArray())
        ' With no folder the prefixes start at the container root, and the order follows the
        ' prefixes, not the names.
        Assert.Equal({"top.txt", "docs2/inv03.txt"}, myCont.DirList(BlobNameTypes.BlobName, Nothing, {"top", "docs2"}).ToArray())
        ' BlobNameTypes.URI returns the full address, ending in "/<container>/<blob>".
        Assert.EndsWith("/" & myName & "/top.txt", myCont.DirList(BlobNameTypes.URI, Nothing, {"top"}).Single())
        Dim myInfo As BlockBlobInfo = myCont.DirListDetails(Nothing, {"top"}).Single()
        Assert.Equal("top.txt", myInfo.Name)
        Assert.Equal(7L, myInfo.Size)
        ' DirListDetails reports append blobs as well as block blobs.
        Assert.Equal("app.log", myCont.DirListDetails(Nothing, {"app"}).Single().Name)
        myCont.RenameFile("top.txt", "docs/top.txt")
        myCont.DownloadFile("docs/top.txt", Path.Combine(myDir, "down.txt"))
        Assert.Equal("top.txt", File.ReadAllText(Path.Combine(myDir, "down.txt")))
        Assert.False(myCont.FileExists("top.txt"))
        myCont.DeleteFile("docs/top.txt")
        ' Deleting a blob that is already gone does not throw.
        myCont.DeleteFile("docs/top.txt")
        Assert.Equal(5, myCont.DirList(BlobNameTypes.BlobName).Count)
    End Sub

    <Fact>
    Public Sub A2_Container_MissingBlobErrors()
        myCont.CreateIfNotExists()
        Dim myLocal As String = LocalFile("keep.txt", "kept")
        ' Assert.Throws(Of Exception) demands the exact type Exception, so each of these failures
        ' must surface as a plain Exception, not a subclass.
        Assert.Throws(Of Exception)(Sub() myCont.DownloadFile("none.txt", Path.Combine(myDir, "down.txt")))
        Assert.Throws(Of Exception)(Sub() myCont.RenameFile("none.txt", "other.txt"))
        ' Uploading into a container that does not exist fails rather than creating the container.
        Assert.Throws(Of Exception)(Sub() myClient.UploadFile(myName & "-none", myLocal, "a.txt"))
        Assert.Throws(Of Exception)(Sub() myCont.UploadFile(Path.Combine(myDir, "none.txt"), "a.txt"))
    End Sub

    <Fact>
    Public Sub A3_BlockBlob_UploadCopyRenameDownloadDelete()
        myCont.CreateIfNotExists()
        Dim myBlob As AzCloudBlockBlob = myCont.GetBlockBlob("b/one.txt")
        Assert.False(myBlob.ExistsOnServer())
        ' Before the blob exists on the server, BlockBlobInfo is Nothing.
        Assert.Null(myBlob.BlockBlobInfo)
        ' Upload returns the blob's address; its size 5 comes from "block".
        Assert.EndsWith("/" & myName & "/b/one.txt", myBlob.Upload(LocalFile("one.txt", "block")).ToString())
        Assert.Equal(5L, myBlob.BlockBlobInfo.Size)
        Dim myCopy As AzCloudBlockBlob = myCont.GetBlockBlob("b/copy.txt")
        myBlob.CopyTo(myCopy)
        ' And, not AndAlso, so both blobs are always queried.
        Assert.True(myBlob.ExistsOnServer() And myCopy.ExistsOnServer())
        ' Rename replaces an existing blob of the new name and repoints the object.
        myCont.UploadFile(LocalFile("old.txt", "old"), "b/two.txt")
        myBlob.Rename("b/two.txt")
        ' After Rename the object's BlockBlobName follows the new name.
        Assert.Equal("b/two.txt", myBlob.BlockBlobName)
        Assert.False(myCont.FileExists("b/one.txt"))
        ' Its own name leaves the blob as it is.
        myBlob.Rename("b/two.txt")
        myBlob.Download(Path.Combine(myDir, "down.txt"))
        Assert.Equal("block", File.ReadAllText(Path.Combine(myDir, "down.txt")))
        myBlob.Delete()
        ' A second Delete on the same object does not throw.
        myBlob.Delete()
        Assert.False(myBlob.ExistsOnServer())
    End Sub

    <Fact>
    Public Sub A4_AppendBlob_CreateAppendCopyRenameDownload()
        myCont.CreateIfNotExists()
        Dim myLog As AzCloudAppendBlob = myCont.GetAppendBlob("log.txt")
        ' Append before Create throws a plain Exception.
        Assert.Throws(Of Exception)(Sub() myLog.Append("lost"))
        myLog.Create()
        Assert.True(myLog.ExistsOnServer())
        myLog.Append("a,")
        myLog.Append("b")
        ' Create on an existing append blob keeps what was appended.
        myLog.Create()
        ' "a," plus "b" is 3 bytes, so the second Create kept them.
        Assert.Equal(3L, myLog.BlockBlobInfo.Size)
        Dim myCopy As AzCloudAppendBlob = myCont.GetAppendBlob("copy.txt")
        myLog.CopyTo(myCopy)
        ' Azurite shares the appended blocks of a copy with its source, so only one of them is appended to.
        myLog.Rename("log2.txt")
        myLog.Rename("log2.txt")
        ' Rename removed the blob under the old name.
        Assert.False(myCont.GetAppendBlob("log.txt").ExistsOnServer())
        myLog.Append(",d")
        myLog.Download(Path.Combine(myDir, "log.txt"))
        myCopy.Download(Path.Combine(myDir, "copy.txt"))
        Assert.Equal("a,b,d", File.ReadAllText(Path.Combine(myDir, "log.txt")))
        Assert.Equal("a,b", File.ReadAllText(Path.Combine(myDir, "copy.txt")))
        ' Upload writes a new append blob from the file, which Append then extends.
        myCopy.Upload(LocalFile("up.txt", "new"))
        myCopy.Append("!")
        myCopy.Download(Path.Combine(myDir, "copy.txt"))
        Assert.Equal("new!", File.ReadAllText(Path.Combine(myDir, "copy.txt")))
        myCopy.Delete()
        ' After Delete, BlockBlobInfo is Nothing again.
        Assert.Null(myCopy.BlockBlobInfo)
    End Sub

    <Fact>
    Public Sub A5_LocalFolder_MapsAndUploadsToContainer()
        myCont.CreateIfNotExists()
        Dim myRoot As String = Path.Combine(myDir, "root")
        ' The first folder below the root names the container, so files go under a folder named
        ' myName to land in this test's container.
        LocalFile(Path.Combine("root", myName, "a", "b.txt"), "first")
        LocalFile(Path.Combine("root", myName, "c.txt"), "c")
        ' GetListOfFilepaths also finds files in subfolders: a/b.txt and c.txt make 2.
        Assert.Equal(2, New LocalFolder(myRoot).GetListOfFilepaths().Count)
        ' Sorted by cloud path so the assertions do not depend on listing order.
        Dim myInfos = New LocalFolder(myRoot).GetListOfLocalFileInfo().OrderBy(Function(x) x.CloudFileInfo.CloudFilepath).ToList()
        ' The cloud path is the part below the container folder, with "/" as the separator.
        Assert.Equal({"a/b.txt", "c.txt"}, myInfos.Select(Function(x) x.CloudFileInfo.CloudFilepath).ToArray())
        Assert.All(myInfos, Sub(x) Assert.Equal(myName, x.CloudFileInfo.CloudContainerName))
        myInfos.ForEach(Sub(x) x.AzUpload(myClient))
        File.WriteAllText(myInfos(0).LocalFilepath, "second")
        ' A second AzUpload of the same file replaces the blob's content.
        myInfos(0).AzUpload(myClient)
        myCont.DownloadFile("a/b.txt", Path.Combine(myDir, "down.txt"))
        Assert.Equal("second", File.ReadAllText(Path.Combine(myDir, "down.txt")))
        Assert.True(myCont.FileExists("c.txt"))
    End Sub

    <Fact>
    Public Sub A5_GetCloudFileInfo_PathRules()
        Dim myRoot As String = Path.Combine(myDir, "root")
        ' root/cont/x/y/z.txt maps to container "cont" and cloud path "x/y/z.txt".
        Dim myInfo As CloudFileInfo = LocalFileInfo.GetCloudFileInfo(Path.Combine(myRoot, "cont", "x", "y", "z.txt"), myRoot)
        Assert.Equal("cont", myInfo.CloudContainerName)
        Assert.Equal("x/y/z.txt", myInfo.CloudFilepath)
        ' Only the leading root is cut off, and a file right in the root keeps its whole name.
        myInfo = LocalFileInfo.GetCloudFileInfo(Path.Combine("r", "cont", "r", "top.txt"), "r")
        Assert.Equal({"cont", "r/top.txt"}, {myInfo.CloudContainerName, myInfo.CloudFilepath})
        myInfo = LocalFileInfo.GetCloudFileInfo(Path.Combine(myRoot, "top.txt"), myRoot)
        Assert.Equal({"", "top.txt"}, {myInfo.CloudContainerName, myInfo.CloudFilepath})
        ' A missing folder makes the shared GetListOfFilepaths throw a plain Exception.
        Assert.Throws(Of Exception)(Function() LocalFolder.GetListOfFilepaths(Path.Combine(myDir, "none")))
    End Sub
End Class
