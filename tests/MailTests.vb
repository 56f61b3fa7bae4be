Imports System.ComponentModel
Imports System.Drawing.Imaging
Imports System.IO
Imports ObvaRix.Mail
Imports Xunit

' Mono's SmtpClient refuses UseDefaultCredentials = True, so Send and SendAsnyc cannot run here.
Public Class MailTests

    <Fact>
    Public Sub Bodies_BecomeViewsWithTheirImage()
        Using text = New SecureMail.PlainTextBody("Hello").ToView
            Assert.Equal("text/plain", text.ContentType.MediaType)
            Assert.Equal("Hello", New StreamReader(text.ContentStream).ReadToEnd)
            Assert.Empty(text.LinkedResources)
        End Using

        Dim png As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N") & ".png")
        Using bmp As New Bitmap(2, 2)
            bmp.Save(png, ImageFormat.Png)
        End Using
        Using html = New SecureMail.HtmlTextBody("<img src=""cid:logo"">", png, "logo").ToView
            Assert.Equal("text/html", html.ContentType.MediaType)
            Dim image = Assert.Single(html.LinkedResources)
            Assert.Equal("logo", image.ContentId)
            Assert.Equal(New FileInfo(png).Length, image.ContentStream.Length)
        End Using
        Assert.Empty(New SecureMail.HtmlTextBody("<p>plain</p>").ToView.LinkedResources)
        Using html = New SecureMail.HtmlTextBody().ToView
            Assert.Equal("text/html", html.ContentType.MediaType)
            Assert.Empty(html.LinkedResources)
        End Using
    End Sub

    <Fact>
    Public Sub Attachment_SendsOnlyTheFileName()
        Dim dir As String = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), Guid.NewGuid.ToString("N"))).FullName
        File.WriteAllText(Path.Combine(dir, "report.txt"), "data")
        Using attach = New SecureMail.Attachment(Path.Combine(dir, "report.txt")).ToAttachment
            Assert.Equal("report.txt", attach.ContentDisposition.FileName)
            Assert.Equal(4, attach.ContentStream.Length)
        End Using

        ' When an asynchronous send ends, the state passed with it (the message) is released and a
        ' failure keeps its cause. Mono's MailMessage.Dispose leaves attachment streams open, so a
        ' stream stands for the message here.
        Dim content As New MemoryStream(New Byte() {1})
        Dim refused As New IOException("refused")
        Dim failure = Assert.Throws(Of Exception)(Sub() Call New SecureMail().OnMessageSent(Nothing, New AsyncCompletedEventArgs(refused, False, content)))
        Assert.Same(refused, failure.InnerException)
        Assert.False(content.CanRead)
    End Sub

End Class
