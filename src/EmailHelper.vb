' Builds a MailMessage from semicolon-separated address strings and sends it through the one
' SmtpClient that the instance keeps for its lifetime. The host comes from the constructor or from
' EmailHost. SendEmail reports success as a Boolean instead of throwing. Credentials set during
' one send stay on the client for later sends.
Imports System.Net.Mail

Public Class EmailHelper

    Dim EmailClient As SmtpClient

    Public Sub New(ByVal _EmailServer As String)
        EmailClient = New SmtpClient
        EmailClient.Host = _EmailServer
    End Sub

    Public Sub New()
        EmailClient = New SmtpClient
    End Sub

    Public Property EmailHost
        Get
            Return EmailClient.Host
        End Get
        Set(ByVal value)
            EmailClient.Host = value
        End Set
    End Property


    Public Function SendEmail(ByVal EmailAddressFrom As String, ByVal EmailFrom As String, ByVal EmailAddressTo As String, ByVal CCAddress As String, ByVal BCCAddress As String, ByVal Subject As String, ByVal Content As String, Optional ByVal isHTML As Boolean = True, Optional ByVal FileToAttach As List(Of String) = Nothing, Optional ByVal EmailUsername As String = "", Optional ByVal EmailPassword As String = "", Optional ByVal ReplyTo As String = "") As Boolean

        Dim MailMsg As New MailMessage
        Dim ReturnStatus As Boolean

        ' Null To, CC and BCC strings become empty so that the Split calls below can't fail, and
        ' an empty string then adds no recipients.
        If EmailAddressTo Is Nothing Then
            EmailAddressTo = ""
        End If

        If CCAddress Is Nothing Then
            CCAddress = ""
        End If

        If BCCAddress Is Nothing Then
            BCCAddress = ""
        End If

        Try
            MailMsg.DeliveryNotificationOptions = DeliveryNotificationOptions.OnFailure

            ' The display name is used only when EmailFrom has text; a null or malformed sender
            ' address throws inside the Try and makes the method return False.
            If Not String.IsNullOrEmpty(EmailFrom) Then
                MailMsg.From = New MailAddress(EmailAddressFrom, EmailFrom)
            Else
                MailMsg.From = New MailAddress(EmailAddressFrom)
            End If

            ' Entries are trimmed and blank ones are skipped, so a list such as "one; ;two;"
            ' yields the two entries one and two. Any entry that MailAddress rejects aborts the
            ' whole send.
            Dim AllToAddresses As String() = EmailAddressTo.Split(";")
            Dim AllCCAddresses As String() = CCAddress.Split(";")
            Dim AllBCCAddresses As String() = BCCAddress.Split(";")

            For I% = 0 To AllToAddresses.Length - 1
                If AllToAddresses(I%).Trim.Length > 0 Then
                    MailMsg.To.Add(New MailAddress(AllToAddresses(I%).Trim))
                End If
            Next

            For I% = 0 To AllCCAddresses.Length - 1
                If AllCCAddresses(I%).Trim.Length > 0 Then
                    MailMsg.CC.Add(New MailAddress(AllCCAddresses(I%).Trim))
                End If
            Next

            For I% = 0 To AllBCCAddresses.Length - 1
                If AllBCCAddresses(I%).Trim.Length > 0 Then
                    MailMsg.Bcc.Add(New MailAddress(AllBCCAddresses(I%).Trim))
                End If
            Next

            If Not String.IsNullOrEmpty(ReplyTo) Then
                Dim AllReplyTo As String() = ReplyTo.Split(";")

                For I% = 0 To AllReplyTo.Count - 1
                    If AllReplyTo(I%).Trim.Length > 0 Then
                        MailMsg.ReplyToList.Add(New MailAddress(AllReplyTo(I%).Trim))
                    End If
                Next
            End If

            MailMsg.Subject = Subject
            MailMsg.Body = Content

            MailMsg.IsBodyHtml = isHTML

            ' Paths that don't exist are left out instead of failing the send.
            If Not FileToAttach Is Nothing Then
                For I% = 0 To FileToAttach.Count - 1
                    If IO.File.Exists(FileToAttach.Item(I%)) Then
                        Dim ATT As New Attachment(FileToAttach.Item(I%))
                        MailMsg.Attachments.Add(ATT)
                    End If
                Next
            End If

            ' Credentials are only ever assigned, never cleared, so a later call with no username
            ' still sends with the earlier ones.
            If Not String.IsNullOrEmpty(EmailUsername) Then
                EmailClient.Credentials = New System.Net.NetworkCredential(EmailUsername, EmailPassword)
            End If

            EmailClient.Send(MailMsg)
            ReturnStatus = True
        Catch ex As Exception
            ReturnStatus = False
        Finally
            ' Closes the attached files, which Mono's MailMessage.Dispose would leave open.
            MailMsg.Attachments.Dispose()
        End Try


        Return ReturnStatus
    End Function


End Class
