Imports System.IO
Imports System.Text
Imports System.Windows.Forms
Imports Microsoft.Office.Interop.Outlook
Imports vellaLix.Data

Public Class MessagingClientEmailTests
    Inherits DatabaseTest
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder under the temp path, named with a fresh GUID, and
    ''' Dispose deletes it afterwards.
    ''' </summary>
    Private ReadOnly _storage As String = Path.Combine(Path.GetTempPath(), "msg-docs-" & Guid.NewGuid().ToString("N"))
    Private _ann As Guid

    ''' <summary>User 5 logged in, client Ann, document storage in a fresh folder, and the e-mail view set on Ann.</summary>
    Private Function ArrangeView() As IClientEmailAdd
        ' These registry values name the logged-in user and the root folder that filed mail is
        ' copied under. Dispose clears the folder value again.
        MPLicense.Config.SetRegistryValue("UserID", "5")
        MPLicense.Config.SetRegistryValue("LocalDocumentFolder", _storage)
        Using uow = NewUow()
            Dim user As New Users(uow) With {.UserID = 5}
            _ann = New Client(uow) With {.FirstName = "Ann", .LastName = "Lee"}.ClientGUID
            uow.CommitChanges()
        End Using
        Dim view = Substitute.For(Of IClientEmailAdd)()
        ' The view's e-mail record carries only Ann's client GUID, and that GUID names the
        ' sub-folder the mail is filed in.
        view.Email.Returns(New vellaLix.DallaNia.Email With {.ClientGUID = _ann})
        Return view
    End Function

    Private Function StoredContact() As Contacts
        ' Exactly one contact row must exist. It is read through a new unit of work, so it
        ' reflects committed data.
        Dim contact = Assert.Single(New XPCollection(Of Contacts)(NewUow()))
        Assert.Equal(_ann, contact.Client.ClientGUID)
        Assert.Equal(2, contact.ContactTypes.ContactTypeID)
        ' DocumentLocation is stored relative to the storage root with backslashes, which are
        ' turned into forward slashes so the joined path resolves here. The location also serves
        ' as the assertion message.
        Assert.True(File.Exists(_storage & contact.DocumentLocation.Replace("\", "/")), contact.DocumentLocation)
        Return contact
    End Function

    <Fact>
    Public Sub DroppedMailIsPreviewedThenFiledInTheClientFolder()
        Dim presenter As New ClientEmailAddPresenter(ArrangeView())
        ' Raw MIME: a multipart message with a plain-text part and one PDF attachment given as a
        ' short base64 body.
        Dim mime = LumiSoft.Net.Mime.Mime.Parse(Encoding.ASCII.GetBytes(String.Join(vbCrLf, {
            "From: Ann Lee <ann@example.com>", "Subject: Re: Scan results", "Date: Mon, 6 May 2024 09:00:00 +1000", "MIME-Version: 1.0",
            "Content-Type: multipart/mixed; boundary=b", "", "--b", "Content-Type: text/plain", "", "See attached.", "--b",
            "Content-Type: application/pdf", "Content-Disposition: attachment; filename=scan.pdf", "Content-Transfer-Encoding: base64", "", "JVBERg==", "--b--", ""})))
        ' The preview shows the subject with its colon turned into a hyphen, the sender as a
        ' quoted display name plus address, and the attachment file name.
        Assert.Equal("Title: Re- Scan results" & vbCrLf & "Sender: ""Ann Lee"" <ann@example.com>" & vbCrLf & "scan.pdf", presenter.GetEmailDetails(mime))
        presenter.SaveEmail(mime)
        Dim contact = StoredContact()
        ' For the file name, the colon and every space become hyphens: "Re: Scan results" becomes
        ' "Re- Scan results" and then "Re--Scan-results". It is filed as .eml under Ann's GUID
        ' folder.
        Assert.Equal($"\{_ann}\Re--Scan-results.eml", contact.DocumentLocation)
        ' MessageDetail starts with the cleaned file name rather than the preview's title line,
        ' and it ends with the attachment names.
        Assert.StartsWith("Re--Scan-results" & vbCrLf & "Sender: ""Ann Lee"" <ann@example.com>" & vbCrLf, contact.MessageDetail)
        Assert.EndsWith(vbCrLf & "scan.pdf", contact.MessageDetail)
        ' The stored .eml file keeps the message body text.
        Assert.Contains("See attached.", File.ReadAllText(_storage & contact.DocumentLocation.Replace("\", "/")))
    End Sub

    <Fact>
    Public Sub OutlookSelectionIsFiledAndAMailWithoutSubjectIsRefused()
        Dim presenter As New ClientEmailAddPresenter(ArrangeView())
        ' The Outlook selection is shared state, so it is cleared here and again in Dispose.
        Dim selection = Microsoft.Office.Interop.Outlook.Application.CurrentExplorer.Selection
        selection.Clear()
        Dim mail As New MailItem With {.Subject = "Referral: Ann", .SenderName = "Dr Ray", .SenderEmailAddress = "ray@example.com"}
        mail.Attachments.Add("/tmp/letter.pdf")
        selection.Add(mail)
        ' For an Outlook item, the preview keeps the colon, shows SenderName and ends each
        ' attachment line with a line break. Only the attachment's file name is shown, without its
        ' folder.
        Assert.Equal("Title: Referral: Ann" & vbCrLf & "Sender: Dr Ray" & vbCrLf & "letter.pdf" & vbCrLf, presenter.GetEmailDetails())
        presenter.SaveEmail()
        Dim contact = StoredContact()
        ' Outlook mail is filed as .msg, and only the colon is replaced; the space stays.
        Assert.Equal($"\{_ann}\Referral- Ann.msg", contact.DocumentLocation)
        ' Unlike the preview, the stored detail names the sender by e-mail address.
        Assert.StartsWith("Referral- Ann" & vbCrLf & "Sender: ray@example.com" & vbCrLf, contact.MessageDetail)

        selection(0) = New MailItem With {.Subject = ""}
        ' MessageBoxes answers each box with OK and collects its text, so the refusal can be
        ' checked without a dialog blocking the test.
        Using boxes As New MessageBoxes(DialogResult.OK)
            presenter.SaveEmail()
            Assert.Contains("No Subject Line", Assert.Single(boxes.Texts))
        End Using
        ' The refused mail adds no contact, so the count is still the one from the first save.
        Assert.Equal(1, New XPCollection(Of Contacts)(NewUow()).Count)
    End Sub

    <Fact>
    Public Sub TheMailsAmongOtherSelectedItemsAreFiledAndTheirCopiesLeftFree()
        Dim presenter As New ClientEmailAddPresenter(ArrangeView())
        Dim selection = Microsoft.Office.Interop.Outlook.Application.CurrentExplorer.Selection
        selection.Clear()
        ' The appointment item in the selection is skipped, and only the mail is filed.
        selection.Add(Substitute.For(Of AppointmentItem)())
        selection.Add(New MailItem With {.Subject = "Scan results", .SenderEmailAddress = "ray@example.com"})
        presenter.SaveEmail()
        Dim stored = StoredContact().DocumentLocation
        ' With no colon in the subject, the file name keeps its space unchanged.
        Assert.Equal($"\{_ann}\Scan results.msg", stored)
        ' the checksummed files are not held open: the stored copy can be written again
        File.WriteAllText(_storage & stored.Replace("\", "/"), "")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Runs after each test. It clears the shared selection and the registry folder value so
        ' the next test starts empty, then removes this test's folder with its contents.
        Microsoft.Office.Interop.Outlook.Application.CurrentExplorer.Selection.Clear()
        MPLicense.Config.SetRegistryValue("LocalDocumentFolder", "")
        If Directory.Exists(_storage) Then Directory.Delete(_storage, True)
    End Sub

End Class
