' Collects mail settings through properties and sends one HTML message with SendMail using
' System.Web.Mail, recording the outcome in MailError and MailSuccess instead of throwing. Callers
' set the sender, recipients, subject, body and attachment file names, call SendMail, then read
' the two result properties. The SMTP server name is read from the EmailServer app setting on
' every send.
Imports System
Imports System.Configuration

Imports System.Web
Imports System.Web.Mail

Public Class MailComponent
    Inherits CommonFunction

    ''' <summary>
    ''' Attachment file names. When _useAppPath is True, each name is appended to the application's
    ''' base directory, so entries are relative to it.
    ''' </summary>
    Private mailDocs As New ArrayList
    Private _frm As String = ""
    Private _to As String = ""
    Private _cc As String = ""
    Private _useAppPath As Boolean = True
    Private _subject As String = ""
    Private _body As String = ""
    Private _mailError As String = ""
    Private _success As Boolean = False

    Public Property MailAttachments() As ArrayList
        Get
            Return mailDocs
        End Get

        Set(ByVal Value As ArrayList)
            mailDocs = Value
        End Set
    End Property

    Public Property MailFrom() As String
        Get
            Return _frm
        End Get

        Set(ByVal Value As String)
            _frm = Value
        End Set
    End Property

    Public Property MailTo() As String
        Get
            Return _to
        End Get

        Set(ByVal Value As String)
            _to = Value
        End Set
    End Property

    Public Property MailCc() As String
        Get
            Return _cc
        End Get

        Set(ByVal Value As String)
            _cc = Value
        End Set
    End Property

    ''' <summary>
    ''' The property is typed String but stores a Boolean: the setter converts text such as "False",
    ''' and the getter returns "True" or "False".
    ''' </summary>
    Public Property MailUseAppPath() As String
        Get
            Return _useAppPath
        End Get

        Set(ByVal Value As String)
            _useAppPath = Value
        End Set
    End Property


    Public Property MailSubject() As String
        Get
            Return _subject
        End Get

        Set(ByVal Value As String)
            _subject = Value
        End Set
    End Property

    Public Property MailBody() As String
        Get
            Return _body
        End Get

        Set(ByVal Value As String)
            _body = Value
        End Set
    End Property

    Public Property MailError() As String
        Get
            Return _mailError
        End Get

        Set(ByVal Value As String)
            _mailError = Value
        End Set
    End Property

    ''' <summary>
    ''' This uses the same String-over-Boolean conversion as MailUseAppPath, so readers get "True"
    ''' or "False".
    ''' </summary>
    Public Property MailSuccess() As String
        Get
            Return _success
        End Get

        Set(ByVal Value As String)
            _success = Value
        End Set
    End Property

    Public Function SendMail()

        Dim mailServer As String = ConfigurationSettings.AppSettings("EmailServer")
        Dim appPath As String = ""
        Dim attachFileName As String


        If _useAppPath Then
            appPath = AppDomain.CurrentDomain.BaseDirectory
        End If

        ' Each call reports only its own outcome.
        MailError = ""
        MailSuccess = False
        Try
            SmtpMail.SmtpServer = mailServer
            Dim newMessage As New MailMessage()
            ' These checks don't stop the send. Each missing field overwrites MailError, so only
            ' the last one found remains, and SmtpMail.Send is still attempted.
            If Not _frm = "" Then
                newMessage.From = _frm
            Else
                MailError = "From Email Id is blank."
            End If
            If Not _to = "" Then
                newMessage.To = _to
            Else
                MailError = "To Email Id is blank."

            End If
            If Not _cc = "" Then
                newMessage.Cc = _cc
            End If
            If Not _subject = "" Then
                newMessage.Subject = _subject
            Else
                MailError = "Email Subject is blank."
            End If
            If Not _body = "" Then
                newMessage.Body = _body
            Else
                MailError = "Email Body is blank."
            End If
            Dim i As Integer
            'Add Attachments if any
            Try
                For i = 0 To mailDocs.Count - 1
                    ' With the app path on, "docs\a.pdf" becomes the base directory followed by
                    ' docs\a.pdf. Any exception while adding, including one from a null list,
                    ' lands in the catch below.
                    attachFileName = appPath & mailDocs(i)
                    newMessage.Attachments.Add(New MailAttachment(attachFileName))
                Next
            Catch exp As Exception
                MailError = "Mail Attachment Problem Occured."
                ' The mail is not sent without all of its attachments.
                Exit Function
            End Try
            newMessage.BodyFormat = MailFormat.Html
            SmtpMail.Send(newMessage)
            ' Because the list is dropped after sending, MailAttachments must be set again before
            ' another SendMail. Otherwise the attachment loop fails on the null list and nothing
            ' is sent.
            mailDocs = Nothing
            MailSuccess = True
        Catch ex As Exception
            ' The failure's own text, e.g. the server's refusal, and MailSuccess stays False.
            MailError = ex.Message
        End Try


    End Function


End Class
