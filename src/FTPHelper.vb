' Talks to an FTP server through FtpWebRequest to list, browse, download and upload files, and
' sends the constructor's user name and password with every request. It keeps two addresses.
' FTPAddress is the base that ListDirectory extends, MoveFolderLayerUp trims and UploadFile writes
' under, while URLWithDirectory is the current folder that LoadCurrentDirectory and DownloadFile
' use. Only ListDirectory, MoveFolderLayerUp (when it trims) or its setter fill URLWithDirectory,
' so one of those must run before a download or reload. Failures mostly surface as exceptions from
' the request or stream calls.
Imports System.IO
Imports System.Text
Imports System.Net


Public Class FTPHelper
    Dim _ftpAddress As String
    Dim _ftpUsername As String
    Dim _ftpPW As String
    Dim _currentDirectory As String
    Dim _URLWithDirectory As String

    Public Sub New(ByVal URL As String, ByVal username As String, ByVal pw As String)
        If Left(URL, 6) = "ftp://" Then
            _ftpAddress = URL
        Else
            _ftpAddress = "ftp://" & URL
        End If

        If Right(_ftpAddress, 1) <> "/" Then
            _ftpAddress &= "/"
        End If

        _ftpUsername = username
        _ftpPW = pw
    End Sub
    Public Property FTPAddress() As String
        Get
            Return _ftpAddress
        End Get
        Set(ByVal value As String)
            _ftpAddress = value
        End Set
    End Property

    Public Property FTPUsername() As String
        Get
            Return _ftpUsername
        End Get
        Set(ByVal value As String)
            _ftpUsername = value
        End Set
    End Property

    Public Property FTPPW() As String
        Get
            Return _ftpPW
        End Get
        Set(ByVal value As String)
            _ftpPW = value
        End Set
    End Property

    Public Property URLWithDirectory
        Get
            Return _URLWithDirectory
        End Get
        Set(ByVal value)
            _URLWithDirectory = value
        End Set
    End Property

    Public Function ListDirectory(ByVal path As String) As String()
        Dim tmp As New ArrayList

        If Not Right(FTPAddress, 1) = "/" Then
            FTPAddress += "/" & path
        Else
            FTPAddress += path
        End If

        URLWithDirectory = FTPAddress

        Dim FTPRequest As FtpWebRequest = DirectCast(WebRequest.Create(New Uri(FTPAddress)), FtpWebRequest)
        FTPRequest.UseBinary = True
        FTPRequest.Credentials = New NetworkCredential(FTPUsername, FTPPW)

        FTPRequest.Method = WebRequestMethods.Ftp.ListDirectory

        Dim FTPResponse As WebResponse
        Dim FTPStream As StreamReader
        Dim st As String

        Try
            FTPResponse = FTPRequest.GetResponse
            FTPStream = New StreamReader(FTPResponse.GetResponseStream(), Encoding.Default)

            st = FTPStream.ReadLine()

            While Not st Is Nothing
                tmp.Add(st)
                st = FTPStream.ReadLine
            End While

            FTPStream.Close()
            FTPResponse.Close()
        Finally

            ' An empty listing gives Nothing instead of an empty array; with no Catch, a request
            ' error still propagates after this line runs.
            If tmp.Count = 0 Then tmp = Nothing

        End Try

        If Not tmp Is Nothing Then
            Dim files(tmp.Count - 1) As String
            tmp.CopyTo(files)

            Return files
        Else
            Return Nothing
        End If

    End Function

    Public Function MoveFolderLayerUp() As String()

        Dim pos As Integer = 0

        pos = _ftpAddress.TrimEnd("/"c).LastIndexOf("/")

        If pos > 5 Then
            FTPAddress = _ftpAddress.Substring(0, pos)
            URLWithDirectory = FTPAddress
        End If

        Return LoadCurrentDirectory()

    End Function

    ''' <summary>
    ''' Lists FTPAddress and shows the names in a message box, without changing either stored
    ''' address.
    ''' </summary>
    Private Sub testFTP()
        Dim sb As New StringBuilder
        Dim ftpReqObj As FtpWebRequest = DirectCast(FtpWebRequest.Create(New Uri(FTPAddress)), FtpWebRequest)
        ftpReqObj.UseBinary = True
        ftpReqObj.Credentials = New NetworkCredential(FTPUsername, FTPPW)
        ftpReqObj.Method = System.Net.WebRequestMethods.Ftp.ListDirectory

        Dim ftpResponseObj As WebResponse = ftpReqObj.GetResponse()

        Dim sr As New StreamReader(ftpResponseObj.GetResponseStream())
        Dim s As String = sr.ReadLine()

        While s IsNot Nothing
            sb.Append(s)
            sb.Append("\n")
            s = sr.ReadLine()
        End While
        sb.Remove(sb.ToString().LastIndexOf("\n"), 1)
        sr.Close()
        ftpResponseObj.Close()

        MsgBox(sb.ToString)
    End Sub

    Public Function DownloadFile(ByVal filename As String, ByVal destination As String) As Boolean
        Dim success As Boolean = False

        ' A destination folder gets the file name appended, so "C:\dl" with "a.txt" becomes
        ' "C:\dl\a.txt"; a path that already ends in the name is used as is.
        If Not Right(destination, Len(filename)) = filename Then
            destination &= "\" & filename
        End If

        ' The slash is written back into URLWithDirectory, so the stored folder keeps it for later
        ' calls.
        If Not Right(URLWithDirectory, 1) = "/" Then
            URLWithDirectory &= "/"
        End If

        Dim FTPRequest As FtpWebRequest = DirectCast(FtpWebRequest.Create(New Uri(URLWithDirectory & filename)), FtpWebRequest)

        FTPRequest.Method = WebRequestMethods.Ftp.DownloadFile
        FTPRequest.UseBinary = True
        FTPRequest.Credentials = New NetworkCredential(FTPUsername, FTPPW)
        Dim FTPResponse As FtpWebResponse = DirectCast(FTPRequest.GetResponse, FtpWebResponse)
        ' The local file is opened once the server answers, so a failed request leaves none.
        ' FileMode.Create overwrites an existing local file.
        Dim stream As New FileStream(destination, FileMode.Create)
        Dim responseStream As Stream
        responseStream = FTPResponse.GetResponseStream()
        Dim bufferSize As Integer = 2048
        Dim readCount As Integer = 0
        Dim buffer(bufferSize) As Byte
        readCount = responseStream.Read(buffer, 0, bufferSize)

        ' Copies in chunks of up to bufferSize bytes until Read returns 0 at the end of the
        ' stream. True is returned whenever the copy completes, because failures throw instead.
        Do While readCount > 0
            stream.Write(buffer, 0, readCount)
            readCount = responseStream.Read(buffer, 0, bufferSize)
        Loop

        responseStream.Close()
        stream.Close()
        FTPResponse.Close()

        success = True

        Return success
    End Function

    Public Function UploadFile(ByVal fileToUpdate As String, ByVal FTP_FileName As String) As Boolean
        Dim success As Boolean = False

        ' A missing local file is the only case that returns False. The file lands at FTPAddress
        ' plus FTP_FileName, not in URLWithDirectory.
        If System.IO.File.Exists(fileToUpdate) Then
            Dim fileInfo As New FileInfo(fileToUpdate)

            Dim requestStream As IO.Stream
            Dim fileStream As IO.FileStream

            If Right(FTPAddress, 1) <> "/" Then
                FTPAddress &= "/"
            End If

            Dim FTPRequest As FtpWebRequest = DirectCast(FtpWebRequest.Create(New Uri(FTPAddress & FTP_FileName)), FtpWebRequest)
            FTPRequest.UseBinary = True
            FTPRequest.Credentials = New NetworkCredential(FTPUsername, FTPPW)
            FTPRequest.KeepAlive = False
            FTPRequest.Method = WebRequestMethods.Ftp.UploadFile
            ' ContentLength gives the server the upload size up front, taken from the local file's
            ' length.
            FTPRequest.ContentLength = fileInfo.Length


            Dim bufferLength As Integer = 2048
            Dim buffer(bufferLength) As Byte
            Dim contentLength As Integer = 0

            requestStream = FTPRequest.GetRequestStream()
            fileStream = fileInfo.OpenRead()

            contentLength = fileStream.Read(buffer, 0, bufferLength)
            While contentLength <> 0
                requestStream.Write(buffer, 0, contentLength)
                contentLength = fileStream.Read(buffer, 0, bufferLength)
            End While
            requestStream.Close()
            fileStream.Close()

            success = True

        End If

        Return success
    End Function


    ''' <summary>
    ''' Reaching the message box means the server accepted the login and the listing; any failure
    ''' throws from GetResponse instead.
    ''' </summary>
    Public Sub TestConnection()
        Dim FTPRequest As FtpWebRequest = DirectCast(FtpWebRequest.Create(New Uri(FTPAddress)), FtpWebRequest)
        FTPRequest.Method = WebRequestMethods.Ftp.ListDirectory
        FTPRequest.Credentials = New NetworkCredential(FTPUsername, FTPPW)
        Dim FTPResponse As WebResponse = FTPRequest.GetResponse()


        MsgBox("true")

        FTPResponse.Close()

    End Sub

    ''' <summary>
    ''' Lists URLWithDirectory without changing any address. Unlike ListDirectory, an empty listing
    ''' here returns a zero-length array, because files(-1) declares no elements.
    ''' </summary>
    Public Function LoadCurrentDirectory() As String()
        Dim tmp As New ArrayList

        Dim FTPRequest As FtpWebRequest = DirectCast(WebRequest.Create(New Uri(URLWithDirectory)), FtpWebRequest)
        FTPRequest.UseBinary = True
        FTPRequest.Credentials = New NetworkCredential(FTPUsername, FTPPW)
        FTPRequest.Method = WebRequestMethods.Ftp.ListDirectory

        Dim FTPResponse As WebResponse = FTPRequest.GetResponse()
        Dim FTPStream As StreamReader = New StreamReader(FTPResponse.GetResponseStream(), Encoding.Default)
        Dim st As String = FTPStream.ReadLine()

        While Not st Is Nothing
            tmp.Add(st)
            st = FTPStream.ReadLine
        End While

        FTPStream.Close()
        FTPResponse.Close()

        Dim files(tmp.Count - 1) As String
        tmp.CopyTo(files)

        Return files
    End Function
End Class
