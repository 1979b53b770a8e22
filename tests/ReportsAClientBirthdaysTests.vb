Imports vellaLix.Data

Public Class ReportsAClientBirthdaysTests
    Inherits ReportsATest

    Private Shared Function Born(uow As UnitOfWork, first As String, dateOfBirth As Date) As Client
        Dim c = NewClient(uow, first, "Lee")
        c.DateOfBirth = dateOfBirth
        Return c
    End Function

    Private Shared Function Names(table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow).Select(Function(r) CStr(r("ClientFirstLastName"))).ToArray()
    End Function

    <Fact>
    Public Sub ListsBirthdaysOfTheComingWeekWithAges()
        LogIn(5, AppPermissions.UserManagement_ViewAllUserReports)
        Dim uow = NewUow()
        ' Ann turns 30 in three days, and Cat turns 20 today. Bob's birthday is eight days out and
        ' so falls outside the coming week.
        Born(uow, "Ann", Today.AddDays(3).AddYears(-30))
        Born(uow, "Bob", Today.AddDays(8).AddYears(-40))
        Born(uow, "Cat", Today.AddYears(-20))
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClientBirthdays)()
        Dim list As DataTable = Nothing
        ' The parameterless call assigns its table to the view instead of returning it, so the
        ' assigned table is captured here.
        view.CLientBirthdaysList = Arg.Do(Of DataTable)(Sub(t) list = t)

        Dim presenter As New ClientBirthdaysPresenter(view)
        presenter.GetClientBirthdays()

        Assert.Equal({"Cat Lee", "Ann Lee"}, Names(list))
        ' Ages are as of today, not as of the birthday: Cat is already 20 and Ann is still 29.
        ' Cat's birthday today sorts before Ann's in three days.
        Assert.Equal(New Object() {20, 29}, list.Rows.Cast(Of DataRow).Select(Function(r) r("ClientAge")).ToArray())
        view.DidNotReceive().ShowFlyout()
    End Sub

    <Fact>
    Public Sub RangeOverNewYearListsBirthdaysOfBothYears()
        LogIn(5, AppPermissions.UserManagement_ViewAllUserReports)
        Dim uow = NewUow()
        Born(uow, "Ann", #1/2/1990#)
        Born(uow, "Bob", #12/30/1985#)
        Born(uow, "Cat", #1/5/2000#)
        uow.CommitChanges()

        ' The range 12/28/2024 to 1/3/2025 crosses the year end. Bob's 12/30 and Ann's 1/2 fall
        ' inside but Cat's 1/5 does not, and Bob comes first because his birthday is reached
        ' first.
        Dim list = New ClientBirthdaysPresenter(Substitute.For(Of IClientBirthdays)()).GetClientBirthdays(#12/28/2024#, #1/3/2025#)

        Assert.Equal({"Bob Lee", "Ann Lee"}, Names(list))
    End Sub

    <Fact>
    Public Sub UserWithoutPermissionSeesOnlyClientsWithAccess()
        LogIn(5)
        Dim uow = NewUow()
        Dim user = uow.GetObjectByKey(Of Users)(5)
        Dim ann = Born(uow, "Ann", #6/3/1990#), cat = Born(uow, "Cat", #6/4/1990#)
        ' Access with Demographics 1 lets user 5 see Ann, while Cat's access row has Demographics
        ' 0 and keeps her out of the list.
        Dim a1 As New ClientAccess(uow) With {.Client = ann, .User = user, .Demographics = 1}
        Dim a2 As New ClientAccess(uow) With {.Client = cat, .User = user, .Demographics = 0}
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClientBirthdays)()
        view.UserID.Returns(5)

        Dim list = New ClientBirthdaysPresenter(view).GetClientBirthdays(#6/1/2024#, #6/7/2024#)

        Assert.Equal({"Ann Lee"}, Names(list))
        view.Received().ShowFlyout()
    End Sub

    <Fact>
    Public Sub DatabaseThatCannotBeReachedIsReportedNotListedAsNoBirthdays()
        LogIn(5, AppPermissions.UserManagement_ViewAllUserReports)
        ' Pointing the database name at one that does not exist makes the birthday query fail.
        MPLicense.Config.SetRegistryValue("LocalDBName", "vlx_no_such_database")
        Using boxes As New MessageBoxes(Windows.Forms.DialogResult.OK)
            ' The failure yields Nothing rather than an empty table, and a single message box
            ' whose text begins with the method name.
            Assert.Null(New ClientBirthdaysPresenter(Substitute.For(Of IClientBirthdays)()).GetClientBirthdays(#6/1/2024#, #6/7/2024#))
            Assert.StartsWith("GetClientBirthdays: ", Assert.Single(boxes.Texts))
        End Using
    End Sub

End Class
