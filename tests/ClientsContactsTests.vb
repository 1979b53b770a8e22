Imports System.IO
Imports System.Windows.Forms
Imports vellaLix.Data

Public Class ClientsContactsTests
    Inherits DatabaseTest

    Private Shared Function NewClient() As Client
        Dim uow = NewUow()
        LogIn(uow, 5)
        Dim c As New Client(uow) With {.FirstName = "Ann", .ClientEntryTypeID = 1}
        ' The row gives user 5 demographics level 1 on the client, and the phone-call test expects
        ' the client in its client list.
        Dim access As New ClientAccess(uow) With {.Client = c, .User = uow.GetObjectByKey(Of Users)(5), .Demographics = 1}
        uow.CommitChanges()
        Return c
    End Function

    <Fact>
    Public Sub PhoneCallIsLoggedAndItsNotesEdited()
        Dim c = NewClient()
        Dim view = Substitute.For(Of IClientPhoneCall)()
        Dim clients As ICollection(Of UserVisibleClientList) = Nothing
        ' Arg.Do captures the list the presenter assigns to ClientList, so it can be checked after
        ' SaveCall.
        view.ClientList = Arg.Do(Of ICollection(Of UserVisibleClientList))(Sub(l) clients = l)
        ' TimeElapsed is in seconds: 3725 is 1 hour, 2 minutes and 5 seconds, which is stored
        ' unpadded as "1:2:5".
        view.PhoneCall.Returns(New PhoneCall With {.ClientGUID = c.ClientGUID, .TimeElapsed = 3725})

        Dim presenter As New ClientPhoneCallPresenter(view)
        presenter.SaveCall()

        Assert.Equal(c.ClientGUID, clients.Single().ClientGUID)
        ' Single also proves that one save writes exactly one Contacts row.
        Dim logged = New XPCollection(Of Contacts)(NewUow()).Single()
        Assert.Equal(c.ClientGUID, logged.Client.ClientGUID)
        Assert.Equal(1, logged.ContactTypes.ContactTypeID)
        Assert.Equal("Phone Call", logged.MessageDetail)
        Assert.Equal("1:2:5", logged.TimeElapsed)
        Assert.Equal(Today, logged.ContactDate)

        Dim editView = Substitute.For(Of IClientPhoneCallEdit)()
        editView.PhoneCall.Returns(New PhoneCall With {.PhoneCallGUID = logged.ContactGUID, .CallNotes = "Rang back"})
        ' Call lets SaveCall run on a new presenter without a variable. The edit replaces
        ' MessageDetail with the call notes, and the contact is found by its GUID.
        Call New ClientPhoneCallEditPresenter(editView).SaveCall()
        Assert.Equal("Rang back", NewUow().GetObjectByKey(Of Contacts)(logged.ContactGUID).MessageDetail)
    End Sub

    <Fact>
    Public Sub DocumentIsCopiedToTheClientFolderAndRecordedWithoutOverwriting()
        Dim root = Path.Combine(Path.GetTempPath(), "cli-docs-" & Guid.NewGuid().ToString("N"))
        ' Each run points the document folder at a new temp root, so files from other runs cannot
        ' collide. Finally resets the setting even if an assertion fails.
        MPLicense.Config.SetRegistryValue("LocalDocumentFolder", root)
        Try
            Dim c = NewClient()
            Dim source = Path.Combine(Path.GetTempPath(), "cli-" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(source)
            File.WriteAllText(Path.Combine(source, "report.pdf"), "letter body")
            Dim view = Substitute.For(Of IClientDocumentAdd)()
            view.DocumentLogPath.Returns(Path.Combine(source, "log", "copy.log"))
            view.Document.Returns(New Document With {.ClientGUID = c.ClientGUID, .DocumentLocation = Path.Combine(source, "report.pdf"),
                                                     .DocumentDescription = "Referral letter", .OwnerID = 7})
            Dim presenter As New ClientDocumentAddPresenter(view, 5)

            Dim first, second As String
            ' MessageBoxes is given DialogResult.OK and collects the shown texts. The count check
            ' shows that both saves run without any prompt, and any texts are listed if it fails.
            Using boxes As New MessageBoxes(DialogResult.OK)
                first = presenter.SaveDocument()
                ' Saving the same source twice must not overwrite: the second copy gets "_1"
                ' before the extension.
                second = presenter.SaveDocument()
                Assert.True(boxes.Texts.Count = 0, String.Join("|", boxes.Texts))
            End Using

            Dim folder = root & "\" & c.ClientGUID.ToString()
            Assert.Equal(folder & "\report.pdf", first)
            Assert.Equal(folder & "\report_1.pdf", second)
            Assert.Equal("letter body", File.ReadAllText(second))
            Dim docs = New XPCollection(Of Contacts)(NewUow()).OrderBy(Function(x) x.DocumentLocation).ToList()
            ' Stored locations are relative to the root: a backslash, the client GUID folder and
            ' then the file name.
            Assert.Equal({"\" & c.ClientGUID.ToString() & "\report.pdf", "\" & c.ClientGUID.ToString() & "\report_1.pdf"}, docs.Select(Function(x) x.DocumentLocation).ToArray())
            Assert.All(docs, Sub(x)
                                 Assert.Equal(4, x.ContactTypes.ContactTypeID)
                                 Assert.Equal("Referral letter", x.MessageDetail)
                                 Assert.Equal(7, x.OwnerID)
                                 Assert.False(String.IsNullOrEmpty(x.CRC))
                             End Sub)
            ' The log path sits in a "log" subfolder that the test never creates, so the copy step
            ' has to create it.
            Assert.Contains("CRC for Client File", File.ReadAllText(Path.Combine(source, "log", "copy.log")))
        Finally
            MPLicense.Config.SetRegistryValue("LocalDocumentFolder", "")
        End Try
    End Sub

    <Fact>
    Public Sub MissingDocumentIsReportedAndNotRecorded()
        Dim root = Path.Combine(Path.GetTempPath(), "cli-docs-" & Guid.NewGuid().ToString("N"))
        MPLicense.Config.SetRegistryValue("LocalDocumentFolder", root)
        Try
            Dim c = NewClient()
            Dim view = Substitute.For(Of IClientDocumentAdd)()
            view.DocumentLogPath.Returns("")
            ' The source file was never written, so the copy fails.
            view.Document.Returns(New Document With {.ClientGUID = c.ClientGUID, .DocumentLocation = Path.Combine(root, "gone.pdf")})
            Dim result As String
            Using boxes As New MessageBoxes(DialogResult.OK)
                result = New ClientDocumentAddPresenter(view, 5).SaveDocument()
                Assert.Contains(boxes.Texts, Function(t) t.StartsWith("File copy failed"))
            End Using
            ' A failed copy returns no path and writes no Contacts row.
            Assert.Equal("", result)
            Assert.Empty(New XPCollection(Of Contacts)(NewUow()))
        Finally
            MPLicense.Config.SetRegistryValue("LocalDocumentFolder", "")
        End Try
    End Sub

End Class
