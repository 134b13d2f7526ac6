Imports System.Collections.Specialized
Imports System.Configuration
Imports System.IO
Imports Xunit

Public Class MailComponentTests
    ''' <summary>
    ''' Builds a mail that is ready to send, with sender, recipient, HTML body and one attachment.
    ''' It first writes invoice.txt into the application folder, so the attachment it names by that
    ''' file name exists.
    ''' </summary>
    Private Function NewMail(ByVal subject As String) As MailComponent
        Dim mail = PageHost.Open(Of MailComponent)()
        File.WriteAllText(AppDomain.CurrentDomain.BaseDirectory & "invoice.txt", "Invoice 42")
        mail.MailFrom = "accounts@example.com"
        mail.MailTo = "client@example.com"
        mail.MailSubject = subject
        mail.MailBody = "<p>Your invoice is attached.</p>"
        mail.MailAttachments.Add("invoice.txt")
        Return mail
    End Function

    <Fact>
    Public Sub SendsAMailWithItsAttachment()
        ' A fresh GUID in the subject keeps this run's mail apart from everything already in the
        ' shared SMTP log.
        Dim subject = "Invoice " & Guid.NewGuid().ToString()
        Dim mail = NewMail(subject)
        mail.SendMail()
        ' MailSuccess reports the outcome as the text "True" or "False", and MailError stays empty
        ' after a clean send.
        Assert.Equal("True", mail.MailSuccess)
        Assert.Equal("", mail.MailError)
        ' What the SMTP server that the test command started has printed.
        Dim log = File.ReadAllText(Environment.GetEnvironmentVariable("SMTP_LOG"))
        Assert.Contains("Subject: " & subject, log)
        Assert.Contains("invoice.txt", log)
        ' A missing attachment keeps the whole mail back.
        Dim incomplete = NewMail(subject & " again")
        incomplete.MailAttachments.Add("missing.txt")
        incomplete.SendMail()
        Assert.Equal("False", incomplete.MailSuccess)
        Assert.Equal("Mail Attachment Problem Occured.", incomplete.MailError)
        ' The log is read again after the failed send, so any part of that mail that reached the
        ' server would show up here.
        Assert.DoesNotContain(subject & " again", File.ReadAllText(Environment.GetEnvironmentVariable("SMTP_LOG")))
    End Sub

    <Fact>
    Public Sub SendsWithABlankSubjectAndSaysSo()
        Dim mail = NewMail("")
        mail.SendMail()
        ' A blank subject is only a warning: the send still succeeds, while MailError carries the
        ' note.
        Assert.Equal("True", mail.MailSuccess)
        Assert.Equal("Email Subject is blank.", mail.MailError)
    End Sub

    <Fact>
    Public Sub ReportsAServerThatDoesNotAnswer()
        Dim mail = NewMail("Nobody listens")
        ' The page's settings are read-only: open them to point EmailServer where nothing listens.
        Dim settings As NameValueCollection = ConfigurationManager.AppSettings
        Dim server = settings("EmailServer")
        ' Clears the collection's internal read-only flag through reflection, so the assignment on
        ' the next line is allowed.
        GetType(NameObjectCollectionBase).GetProperty("IsReadOnly", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).SetValue(settings, False)
        settings("EmailServer") = "127.0.0.2"
        Try
            mail.SendMail()
            Assert.Equal("False", mail.MailSuccess)
            ' The socket's refusal text is passed through unchanged as MailError.
            Assert.Equal("Connection refused", mail.MailError)
        Finally
            ' Restores the saved server inside Finally, so later tests, which read the same
            ' settings, get the real one back even when an assertion fails.
            settings("EmailServer") = server
        End Try
    End Sub
End Class
