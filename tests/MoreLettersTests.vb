Imports System.IO
Imports System.Windows.Forms
Imports vellaLix.Data

Public Class MoreLettersTests
    Inherits DatabaseTest
    Implements IDisposable

    ''' <summary>
    ''' Each test instance gets its own folder, so runs do not share letters or stored documents.
    ''' Dispose deletes it.
    ''' </summary>
    Private ReadOnly _folder As String = Path.Combine(Path.GetTempPath(), "more-letters-" & Guid.NewGuid().ToString("N"))
    ''' <summary>
    ''' Document storage sits inside the per-instance folder, so deleting that folder also removes
    ''' the stored documents.
    ''' </summary>
    Private ReadOnly _storage As String = Path.Combine(_folder, "docs")
    ''' <summary>
    ''' Set by NewView and used by the tests to check where the client's documents are filed.
    ''' </summary>
    Private _ann As Guid

    ''' <summary>User 5 logged in, client Ann with an e-mail address, document storage in a fresh folder, and the letter editor's view on Ann.</summary>
    Private Function NewView() As ITemplateEditorTX
        Directory.CreateDirectory(_folder)
        ' Points document storage at the docs subfolder for the whole test. Dispose empties the
        ' setting again.
        MPLicense.Config.SetRegistryValue("LocalDocumentFolder", _storage)
        Dim uow = NewUow()
        LogIn(uow, 5)
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1}
        ' The client's e-mail address is what the send adds to the recipient list.
        Dim mail As New Data.Email(uow) With {.Client = ann, .EmailAddress = "ann@example.test"}
        uow.CommitChanges()
        _ann = ann.ClientGUID
        Dim view = Substitute.For(Of ITemplateEditorTX)()
        view.TemplateLocation = _folder
        ' A minimal layout file is written so the view's layout path points at a file that exists.
        File.WriteAllText(Path.Combine(_folder, "layout.xml"), "<XtraSerializer/>")
        view.LayoutFilePath.Returns(Path.Combine(_folder, "layout.xml"))
        view.ClientGUID.Returns(_ann)
        Return view
    End Function

    Private Function Letter(name As String) As String
        ' Writes a small letter into the per-instance folder and returns its full path, for use as
        ' an attachment or as a letter to record.
        Dim file = Path.Combine(_folder, name)
        IO.File.WriteAllText(file, "Dear Ann")
        Return file
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Clears the storage setting and deletes the folder even when the test failed, since xUnit
        ' disposes the instance after every test.
        MPLicense.Config.SetRegistryValue("LocalDocumentFolder", "")
        If Directory.Exists(_folder) Then Directory.Delete(_folder, True)
    End Sub

    <Fact>
    Public Sub LetterIsEMailedToTheRecipientsAndTheClient()
        Dim view = NewView()
        ' The empty recipient is dropped, and the client's own address is added after the listed
        ' one, giving the To line checked below.
        view.Recipients.Returns({"rob@example.test", ""})
        view.EmailSubject.Returns("Your letter")
        view.FileAttachment.Returns(Letter("letter.pdf"))
        Dim presenter As New TemplateEditorDXPresenter(view)
        ' SmtpSink listens on this port, and its task completes with the received message.
        ' Settings points the send at the same port.
        Dim received = SmtpSink(18451)

        Using boxes As New MessageBoxes(DialogResult.OK)
            presenter.EMailDoco("Please find attached", True, Settings(18451))
            Assert.Equal("MelreLio: Email successfully Sent", Assert.Single(boxes.Texts))
        End Using

        ' Waits up to ten seconds for the message, so a missing delivery fails the asserts below
        ' instead of hanging the test.
        Dim message = If(received.Wait(10000), received.Result, "nothing received")
        Assert.Contains("To: rob@example.test, ann@example.test", message)
        Assert.Contains("From: ""Lee Clinic"" <desk@clinic.example>", message)
        Assert.Contains("Subject: Your letter", message)
        Assert.Contains("Please find attached", message)
        Assert.Contains("filename=letter.pdf", message)
        ' A successful send leaves one EMAIL:SENT audit row naming the client and listing all
        ' recipients.
        Dim audit = New XPCollection(Of Audit)(NewUow()).Single(Function(a) a.RecordKey = "EMAIL:SENT")
        Assert.Equal({"Ann", "rob@example.test, ann@example.test"}, {audit.Client.FirstName, audit.AuditedRecord})
        Dim filed = Assert.Single(New XPCollection(Of Contacts)(NewUow()))   ' the sent mail, filed to Ann
        ' The sent message is filed as an .eml named after the subject, with the space replaced by
        ' a hyphen, in the client's GUID folder.
        Assert.Equal($"\{_ann}\Your-letter.eml", filed.DocumentLocation)
        ' The stored location uses backslashes. They are turned into forward slashes so the path
        ' resolves on a file system that separates with a slash.
        Dim eml = File.ReadAllText(_storage & filed.DocumentLocation.Replace("\", "/"))
        Assert.Contains("Subject: Your letter", eml)
        Assert.Contains("filename=letter.pdf", eml)
        Assert.Contains("RGVhciBBbm4=", eml)   ' letter.pdf's "Dear Ann"
    End Sub

    <Fact>
    Public Sub FailedSendIsReportedAndNothingFiled()
        Dim view = NewView()
        view.Recipients.Returns({"rob@example.test"})
        view.EmailSubject.Returns("Your letter")
        Dim presenter As New TemplateEditorDXPresenter(view)
        Using boxes As New MessageBoxes(DialogResult.OK)
            presenter.EMailDoco("Hello", False, Settings(18452))   ' nothing listens there
            ' A failed send shows a single box whose text contains the error message.
            Assert.Contains("Error sending email", Assert.Single(boxes.Texts))
        End Using
        Using uow = NewUow()
            ' Both audit keys are written, sorted here so the order they were written in does not
            ' matter. No contact is filed for the failed mail.
            Assert.Equal({"EMAIL:EXCEPTION", "EMAIL:SENT"}, New XPCollection(Of Audit)(uow).Select(Function(a) a.RecordKey).OrderBy(Function(k) k))
            Assert.Empty(New XPCollection(Of Contacts)(uow))
        End Using
    End Sub

    <Fact>
    Public Sub SavedLetterIsCopiedUnderATimestampedNameAndRecordedAsALetter()
        Dim view = NewView()
        Dim presenter As New TemplateEditorDXPresenter(view)
        Dim result As String
        Using boxes As New MessageBoxes(DialogResult.OK)
            ' The letter is recorded as a PDF, and the single box confirms it was saved to the
            ' client's record.
            result = presenter.RecordLetterSent(_ann, Letter("Referral Letter.docx"), ApplicationEnums.DocumentType.PDF)
            Assert.EndsWith("Referral Letter saved to the Clients record.", Assert.Single(boxes.Texts))
        End Using

        Dim contact = Assert.Single(New XPCollection(Of Contacts)(NewUow()))
        ' The contact text is the letter's name without extension, followed by eight digits, an
        ' underscore and six digits.
        Assert.Matches("^Referral Letter \d{8}_\d{6}$", contact.MessageDetail)
        ' The stored file name is that text with spaces turned into underscores plus .pdf, in the
        ' client's GUID folder.
        Assert.Equal($"\{_ann}\{contact.MessageDetail.Replace(" ", "_")}.pdf", contact.DocumentLocation)
        ' The returned path is the storage folder joined with the stored relative location.
        Assert.Equal(_storage & contact.DocumentLocation, result)
        ' Contact type 4 marks the record as a letter, and the stored file holds the original
        ' letter's text.
        Assert.Equal({"4", "Dear Ann"}, {CStr(contact.ContactTypes.ContactTypeID), File.ReadAllText(result.Replace("\", "/"))})
        ' No copy under the new name is left in the temporary folder.
        Assert.False(File.Exists(Path.Combine(Path.GetTempPath(), contact.MessageDetail.Replace(" ", "_") & ".pdf")))
    End Sub

    <Fact>
    Public Sub LetterAlreadyInTheClientFolderIsRecordedWhereItIs()
        Dim view = NewView()
        Dim presenter As New TemplateEditorDXPresenter(view)
        Dim inPlace = _storage & $"\{_ann}\Plan.docx"
        Directory.CreateDirectory(Path.Combine(_storage, _ann.ToString()))
        File.WriteAllText(Path.Combine(_storage, _ann.ToString(), "Plan.docx"), "plan")
        Using boxes As New MessageBoxes(DialogResult.OK)
            ' A letter already in the client's folder is recorded at its existing path, which is
            ' also the value returned.
            Assert.Equal(inPlace, presenter.RecordLetterSent(_ann, inPlace, ".docx"))
        End Using

        Dim contact = Assert.Single(New XPCollection(Of Contacts)(NewUow()))
        ' The contact text is the file name without its extension.
        Assert.Equal({"Plan", $"\{_ann}\Plan.docx"}, {contact.MessageDetail, contact.DocumentLocation})
        ' No CRC is stored for a letter recorded in place.
        Assert.Null(contact.CRC)
        ' No second copy is made, so the client folder still holds only the original file.
        Assert.Equal({"Plan.docx"}, Directory.GetFiles(Path.Combine(_storage, _ann.ToString())).Select(Function(f) Path.GetFileName(f)))
    End Sub

End Class
