' Sends plain-text email through System.Net.Mail using SMTP settings taken from an MPSettings
' object, and records each send for the client identified by ClientGUID. SendEmailEx always calls
' GetEMailSettings first, and that call overwrites the server, sender, credential, port, SSL and
' timeout fields. Values set through those properties beforehand are therefore replaced on every
' send. ClientGUID must be set, directly or as a side effect of GetEmailAddress, before sending,
' because the audit entries and contact-history records link to that client. After a successful
' send, AddToContactHistoryEx chooses how the message is recorded from the message type.
Imports LumiSoft.Net
Imports System.Net
Imports System.Reflection
Imports System.IO
Imports System.Net.Mail
Imports vellaLix.Data
Imports DevExpress.XtraEditors
Imports DevExpress.Xpo
Imports MPLicense

Public Class uEmail
    ''' <summary>
    ''' The settings source is dereferenced by GetEMailSettings and SendEmailEx, so it must not be
    ''' Nothing.
    ''' </summary>
    Private _mPS As MPSettings
    Private _adhocEmailSubjectLine As String
    Private _clientGUID As Guid
    Private _computerName As String
    Private _emailAddress As String
    Private _messageBody As String
    Private _sendername As String
    Private _sMTPConfirmationSubjectLine As String
    Private _sMTPJobEmailSubjectLine As String
    Private _sMTPPort As Integer = 25
    Private _sMTPSendFromAddress As String
    Private _sMTPSendFromName As String
    ''' <summary>
    ''' The timeout is held in milliseconds; the settings store seconds.
    ''' </summary>
    Private _sMTPTimeout As Integer = 10000
    Private _smtpServer As String
    Private _useSSL As Boolean
    Private _smtpUsername As String = ""
    Private _smtpPassword As String = ""
    Private _attachment As Attachment
    Private _sessionID As String

    ''' <summary>
    ''' The type picks the default subject and, after sending, the history route: AppointmentChange
    ''' is not recorded, Adhoc is saved through ClientEmailSave, and the others create a Contacts
    ''' record.
    ''' </summary>
    Public Enum EmailMessageType
        Job
        Confirmation
        Adhoc
        AppointmentChange
    End Enum

    Public Sub New(ByVal MPS As MPSettings)
        _mPS = MPS
    End Sub

    ''' <summary>
    ''' Copies the SMTP settings into this object and returns False, after showing a warning box,
    ''' when the server, practice name or from address is blank. The practice name becomes the
    ''' sender's display name.
    ''' </summary>
    Public Function GetEMailSettings() As Boolean
        Dim retVal As Boolean

        'Load settings from _MPS
        _smtpServer = _mPS.SMTPServer
        _sMTPSendFromName = _mPS.PracticeName
        _sMTPSendFromAddress = _mPS.UserEmailAddress
        _smtpUsername = _mPS.SMTPUsername
        _smtpPassword = _mPS.SMTPPassword
        'Check port
        If _mPS.SMTPPort = 0 Then
            ' A port of 0 means unset and falls back to 25.
            _sMTPPort = 25
        Else
            _sMTPPort = _mPS.SMTPPort
        End If
        If IsNothing(_mPS.SMTPTimeout) Then
            _sMTPTimeout = 10000
        Else
            ' The stored value is in seconds, e.g. 30 becomes 30000 ms.
            _sMTPTimeout = _mPS.SMTPTimeout * 1000
        End If
        Select Case _mPS.SMTPUseSSL
            Case True 'Value is yes
                _useSSL = True
            Case Else
                _useSSL = False
        End Select


        ' VB's = treats Nothing as equal to String.Empty, so a missing value fails this check just
        ' like a blank one.
        If _smtpServer = String.Empty OrElse _sMTPSendFromName = String.Empty OrElse _sMTPSendFromAddress = String.Empty Then
            XtraMessageBox.Show("Please ensure that your Email details - Outgoing Email server, " &
                                     "'Send from' email address and Practice Name are all filled in the Options screen " &
                                     "before attempting to send an email.",
                                     "Email settings incomplete",
                                     MessageBoxButtons.OK,
                                     MessageBoxIcon.Exclamation)
            retVal = False
        Else
            retVal = True
        End If

        Return retVal

    End Function

    Public Property Attachment As Attachment
        Get
            Return _attachment
        End Get
        Set(ByVal Value As Attachment)
            _attachment = Value
        End Set
    End Property

    ''' <summary>
    ''' Used as the subject only for Adhoc messages sent without an explicit subject.
    ''' </summary>
    Public Property AdhocEmailSubjectLine() As String
        Get
            Return Me._adhocEmailSubjectLine
        End Get
        Set(ByVal Value As String)
            Me._adhocEmailSubjectLine = Value
        End Set
    End Property

    Public Property ClientGUID() As Guid
        Get
            Return Me._clientGUID
        End Get
        Set(ByVal Value As Guid)
            Me._clientGUID = Value
        End Set
    End Property

    Public Property ComputerName() As String
        Get
            Return Me._computerName
        End Get
        Set(ByVal Value As String)
            Me._computerName = Value
        End Set
    End Property

    Public Property EmailAddress() As String
        Get
            Return Me._emailAddress
        End Get
        Set(ByVal Value As String)
            Me._emailAddress = Value
        End Set
    End Property

    Public Property MessageBody() As String
        Get
            Return Me._messageBody
        End Get
        Set(ByVal Value As String)
            Me._messageBody = Value
        End Set
    End Property

    Public Property Sendername() As String
        Get
            Return Me._sendername
        End Get
        Set(ByVal Value As String)
            Me._sendername = Value
        End Set
    End Property

    ''' <summary>
    ''' Used for Confirmation messages unless they go out as Email2SMS.
    ''' </summary>
    Public Property SMTPConfirmationSubjectLine() As String
        Get
            Return Me._sMTPConfirmationSubjectLine
        End Get
        Set(ByVal Value As String)
            Me._sMTPConfirmationSubjectLine = Value
        End Set
    End Property

    Public Property SMTPServer() As String
        Get
            Return Me._smtpServer
        End Get
        Set(ByVal Value As String)
            Me._smtpServer = Value
        End Set
    End Property

    Public Property SMTPJobEmailSubjectLine() As String
        Get
            Return Me._sMTPJobEmailSubjectLine
        End Get
        Set(ByVal Value As String)
            Me._sMTPJobEmailSubjectLine = Value
        End Set
    End Property

    Public Property SMTPPort() As Integer
        Get
            Return Me._sMTPPort
        End Get
        Set(ByVal Value As Integer)
            Me._sMTPPort = Value
        End Set
    End Property

    Public Property SMTPSendFromAddress() As String
        Get
            Return Me._sMTPSendFromAddress
        End Get
        Set(ByVal Value As String)
            Me._sMTPSendFromAddress = Value
        End Set
    End Property

    Public Property SMTPSendFromName() As String
        Get
            Return Me._sMTPSendFromName
        End Get
        Set(ByVal Value As String)
            Me._sMTPSendFromName = Value
        End Set
    End Property

    Public Property SMTPTimeout() As Integer
        Get
            Return Me._sMTPTimeout
        End Get
        Set(ByVal Value As Integer)
            Me._sMTPTimeout = Value
        End Set
    End Property

    Public Property SMTPPassword() As String
        Get
            Return Me._smtpPassword
        End Get
        Set(ByVal Value As String)
            Me._smtpPassword = Value
        End Set
    End Property

    Public Property SMTPUsername() As String
        Get
            Return Me._smtpUsername
        End Get
        Set(ByVal Value As String)
            Me._smtpUsername = Value
        End Set
    End Property

    Public Property SessionID() As String
        Get
            Return Me._sessionID
        End Get
        Set(ByVal Value As String)
            Me._sessionID = Value
        End Set
    End Property

    Public Property UseSSL() As Boolean
        Get
            Return Me._useSSL
        End Get
        Set(ByVal Value As Boolean)
            Me._useSSL = Value
        End Set
    End Property

    ''' <summary>
    ''' Returns True if an HTTP request to a fixed public address gets a response. Any exception,
    ''' including DNS failure, timeout or an error status that makes GetResponse throw, yields
    ''' False. The call blocks until the request completes or times out.
    ''' </summary>
    Public Function CheckInternet() As Boolean
        Dim myRequest As WebRequest
        myRequest = WebRequest.Create(New Uri("http://www.google.com/"))

        Try
            myRequest.GetResponse().Close()
            myRequest = Nothing
            Return True
        Catch ex As Exception
            myRequest = Nothing
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Saves the MIME message through ClientEmailSave, then writes a Contacts record of type Email
    ''' with MessageBody and today's date for ClientGUID. The record is committed in its own
    ''' UnitOfWork, which the Using block disposes.
    ''' </summary>
    Public Sub AddToContactHistory(ByVal _email As Mime.Mime)
        'We have to do this as some emails are sent with this info missing, but they
        'do have an email body
        Dim CHSave As New ClientEmailSave
        CHSave.SaveEmail(ClientGUID, _email)

        Using ContactHistorySession As New UnitOfWork
            Dim newContact As New Contacts(ContactHistorySession)

            newContact.MessageDetail = MessageBody
            newContact.ContactDate = Date.Today            'Log the contact
            newContact.ContactTime = Now
            newContact.ContactTypes = ContactHistorySession.GetObjectByKey(Of ContactTypes)(ApplicationEnums.ContactType.Email)

            newContact.Client = ContactHistorySession.GetObjectByKey(Of Client)(ClientGUID)
            ContactHistorySession.Save(newContact)
            ContactHistorySession.CommitChanges()
        End Using

    End Sub

    ''' <summary>
    ''' Sets ClientGUID as a side effect. Returns the first address flagged primary. With none
    ''' flagged, it returns the last address in the collection, or an empty string if there are
    ''' none. Example: A, B (primary), C gives B, while A, C gives C.
    ''' </summary>
    Public Function GetEmailAddress(ByVal _client As Client) As String
        Dim retAddress As String = String.Empty

        ClientGUID = _client.ClientGUID

        For Each _email As Data.Email In _client.Emails

            If _email.PrimaryEmail = True Then
                retAddress = _email.EmailAddress
                Return retAddress
            Else
                retAddress = _email.EmailAddress
            End If

        Next

        Return retAddress

    End Function

    ''' <summary>
    ''' Same selection rule as the overload above, but reads the client's addresses from the
    ''' database by GUID instead of from a loaded Client.
    ''' </summary>
    Public Function GetEmailAddress(ByVal _clientGUID As Guid) As String
        Dim retAddress As String = String.Empty

        ClientGUID = _clientGUID

        Dim _emails As XPCollection(Of Data.Email)
        _emails = New XPCollection(Of Data.Email)(New UnitOfWork, Data.Email.Fields.Client = ClientGUID)

        For Each _email As Data.Email In _emails

            If _email.PrimaryEmail = True Then
                retAddress = _email.EmailAddress
                Return retAddress
            Else
                retAddress = _email.EmailAddress
            End If

        Next
        Return retAddress

    End Function

    ''' <summary>
    ''' Returns False only when the settings are incomplete. Any other failure is written to the
    ''' audit log and then rethrown, so callers must handle exceptions. _attachments holds file
    ''' paths.
    ''' </summary>
    Public Function SendEmailEx(ByVal _EmailAddress As List(Of String),
                                ByVal _Message As String,
                                ByVal _EmailMessageType As EmailMessageType,
                                Optional ByVal _attachments As List(Of String) = Nothing,
                                Optional TestMessage As Boolean = False,
                                Optional ByVal IsEmail2SMS As Boolean = False,
                                Optional ByVal _Subject As String = "") As Boolean

        Dim mailMessage As Net.Mail.MailMessage
        Dim AttachedFiles As String

        Dim FromAddress As String
        Dim smtpClient As Net.Mail.SmtpClient

        Try


            'Retrieve settings
            If GetEMailSettings() = False Then
                Return False
                Exit Function
            End If

            'Set the message body as the passed value
            MessageBody = _Message

            'Assign from address
            FromAddress = SMTPSendFromName

            'Get subject line
            If String.IsNullOrEmpty(_Subject) Then
                Dim _msg As String = ""
                Select Case _EmailMessageType
                    Case EmailMessageType.Job
                        _Subject = SMTPJobEmailSubjectLine
                        _msg = "recall"
                    Case EmailMessageType.Confirmation
                        If IsEmail2SMS = True Then
                            _Subject = "Email2SMS"
                        Else
                            _Subject = SMTPConfirmationSubjectLine
                        End If
                        _msg = "appointment confirmation"
                    Case EmailMessageType.Adhoc
                        _Subject = AdhocEmailSubjectLine
                        _msg = "Adhoc email"
                    Case Else
                        _Subject = String.Empty
                End Select
            End If


            'Build recipients and attachments
            mailMessage = New Net.Mail.MailMessage
            For Each item In _EmailAddress
                ' Each string must parse as an address or Add throws, which lands in the Catch
                ' block. An empty list makes Send throw because there are no recipients.
                mailMessage.[To].Add(item)
            Next

            ' GetEMailSettings has already required a non-blank from address and practice name, so
            ' MailAddress gets valid inputs here.
            mailMessage.From = New System.Net.Mail.MailAddress(SMTPSendFromAddress, SMTPSendFromName)
            If Not String.IsNullOrWhiteSpace(SMTPSendFromAddress) Then
                mailMessage.ReplyToList.Add(SMTPSendFromAddress)
            End If

            mailMessage.Subject = _Subject
            mailMessage.Body = _Message
            mailMessage.IsBodyHtml = False

            AttachedFiles = ""

            If Not IsNothing(_attachments) AndAlso _attachments.Count > 0 Then
                For Each sFile In _attachments
                    mailMessage.Attachments.Add(New Net.Mail.Attachment(sFile))
                    ' The file names build a space-separated list, e.g. "a.pdf b.pdf ", which is
                    ' passed on to the contact-history save.
                    AttachedFiles &= My.Computer.FileSystem.GetFileInfo(sFile).Name & " "
                Next

            End If

            'Build SMTP Client object
            smtpClient = New Net.Mail.SmtpClient

            smtpClient.Host = SMTPServer
            ' This one host, matched case-insensitively, always uses port 587 with SSL, ignoring
            ' the configured port and SSL flag.
            If SMTPServer.ToLower.Equals("smtp.gmail.com") Then
                smtpClient.Port = 587
                smtpClient.EnableSsl = True
            Else
                smtpClient.Port = SMTPPort
                smtpClient.EnableSsl = UseSSL
            End If

            'Authentication??
            If Not String.IsNullOrEmpty(SMTPUsername) Then
                ' Credentials are sent only when a username is configured; otherwise the
                ' connection is unauthenticated.
                smtpClient.Credentials = New System.Net.NetworkCredential(SMTPUsername, SMTPPassword)
            Else
                smtpClient.Credentials = Nothing
            End If

            ' Uses the settings value in seconds converted to milliseconds, the same conversion as
            ' GetEMailSettings.
            smtpClient.Timeout = _mPS.SMTPTimeout * 1000

            'Log email send event
            Dim NewSession As UnitOfWork = New UnitOfWork
            ' The EMAIL:SENT audit entry is committed before Send runs, so a failed send leaves
            ' both this entry and an EMAIL:EXCEPTION entry.
            Dim auditEntry As New Audit(NewSession)
            auditEntry.UserID = Config.GetUserID
            auditEntry.AuditDate = Date.Now
            auditEntry.Action = Data.Action.Read

            ' The recipient list string is cut to its first 255 characters to fit the
            ' audited-record field.
            auditEntry.AuditedRecord = If(mailMessage.[To].ToString.Length > 255, mailMessage.[To].ToString.Substring(0, 255), mailMessage.[To].ToString)
            auditEntry.RecordKey = "EMAIL:SENT"
            auditEntry.Client = NewSession.GetObjectByKey(Of Client)(ClientGUID)
            NewSession.CommitChanges()

            'send message
            smtpClient.Send(mailMessage)

            ' Test messages and Email2SMS messages are sent but never recorded in contact history.
            If TestMessage = False Then

                If IsEmail2SMS = False Then
                    'Add to contact list
                    For Each attachment As Attachment In mailMessage.Attachments
                        ' Send has read the attachment streams to the end; rewinding them lets the
                        ' history save read the attachments again.
                        attachment.ContentStream.Position = 0
                    Next

                    AddToContactHistoryEx(mailMessage, _EmailMessageType, AttachedFiles)
                End If
            End If

            'Cleanup
            mailMessage.Attachments.Dispose()
            ' Disposal comes after the history save because that save still reads the attachment
            ' streams.
            mailMessage.Dispose()

            Return True


        Catch ex As Exception
            'Unable to send email - log exception
            If mailMessage IsNot Nothing Then mailMessage.Dispose()
            ' A separate session logs the exception message, cut to 255 characters, against the
            ' current client before the bare Throw rethrows it with its original stack.
            Dim NewSession As UnitOfWork = New UnitOfWork
            Dim auditEntry As New Audit(NewSession)
            auditEntry.UserID = Config.GetUserID
            auditEntry.AuditDate = Date.Now
            auditEntry.Action = Data.Action.Read

            auditEntry.AuditedRecord = If(ex.Message.ToString.Length > 255, ex.Message.ToString.Substring(0, 255), ex.Message.ToString)
            auditEntry.RecordKey = "EMAIL:EXCEPTION"
            auditEntry.Client = NewSession.GetObjectByKey(Of Client)(ClientGUID)
            NewSession.CommitChanges()

            Throw

        End Try

    End Function

    ''' <summary>
    ''' Records an already sent message in the client's history according to its type; MessageBody
    ''' and ClientGUID must already hold the sent body and the target client.
    ''' </summary>
    Public Sub AddToContactHistoryEx(_email As MailMessage, _EmailMessageType As EmailMessageType, _attachment As String)
        Select Case _EmailMessageType
            ' AppointmentChange messages are deliberately not recorded.
            Case EmailMessageType.AppointmentChange

            Case EmailMessageType.Adhoc
                'We have to do this as some emails are sent with this info missing, but they
                'do have an email body
                Dim CHSave As New ClientEmailSave
                ' Adhoc messages are saved whole, with the attachment-name list, through
                ' ClientEmailSave.
                CHSave.SaveEmailEx(ClientGUID, _email, _attachment)
            Case Else

                ' Other types create a Contacts record holding MessageBody, today's date and the
                ' Email contact type, committed in its own session.
                Using ContactHistorySession As New UnitOfWork
                    Dim newContact As New Contacts(ContactHistorySession)

                    newContact.MessageDetail = MessageBody
                    newContact.ContactDate = Date.Today            'Log the contact
                    newContact.ContactTime = Now
                    newContact.ContactTypes = ContactHistorySession.GetObjectByKey(Of ContactTypes)(ApplicationEnums.ContactType.Email)

                    newContact.Client = ContactHistorySession.GetObjectByKey(Of Client)(ClientGUID)
                    ContactHistorySession.CommitChanges()
                End Using

        End Select
    End Sub

End Class
