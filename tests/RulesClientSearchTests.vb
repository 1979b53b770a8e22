Imports vellaLix.Data

''' <summary>
''' Checks which clients ClientSearchPresenterNew finds by name, phone, ID and ATAPS number, with
''' permission 4000 and without it.
''' </summary>
Public Class RulesClientSearchTests
    Inherits DatabaseTest

    ''' <summary>
    ''' Names are sorted so assertions do not depend on result order.
    ''' </summary>
    Private Shared Function Names(table As DataTable) As String()
        Return table.Rows.Cast(Of DataRow)().Select(Function(r) CStr(r("FirstName"))).OrderBy(Function(n) n).ToArray()
    End Function

    ''' <summary>Clients Ann Seen (user 5 may see), Ann Hidden (Demographics 0), Ann Nobody (no access row), Ann Meeting (a meeting type).</summary>
    Private Function Arrange(ParamArray permissionIDs As Integer()) As IClientSearchNew
        Dim uow = NewUow()
        ' Logs in user 5 with a new role holding exactly the given permissions.
        Dim user = LogIn(uow, 5, permissionIDs)
        ' Tuples are first name, entry type and Demographics, where -1 means no access row is
        ' created.
        For Each c In {("Seen", 1, 1), ("Hidden", 1, 0), ("Nobody", 1, -1), ("Meeting", 2, 1)}
            ' All last names are "Ann" so a name search hits every client, and IDs are "00" plus
            ' the first name, e.g. "00Seen".
            Dim client As New Client(uow) With {.FirstName = c.Item1, .LastName = "Ann", .ClientEntryTypeID = c.Item2, .FriendlyClientID = "00" & c.Item1}
            Dim phone As New Phone(uow) With {.Client = client, .PhoneNo = "0400 111 222"}
            Dim referral As New Referral(uow) With {.Client = client, .ReferralATAPSNo = "AT-77"}
            If c.Item3 >= 0 Then
                Dim access As New ClientAccess(uow) With {.Client = client, .User = user, .Demographics = c.Item3}
            End If
        Next
        uow.CommitChanges()
        Dim view = Substitute.For(Of IClientSearchNew)()
        view.UserID.Returns(5)
        Return view
    End Function

    <Fact>
    Public Sub SearchFindsClientsByNamePhoneOrIDWithPermission4000()
        ' Meeting is never expected, whatever the permission: its entry type is 2.
        Dim presenter As New ClientSearchPresenterNew(Arrange(4000), ClientSearchPresenterNew.SearchByOption.All, "")
        Assert.Equal({"Hidden", "Nobody", "Seen"}, Names(presenter.GetClientsByAll("ann", Nothing)))
        ' The search text has no spaces, yet it matches the stored "0400 111 222".
        Assert.Equal({"Hidden", "Nobody", "Seen"}, Names(presenter.GetClientsByAll("0400111", Nothing)))
        ' The ID search is a case-insensitive partial match: "00see" finds only "00Seen".
        Assert.Equal({"Seen"}, Names(presenter.GetClientsByAll("00see", Nothing)))
        Assert.Empty(Names(presenter.GetClientsByAll("zed", Nothing)))
    End Sub

    <Fact>
    Public Sub WithoutPermission4000OnlyClientsWithDemographicsAccessAreFound()
        Dim presenter As New ClientSearchPresenterNew(Arrange(4001), ClientSearchPresenterNew.SearchByOption.All, "")
        Assert.Equal({"Seen"}, Names(presenter.GetClientsByAll("ann", Nothing)))
        ' The "00" prefix matches every client's ID, so any narrowing to Seen comes from the
        ' access rules alone.
        For Each s In {(ClientSearchPresenterNew.SearchByOption.Name, "ann"), (ClientSearchPresenterNew.SearchByOption.Phone, "0400111"), (ClientSearchPresenterNew.SearchByOption.ClientID, "00")}
            Assert.Equal({"Seen"}, Names(presenter.GetClientsByNameOrPhone(s.Item1, s.Item2, Nothing)))
        Next
        ' The ATAPS search takes a lower-case fragment of "AT-77".
        Assert.Equal({"Seen"}, Names(presenter.GetClientsByReferral(ClientSearchPresenterNew.SearchByOption.ATAPSNo, "at-7", Nothing)))
    End Sub

End Class
