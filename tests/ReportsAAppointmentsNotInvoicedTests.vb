Imports vellaLix.Data

Public Class ReportsAAppointmentsNotInvoicedTests
    Inherits ReportsATest

    ''' <summary>
    ''' Builds five appointments for Ann: one yesterday for practitioner 5 and one two days ago for
    ''' practitioner 6. The other three are for practitioner 5 and must drop out of the report: one
    ''' invoiced, one cancelled and one tomorrow.
    ''' </summary>
    Private Shared Sub Arrange()
        Dim uow = NewUow()
        Dim ann = NewClient(uow, "Ann", "Lee")
        Dim kept As New Appointments(uow) With {.Client = ann, .AppointmentDate = Today.AddDays(-1), .PractitionerID = 5}
        Dim other As New Appointments(uow) With {.Client = ann, .AppointmentDate = Today.AddDays(-2), .PractitionerID = 6}
        Dim invoiced As New Appointments(uow) With {.Client = ann, .AppointmentDate = Today.AddDays(-1), .PractitionerID = 5, .AppointmentInvoiced = True}
        Dim cancelled As New Appointments(uow) With {.Client = ann, .AppointmentDate = Today.AddDays(-1), .PractitionerID = 5, .AppointmentCancelled = True}
        Dim future As New Appointments(uow) With {.Client = ann, .AppointmentDate = Today.AddDays(1), .PractitionerID = 5}
        ' Each object joined the unit of work when it was constructed, so this one commit saves
        ' all five even though the local variables are never read.
        uow.CommitChanges()
    End Sub

    <Fact>
    Public Sub ListsPastKeptAppointmentsNotInvoiced()
        LogIn(5, PermissionCodes.AllClients)
        Arrange()
        Dim view = Substitute.For(Of IReport)()

        Dim list = New AppointmentsNotInvoicedPresenter(view).GetAppointmentsNotInvoiced()

        ' Only the two past, kept, uninvoiced appointments remain, earliest date first, so
        ' practitioner 6 (two days ago) precedes practitioner 5 (yesterday).
        Assert.Equal({6, 5}, list.Select(Function(a) a.PractitionerID))
        Assert.All(list, Sub(a) Assert.Equal("Ann Lee", a.ClientFirstLastName))
        view.DidNotReceive().ShowFlyout()
    End Sub

    <Fact>
    Public Sub UserWithoutAllClientsSeesOnlyOwnAppointments()
        LogIn(5)
        Arrange()
        Dim view = Substitute.For(Of IReport)()
        view.UserID.Returns(5)

        Dim list = New AppointmentsNotInvoicedPresenter(view).GetAppointmentsNotInvoiced()

        ' Without the AllClients permission only user 5's own appointment of yesterday stays, and
        ' the presenter shows the flyout.
        Assert.Equal({Today.AddDays(-1)}, list.Select(Function(a) a.AppointmentDate))
        view.Received().ShowFlyout()
    End Sub

End Class
