Imports System.IO
Imports System.Net
Imports Xunit

''' <summary>Debian's pyftpdlib on a free port of 127.0.0.1, serving a temporary root folder.</summary>
Public Class FTPHelperTests
    Inherits TestFolder

    Private ReadOnly _root As String = Path.Combine(Folder, "root")
    Private ReadOnly _local As String = Path.Combine(Folder, "local")
    ''' <summary>
    ''' 5000 bytes repeating 0 to 255, so any truncated or altered transfer fails the byte-for-byte
    ''' comparisons.
    ''' </summary>
    Private ReadOnly _bytes As Byte() = Enumerable.Range(0, 5000).Select(Function(i) CByte(i Mod 256)).ToArray()
    Private ReadOnly _server As LoopbackServer

    ''' <summary>
    ''' Builds the served tree: docs holds a.bin and sub/b.txt, and empty has no entries. The -w
    ''' flag gives user clerk write access, which the upload test needs.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(Path.Combine(_root, "docs", "sub"))
        Directory.CreateDirectory(Path.Combine(_root, "empty"))
        Directory.CreateDirectory(_local)
        File.WriteAllBytes(Path.Combine(_root, "docs", "a.bin"), _bytes)
        File.WriteAllText(Path.Combine(_root, "docs", "sub", "b.txt"), "b")
        Dim port As Integer = LoopbackServer.FreePort()
        _server = New LoopbackServer(port, String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -u clerk -P secret -d {1} -w", port, _root))
    End Sub

    Public Overrides Sub Dispose()
        _server.Dispose()
        MyBase.Dispose()
    End Sub

    ''' <summary>
    ''' Each call makes a new helper. Tests that list a folder before transferring keep one
    ''' instance, because the transfer relies on the folder that ListDirectory left current.
    ''' </summary>
    Private Function Connect(Optional ByVal pw As String = "secret") As FTPHelper
        Return New FTPHelper("127.0.0.1:" & _server.Port, "clerk", pw)
    End Function

    <Fact>
    Public Sub ListsFolderAndEmptyFolderGivesNothing()
        ' Names are sorted before comparing, since the server's listing order is not fixed. An
        ' empty folder is expected to give Nothing, not an empty array.
        Assert.Equal({"a.bin", "sub"}, Connect().ListDirectory("docs").OrderBy(Function(n) n))
        Assert.Null(Connect().ListDirectory("empty"))
    End Sub

    <Fact>
    Public Sub DownloadsFileOfListedFolder()
        Dim ftp As FTPHelper = Connect()
        ' Listing docs first is what lets the bare name "a.bin" be fetched from docs.
        ftp.ListDirectory("docs")
        Assert.True(ftp.DownloadFile("a.bin", _local))
        Assert.Equal(_bytes, File.ReadAllBytes(Path.Combine(_local, "a.bin")))
        ' A missing remote file throws WebException and must leave no local file behind.
        Assert.Throws(Of WebException)(Function() ftp.DownloadFile("missing.bin", _local))
        Assert.False(File.Exists(Path.Combine(_local, "missing.bin")))
    End Sub

    <Fact>
    Public Sub UploadsIntoListedFolderAndMissingFileGivesFalse()
        Dim ftp As FTPHelper = Connect()
        ftp.ListDirectory("docs")
        File.WriteAllBytes(Path.Combine(_local, "up.bin"), _bytes)
        Assert.True(ftp.UploadFile(Path.Combine(_local, "up.bin"), "up.bin"))
        Assert.Equal(_bytes, File.ReadAllBytes(Path.Combine(_root, "docs", "up.bin")))
        ' A missing local file gives False instead of throwing, unlike a missing remote file on
        ' download.
        Assert.False(ftp.UploadFile(Path.Combine(_local, "missing.bin"), "missing.bin"))
    End Sub

    <Fact>
    Public Sub BrowsesCurrentFolderThenItsParent()
        Dim ftp As FTPHelper = Connect()
        ftp.ListDirectory("docs/sub")
        Assert.Equal({"b.txt"}, ftp.LoadCurrentDirectory())
        ' After docs/sub is listed, LoadCurrentDirectory lists that same folder again.
        ' MoveFolderLayerUp then lists its parent, docs.
        Assert.Equal({"a.bin", "sub"}, ftp.MoveFolderLayerUp().OrderBy(Function(n) n))
    End Sub

    <Fact>
    Public Sub TestConnectionWithWrongPasswordThrows()
        ' A refused login surfaces as WebException rather than a False result.
        Assert.Throws(Of WebException)(Sub() Connect("wrong").TestConnection())
    End Sub

End Class
