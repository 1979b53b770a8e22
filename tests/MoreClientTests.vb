Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms
Imports vellaLix.Data

Public Class MoreClientTests
    Inherits DatabaseTest

    ''' <summary>Client Ann of logged-in user 5 with the given consultation and document rights.</summary>
    Private Shared Function Arrange(uow As UnitOfWork, Optional consultations As Integer = 2, Optional documents As Integer = 3) As Client
        ' Logs user 5 in on the same unit of work, so the access row below can point at that user.
        Dim user = LogIn(uow, 5)
        Dim client As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1}
        ' Demographics and history levels are fixed. The consultation and document levels come
        ' from the caller, so tests can narrow them.
        Dim access As New ClientAccess(uow) With {.Client = client, .User = user, .Demographics = 2, .History = 1,
                                                   .Consultations = consultations, .Documents = documents}
        uow.CommitChanges()
        Return client
    End Function

    <Fact>
    Public Sub PhotoIsKeptLocallyAndOnTheNetworkShareThenRemoved()
        ' A folder unique to this run keeps repeated or parallel runs from sharing image files.
        Dim root = Path.Combine(Path.GetTempPath(), "more-photo-" & Guid.NewGuid().ToString("N"))
        Dim c = Arrange(NewUow())
        ' A local folder and a network path are both set, with network mode on, so saving the
        ' image should write a copy to each.
        MPLicense.Config.SetRegistryValue("LocalDocumentFolder", Path.Combine(root, "local"))
        MPLicense.Config.SetRegistryValue("RemoteDocumentPath", Path.Combine(root, "net"))
        MPLicense.Config.SetRegistryValue("NetworkVersion", "True")
        Try
            Directory.CreateDirectory(root)
            Dim photo = Path.Combine(root, "photo.png")
            ' A 500 by 400 image, wider than the resized width checked below.
            Using bmp As New Bitmap(500, 400)
                bmp.Save(photo, Imaging.ImageFormat.Png)
            End Using
            Dim presenter As New ClientPresenter(Substitute.For(Of IClient)())
            presenter.LoadClient(c.ClientGUID)
            ' Each copy is stored in the client's GUID folder as a file named ClientImage.
            Dim stored = {Path.Combine(root, "local", c.ClientGUID.ToString(), "ClientImage"), Path.Combine(root, "net", c.ClientGUID.ToString(), "ClientImage")}

            ' Message boxes shown inside this block are answered OK and their texts collected, so
            ' the test can check that none appeared.
            Using boxes As New MessageBoxes(DialogResult.OK)
                Assert.Equal(500, presenter.SaveClientImage(photo, True).Width)
                Assert.All(stored, Sub(f) Assert.True(File.Exists(f), f))
                Assert.Equal(400, presenter.LoadClientImage().Height)
                ' Resizing 500 by 400 gives 400 by 320. The width goes to 400 and the height is
                ' scaled by the same factor of 0.8, which keeps the aspect ratio.
                Using small = Image.FromFile(presenter.ResizeClientImage(photo))
                    Assert.Equal({400, 320}, {small.Width, small.Height})
                End Using
                ' Deleting with True removes both the local and the network copy without showing
                ' any message box.
                presenter.DeleteClientImage(True)
                Assert.True(boxes.Texts.Count = 0, String.Join("|", boxes.Texts))
            End Using
            Assert.All(stored, Sub(f) Assert.False(File.Exists(f), f))
            Assert.Null(presenter.LoadClientImage())
        Finally
            For Each key In {"LocalDocumentFolder", "RemoteDocumentPath", "NetworkVersion"}
                MPLicense.Config.SetRegistryValue(key, "")
            Next
            ' Deletes the temporary folder recursively by running rm and waiting for it, so
            ' cleanup finishes before the test ends.
            Diagnostics.Process.Start("rm", $"-rf ""{root}""").WaitForExit()
        End Try
    End Sub

    <Fact>
    Public Sub ReferralRemovedFromTheClientIsUnlinkedFromItsAppointments()
        Dim uow = NewUow()
        Dim c = Arrange(uow)
        Dim referral As New Referral(uow) With {.Client = c, .IsCurrentReferral = True}
        Dim kept As New Referral(uow) With {.Client = c}
        ' Only this appointment is linked to the referral that will be removed. The next one keeps
        ' its link to the other referral.
        Dim linked As New Appointments(uow) With {.Client = c, .AppointmentDate = Today, .AppointmentReferralGUID = referral}
        Dim other As New Appointments(uow) With {.Client = c, .AppointmentDate = Today, .AppointmentReferralGUID = kept}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClient)()
        Dim presenter As New ClientPresenter(view)
        presenter.LoadClient(c.ClientGUID)

        ' Links are cleared before the referral is removed, so no appointment still points at a
        ' deleted referral when the client is saved.
        presenter.RemoveAppointmentReferralLinks(referral.ReferralGUID)
        ' LoadClient sets view.Client, and the substitute returns that value. The current referral
        ' is therefore removed from the client the presenter will save.
        view.Client.Referrals.Remove(view.Client.Referrals.Single(Function(r) r.IsCurrentReferral))
        ' SaveClient returns 0 when the save succeeds.
        Assert.Equal(0, presenter.SaveClient())

        Dim check = NewUow()
        ' Only the kept referral remains in the database.
        Assert.Equal({kept.ReferralGUID}, New XPCollection(Of Referral)(check).Select(Function(r) r.ReferralGUID).ToArray())
        ' Exactly one appointment still has a referral link, and the next line shows it is the one
        ' pointing at the kept referral.
        Assert.Equal(1L, Convert.ToInt64(check.ExecuteScalar("SELECT COUNT(*) FROM Appointments WHERE AppointmentReferralGUID IS NOT NULL")))
        Assert.Equal(kept.ReferralGUID, check.GetObjectByKey(Of Appointments)(other.AppointmentGUID).AppointmentReferralGUID.ReferralGUID)
    End Sub

    <Fact>
    Public Sub LookupEditsAreSavedOnUpdateAndDroppedOnReload()
        Dim uow = NewUow()
        Dim mobile As New PhoneType(uow) With {.PhoneType_ = "Mobile"}
        Arrange(uow)
        Dim view = Substitute.For(Of IClient)()
        Dim phoneTypes As XPCollection(Of PhoneType) = Nothing, referrers As XPCollection(Of Referrers) = Nothing
        ' The presenter's constructor hands its lookup lists to the view. Arg.Do captures them, so
        ' the test edits the very collections the presenter holds.
        view.PhoneTypeList = Arg.Do(Of XPCollection(Of PhoneType))(Sub(l) phoneTypes = l)
        view.ReferrerList = Arg.Do(Of XPCollection(Of Referrers))(Sub(l) referrers = l)
        Dim presenter As New ClientPresenter(view)

        ' The new phone type is created in the list's own session, so UpdateLookups saves it with
        ' that session.
        phoneTypes.Add(New PhoneType(phoneTypes.Session) With {.PhoneType_ = "Work"})
        presenter.UpdateLookups()
        ' This rename is never saved. ReloadLookups drops it, and the name reads Mobile again.
        phoneTypes.Single(Function(p) p.PhoneType_ = "Mobile").PhoneType_ = "Cell"
        presenter.ReloadLookups()
        ' No referrers exist yet, so the list starts empty.
        Assert.Empty(referrers)
        Dim rob As New Referrers(uow) With {.ReferrerFirstName = "Rob"}
        uow.CommitChanges()
        ' UpdateReferrers requeries, so the referrer committed from another unit of work now shows
        ' in the same list object.
        presenter.UpdateReferrers()

        Assert.Equal({"Mobile", "Work"}, phoneTypes.Select(Function(p) p.PhoneType_).ToArray())
        ' The database holds the saved new type and the unrenamed original, so the reload
        ' discarded the rename instead of saving it.
        Assert.Equal({"Mobile", "Work"}, New XPCollection(Of PhoneType)(NewUow()).Select(Function(p) p.PhoneType_).OrderBy(Function(n) n).ToArray())
        Assert.Equal({"Rob"}, referrers.Select(Function(r) r.ReferrerFirstName).ToArray())
    End Sub

    <Fact>
    Public Sub ContactEditedInTheListIsSaved()
        Dim uow = NewUow()
        Dim c = Arrange(uow)
        Dim call1 As New Contacts(uow) With {.Client = c, .ContactTypes = uow.GetObjectByKey(Of ContactTypes)(1), .MessageDetail = "Rang"}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClient)()
        Dim presenter As New ClientPresenter(view)
        presenter.LoadClient(c.ClientGUID)

        ' A contact of contact type 1 lands in Contacts_Other, which is where the edit is made.
        presenter.Contacts_Other.Single().MessageDetail = "Rang back"
        ' SaveContacts returns 0 on success, and a fresh unit of work then sees the edited text.
        Assert.Equal(0, presenter.SaveContacts())

        Assert.Equal("Rang back", NewUow().GetObjectByKey(Of Contacts)(call1.ContactGUID).MessageDetail)
    End Sub

    <Fact>
    Public Sub OwnOnlyConsultationRightsOpenOnlyTheUsersOwnAppointments()
        Dim uow = NewUow()
        ' Consultation level 1 limits opening to appointments whose practitioner is the logged-in
        ' user, here user 5.
        Dim c = Arrange(uow, consultations:=1, documents:=2)
        Dim others As New Appointments(uow) With {.Client = c, .AppointmentDate = Today, .PractitionerID = 7}
        Dim own As New Appointments(uow) With {.Client = c, .AppointmentDate = Today, .PractitionerID = 5}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClient)()
        view.ClientGUID.Returns(c.ClientGUID)
        Dim presenter As New ClientPresenter(view)
        presenter.LoadClient(c.ClientGUID)

        view.AppointmentGUID.Returns(others.AppointmentGUID)
        ' Opening the other practitioner's appointment is refused and creates no consultation.
        Assert.False(presenter.LoadAppointment())
        Assert.Empty(New XPCollection(Of Consultation)(NewUow()))
        view.AppointmentGUID.Returns(own.AppointmentGUID)
        ' Opening the user's own appointment succeeds and creates exactly one consultation for
        ' that appointment.
        Assert.True(presenter.LoadAppointment())
        Assert.Equal(own.AppointmentGUID, New XPCollection(Of Consultation)(NewUow()).Single().AppointmentGUID)
    End Sub

    <Fact>
    Public Sub DocumentWithADoubledExtensionIsStoredUnderItsPlainName()
        Dim root = Path.Combine(Path.GetTempPath(), "more-docs-" & Guid.NewGuid().ToString("N"))
        MPLicense.Config.SetRegistryValue("LocalDocumentFolder", root)
        Try
            Dim c = Arrange(NewUow())
            Directory.CreateDirectory(root)
            ' The source name carries the extension twice, and the stored file should drop the
            ' repeated one.
            Dim source = Path.Combine(root, "scan.pdf.pdf")
            File.WriteAllText(source, "scan")
            Dim view = Substitute.For(Of IClientDocumentAdd)()
            Dim clients As ICollection(Of UserVisibleClientList) = Nothing
            ' The presenter's constructor fills the view's client list with the clients user 5 can
            ' see, captured here through Arg.Do.
            view.ClientList = Arg.Do(Of ICollection(Of UserVisibleClientList))(Sub(l) clients = l)
            view.Document.Returns(New Document With {.ClientGUID = c.ClientGUID, .DocumentLocation = source, .DocumentDescription = "Scan"})

            Dim presenter As New ClientDocumentAddPresenter(view, 5)
            Assert.Equal({"Ann Lee"}, clients.Select(Function(x) x.ClientFirstLastName).ToArray())
            ' SaveDocument copies the file into the local document folder under the client's GUID
            ' and returns the full path, built with backslashes.
            Assert.Equal(root & $"\{c.ClientGUID}\scan.pdf", presenter.SaveDocument())

            ' The contact row keeps the location relative to the document folder, starting with a
            ' backslash and the client's GUID.
            Assert.Equal($"\{c.ClientGUID}\scan.pdf", New XPCollection(Of Contacts)(NewUow()).Single().DocumentLocation)
            Assert.Equal("scan", File.ReadAllText(Path.Combine(root, c.ClientGUID.ToString(), "scan.pdf")))
        Finally
            MPLicense.Config.SetRegistryValue("LocalDocumentFolder", "")
            If Directory.Exists(root) Then Directory.Delete(root, True)
        End Try
    End Sub

End Class
