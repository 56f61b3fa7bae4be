' SecureMail builds a MailMessage from its properties and sends it over SMTP with SSL, either
' blocking in Send or in the background in SendAsnyc. Both send paths set up the client the same
' way and call GetMailMessage, which gathers sender, subject, recipients, the text and HTML views
' and the file attachments. In the background path the client and message outlive the call and are
' disposed in OnMessageSent. The nested classes hold body text or a file name and turn them into
' mail library objects only when a message is built.
Imports System.Net.Mail
Imports System.Net
Imports System.IO
Imports System.Net.Mime
Namespace Mail
    Public Class SecureMail
        Implements IDisposable

        ''' <summary>
        ''' Each entry is parsed as a MailAddress in GetMailMessage, so a malformed address throws
        ''' when the message is built, not when it is added here.
        ''' </summary>
        Public Property ToAddress As New List(Of String)

        Public Property FromAddress As String

        Public Property Subject As String

        Public Property HostName As String

        Public Property Port As Integer

        Public Property SendCredentials As New NetworkCredential()

        ''' <summary>
        ''' Both bodies start out empty rather than Nothing, so both views are added to every
        ''' message unless a caller sets one to Nothing; the text view is always added before the
        ''' HTML view.
        ''' </summary>
        Public Property TextBody As New PlainTextBody
        Public Property HtmlBody As New HtmlTextBody

        Public Property Attachments As New List(Of Attachment)

        ''' <summary>
        ''' The returned message owns its views and the files opened for its attachments, so whoever
        ''' sends it must dispose it, as Send does with Using.
        ''' </summary>
        Private Function GetMailMessage() As MailMessage
            Dim message As New MailMessage
            message.From = New MailAddress(Me.FromAddress)
            message.Subject = Me.Subject
            For Each r As String In Me.ToAddress
                message.To.Add(New MailAddress(r))
            Next 'Adds all recipient E-Mails to the message

            If Me.TextBody IsNot Nothing Then message.AlternateViews.Add(TextBody.ToView)
            If Me.HtmlBody IsNot Nothing Then message.AlternateViews.Add(HtmlBody.ToView)

            ' Each ToAttachment call opens the named file, so a missing or locked file throws here
            ' and no message is returned.
            For Each f In Attachments
                message.Attachments.Add(f.ToAttachment)
            Next
            Return message 'Returns Created Message
        End Function

        ''' <summary>
        ''' Any failure is rethrown to the caller, so whenever this returns normally the result is
        ''' True.
        ''' </summary>
        Public Function Send() As Boolean
            Dim ok As Boolean = False
            Try
                Using SmtpServer As New SmtpClient(Me.HostName, Me.Port)
                    SmtpServer.EnableSsl = True 'Sends on defined Port and Host
                    SmtpServer.UseDefaultCredentials = True
                    ' The Credentials assignment after UseDefaultCredentials replaces the default
                    ' credentials that setting put in place, so this order matters.
                    SmtpServer.Credentials = Me.SendCredentials 'Enable use of SendCredentials
                    Using mail As MailMessage = Me.GetMailMessage 'Create Message with this instance's Values
                        SmtpServer.Send(mail) 'Send it!
                    End Using
                    ok = True
                End Using
            Catch ex As Exception
                Throw ex
            End Try
            Return ok
        End Function 'Send

        Public Sub SendAsnyc()
            Try
                ' This client is not in a Using block because it must stay open after the method
                ' returns.
                Dim SmtpServer As New SmtpClient(Me.HostName, Me.Port)
                SmtpServer.EnableSsl = True 'Same as Send but Async
                SmtpServer.UseDefaultCredentials = True
                SmtpServer.Credentials = Me.SendCredentials
                AddHandler SmtpServer.SendCompleted, AddressOf OnMessageSent
                Dim mail As MailMessage = Me.GetMailMessage 'Completion is handled in OnMessageSent
                ' The call returns before sending finishes, and the outcome arrives in
                ' OnMessageSent, which releases the client and the message passed as its state.
                SmtpServer.SendAsync(mail, mail)
            Catch ex As Exception
                Throw ex
            End Try
        End Sub

        ''' <summary>
        ''' The client and message are disposed before the outcome is checked, so they are released
        ''' even on cancellation or error; the exceptions raised here come from the completion
        ''' event, not from the SendAsnyc call.
        ''' </summary>
        Public Sub OnMessageSent(sender As Object, e As System.ComponentModel.AsyncCompletedEventArgs)
            TryCast(e.UserState, IDisposable)?.Dispose()
            TryCast(sender, IDisposable)?.Dispose()
            If e.Cancelled Then
                Throw New Exception("Send cancelled for mail")
            End If

            If e.Error IsNot Nothing Then
                Throw New Exception("Error " & e.Error.Message & " occurred when sending mail", e.Error)
            End If
        End Sub

#Region "Message Parts"

        Public Class PlainTextBody
            Implements IDisposable
            Public Body As String = ""
            Private disposedValue As Boolean

            Public Sub New(Body As String)
                Me.Body = Body
            End Sub

            Public Sub New()
            End Sub

            ''' <summary>
            ''' Passing Nothing for the encoding leaves the choice to the mail library.
            ''' </summary>
            Public Overridable Function ToView() As AlternateView
                Return AlternateView.CreateAlternateViewFromString(Me.Body, Nothing, MediaTypeNames.Text.Plain)
            End Function

            Public Overrides Function ToString() As String
                Return Body
            End Function

            ''' <summary>
            ''' Only marks the flag; there is nothing else to release.
            ''' </summary>
            Protected Overridable Sub Dispose(disposing As Boolean)
                Me.disposedValue = True
            End Sub

            Public Overridable Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
            End Sub
        End Class
        Public Class HtmlTextBody
            Inherits PlainTextBody
            Public Lrfn As String = ""
            Public Cid As String = ""

            Public Sub New()
            End Sub
            ''' <summary>
            ''' The file name and content ID are kept as given, Nothing included; ToView checks only
            ''' the file name.
            ''' </summary>
            Public Sub New(Body As String, Optional LinkedResourceFileName As String = Nothing, Optional ContentID As String = Nothing)
                MyBase.New(Body)
                Me.Lrfn = LinkedResourceFileName
                Me.Cid = ContentID
            End Sub

            ''' <summary>
            ''' The linked file is added only when a file name is set, and the HTML body can refer
            ''' to it through a cid: link with the matching Cid.
            ''' </summary>
            Public Overrides Function ToView() As AlternateView
                Dim view As AlternateView = AlternateView.CreateAlternateViewFromString(Me.Body, Nothing, MediaTypeNames.Text.Html)
                If Not String.IsNullOrEmpty(Me.Lrfn) Then
                    Dim img As New LinkedResource(Me.Lrfn)
                    img.ContentId = Me.Cid
                    view.LinkedResources.Add(img)
                End If
                Return view
            End Function

        End Class

        Public Class Attachment
            Implements IDisposable
            Public FileName As String = ""
            Private disposedValue As Boolean

            Public Sub New(FileName As String)
                Me.FileName = FileName
            End Sub

            Public Sub New()
            End Sub

            Public Function ToAttachment() As System.Net.Mail.Attachment
                Dim attach As System.Net.Mail.Attachment = New System.Net.Mail.Attachment(Me.FileName)
                ' Only the bare file name is shown to the recipient, so the local directory does
                ' not appear in the message.
                attach.ContentDisposition.FileName = Path.GetFileName(Me.FileName)
                Return attach
            End Function
            Protected Overridable Sub Dispose(disposing As Boolean)
                Me.disposedValue = True
            End Sub

            Public Sub Dispose() Implements IDisposable.Dispose
                Dispose(True)
            End Sub
        End Class

#End Region

#Region "IDisposable Support"
        Private disposedValue As Boolean ' To detect redundant calls

        ' IDisposable
        Protected Overridable Sub Dispose(disposing As Boolean)
            ' Disposal only drops the references to the bodies and attachments without disposing
            ' them; a second call does nothing.
            If Not Me.disposedValue Then
                If disposing Then
                    Me.TextBody = Nothing
                    Me.HtmlBody = Nothing
                    Me.Attachments = Nothing
                End If
                Me.disposedValue = True
            End If
        End Sub

        ' This code added by Visual Basic to correctly implement the disposable pattern.
        Public Sub Dispose() Implements IDisposable.Dispose
            Dispose(True)
            GC.SuppressFinalize(Me)
        End Sub
#End Region

    End Class
End Namespace
