' Checks connectivity by requesting a URL, treating any response as connected and any exception
' during the request as not connected.
Imports System.Net

Public Class NetworkHelper
    Public Shared Function IsConnectedToInternet(Optional ByVal URLToCheck As String = "http://www.yahoo.com") As Boolean
        Dim WReq As WebRequest = WebRequest.Create(URLToCheck)
        Dim WResp As WebResponse
        Try
            WResp = WReq.GetResponse()
            WResp.Close()
            WResp = Nothing
            WReq = Nothing
            Return True
        Catch ex As Exception
            ' An error reply can still carry an open response, which is closed here before
            ' returning False.
            If TypeOf ex Is WebException Then CType(ex, WebException).Response?.Close()
            WReq = Nothing
            Return False
        End Try
    End Function
End Class
