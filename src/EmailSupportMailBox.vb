' Sends a support message over SMTP, with an optional single attachment. Send wraps that
' attachment in a list and passes it to the private SendMail overloads. The outer overload tries a
' fixed set of credentials in order. The inner overload builds, sends and disposes one message per
' attempt, and returns False on an SmtpException. The mail server name is chosen once by a DNS
' lookup and kept in a Static local, so later calls reuse that choice.
Imports System.Net.Mail


Public Module EmailSupportMailBox
    Public Sub Send(additionalEmails As String, displayName As String, subject As String, body As String, Optional attachment As Attachment = Nothing)
        Dim tempattachments As IEnumerable(Of Attachment) = Nothing
        If attachment IsNot Nothing Then
            ' Without an attachment the list stays Nothing, so the inner SendMail skips its
            ' attachment loop.
            tempattachments = New List(Of Attachment) From {attachment}
        End If
        SendMail(additionalEmails, displayName, subject, body, tempattachments)
    End Sub

    Private Sub SendMail(additionalEmails As String, displayName As String, subject As String, body As String, attachments As IEnumerable(Of Attachment))
        Dim passwords = {"<password-1>", "<password-2>"}

        ' Tries each credential in turn and stops at the first send that returns True. If every
        ' attempt fails, an SmtpException is thrown to the caller.
        For Each password In passwords
            If SendMail(additionalEmails, displayName, subject, body, attachments, password) Then
                Return
            End If
        Next
        Throw New SmtpException("The message could not be sent with any of the configured credentials.")
    End Sub

    Private Function SendMail(additionalEmails As String, displayName As String, subject As String, body As String, attachments As IEnumerable(Of Attachment), password As String) As Boolean
        Static Mailserver As String = Nothing
        ' On the first call, a failed DNS lookup of the first host selects the fallback host.
        ' Either way the value is no longer empty, so later calls never repeat the lookup.
        If String.IsNullOrEmpty(Mailserver) Then
            Try
                System.Net.Dns.GetHostEntry("mailhost.corp.example")
                Mailserver = "mailhost.corp.example"
            Catch ex As Exception
                Mailserver = "mail.mailbox.example"
            End Try
        End If
        Dim FromAddress = New MailAddress("support@mailbox.example", displayName)
        Dim ToAddress = New MailAddress("support@mailbox.example")

        Using message = New MailMessage(FromAddress, ToAddress)
            message.Subject = subject
            message.Body = body & vbCrLf & vbCrLf & "Sent on " & DateTime.Now.ToLongDateString & " " & DateTime.Now.ToLongTimeString


            Try
                Dim smtp = New SmtpClient
                smtp.Host = Mailserver
                smtp.Port = 587
                smtp.DeliveryMethod = SmtpDeliveryMethod.Network
                smtp.Credentials = New System.Net.NetworkCredential("support", password, "EXAMPLE")
                Using (smtp)
                    If Not String.IsNullOrWhiteSpace(additionalEmails) Then
                        ' Semicolons become commas because MailAddressCollection.Add parses a
                        ' comma-separated list, so two addresses joined by a semicolon add two
                        ' recipients.
                        message.To.Add(additionalEmails.Replace(";", ","))
                    End If
                    If Not attachments Is Nothing Then
                        For Each attachment As Attachment In attachments
                            message.Attachments.Add(attachment)
                        Next
                    End If
                    smtp.Send(message)
                End Using

                Return True
            Catch ex As SmtpException
                ' Clearing the attachments keeps End Using from disposing the caller's Attachment
                ' objects, which the next credential attempt adds to a new message.
                message.Attachments.Clear()
                Return False
            End Try
        End Using
    End Function

End Module
