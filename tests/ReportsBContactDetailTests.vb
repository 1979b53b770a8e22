Imports DevExpress.XtraGrid.Views.Grid
Imports vellaLix.Data

''' <summary>
''' Runs ContactDetailExport against a grid of three client GUIDs, with and without permission 4000,
''' and checks which clients, e-mails, addresses and phones end up in the exported table.
''' </summary>
Public Class ReportsBContactDetailTests
    Inherits DatabaseTest
    Implements IDisposable

    ''' <summary>
    ''' One substitute view per test instance; the constructor stubs it and Export hooks its
    ''' ContactDetailList setter.
    ''' </summary>
    Private _view As IContactDetailExport = Substitute.For(Of IContactDetailExport)()
    Private _ann, _bob As Client
    ''' <summary>
    ''' Type GUIDs are kept so Export can pass the address and phone type filters as strings.
    ''' </summary>
    Private _home, _mobile, _work As Guid

    ' The report grid shows Ann, Bob and deleted Cat. Ann: title Ms, primary practitioner Kim Ross,
    ' a primary e-mail, a home address, a mobile and a primary work phone; Bob: a mobile and an e-mail
    ' that is not primary.
    ' User 5 has demographics access to Ann, and a no-access row for Bob.
    Public Sub New()
        Dim uow = NewUow()
        Dim ms As New Titles(uow) With {.Title = "Ms"}
        _ann = New Client(uow) With {.FirstName = "Ann", .LastName = "Lee", .ClientEntryTypeID = 1, .ClientTitleGUID = ms.TitleGUID}
        _bob = New Client(uow) With {.FirstName = "Bob", .LastName = "Day", .ClientEntryTypeID = 1}
        ' Cat has entry type 5 and no ClientAccess row; neither test expects her in the result,
        ' even though her GUID is in the grid and the first test grants permission 4000.
        Dim cat As New Client(uow) With {.FirstName = "Cat", .ClientEntryTypeID = 5}
        Dim role As New Role(uow)
        uow.CommitChanges()
        Dim kim As New Users(uow) With {.UserID = 5, .RoleID = role.RoleID, .UserFirstName = "Kim", .UserLastName = "Ross"}
        Dim annAccess As New ClientAccess(uow) With {.Client = _ann, .User = kim, .PrimaryPractitioner = True, .Demographics = 1}
        ' Bob's access row leaves Demographics unset, which the second test relies on to keep him
        ' out when permission 4000 is absent.
        Dim bobAccess As New ClientAccess(uow) With {.Client = _bob, .User = kim}
        Dim e1 As New Email(uow) With {.Client = _ann, .EmailAddress = "ann@lee.au", .PrimaryEmail = True}
        Dim e2 As New Email(uow) With {.Client = _bob, .EmailAddress = "bob@day.au"}
        Dim home As New AddressType(uow) With {.AddressType_ = "Home"}
        Dim place As New Postcode(uow) With {.Postcode_ = "2000", .Suburb = "Sydney", .StateRegion = New StateRegion(uow) With {.StateRegion_ = "NSW"}}
        Dim a As New Address(uow) With {.Client = _ann, .AddressType = home, .AddressLine1 = "1 High St", .Postcode = place}
        Dim mobile As New PhoneType(uow) With {.PhoneType_ = "Mobile"}
        Dim work As New PhoneType(uow) With {.PhoneType_ = "Work"}
        Dim p1 As New Phone(uow) With {.Client = _ann, .PhoneType = mobile, .PhoneNo = "0400 111 222"}
        ' Ann's work phone is her only primary phone, so a primary-only export should pick it over
        ' her mobile.
        Dim p2 As New Phone(uow) With {.Client = _ann, .PhoneType = work, .PhoneNo = "02 9999 0000", .PrimaryPhone = True}
        Dim p3 As New Phone(uow) With {.Client = _bob, .PhoneType = mobile, .PhoneNo = "0400 333 444"}
        uow.CommitChanges()
        _home = home.AddressTypeGUID : _mobile = mobile.PhoneTypeGUID : _work = work.PhoneTypeGUID
        ' The grid table has only a ClientGUID column, so the export can learn nothing from it but
        ' which clients are listed.
        Dim grid As New DataTable
        grid.Columns.Add("ClientGUID", GetType(Guid))
        For Each c In {_ann, _bob, cat}
            grid.Rows.Add(c.ClientGUID)
        Next
        _view.gView.Returns(New GridView With {.DataSource = grid})
        _view.UserID.Returns(5)
        ' The stored UserID matches view.UserID; Dispose clears it so later tests do not start
        ' logged in as user 5.
        MPLicense.Config.SetRegistryValue("UserID", "5")
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        MPLicense.Config.SetRegistryValue("UserID", "")
    End Sub

    ''' <summary>
    ''' Grants permission 4000 in a fresh unit of work, finding the role through user 5's RoleID
    ''' rather than keeping a reference from the constructor.
    ''' </summary>
    Private Sub GrantSeeAll()
        Dim uow = NewUow()
        Dim seeAll As New RolePermissions(uow) With {.Role = uow.GetObjectByKey(Of Role)(uow.GetObjectByKey(Of Users)(5).RoleID),
                                                     .Permissions = New Permission(uow) With {.PermissionID = 4000}, .Permitted = True}
        uow.CommitChanges()
    End Sub

    ''' <summary>
    ''' Passes the home address type and both phone types, with the work GUID wrapped in single
    ''' quotes and the mobile GUID bare, so both forms reach the export. It returns the table
    ''' captured from ContactDetailList, or Nothing if the view never received one.
    ''' </summary>
    Private Function Export(emails As String, primaryPhoneOnly As Boolean) As DataTable
        Dim table As DataTable = Nothing
        _view.ContactDetailList = Arg.Do(Of DataTable)(Sub(t) table = t)
        Call New ContactDetailExport(_view).ProcessContactDetails(True, emails, True, New List(Of String) From {_home.ToString()},
                                                                  True, primaryPhoneOnly, New List(Of String) From {_mobile.ToString(), "'" & _work.ToString() & "'"})
        Return table
    End Function

    <Fact>
    Public Sub ContactDetailExportAddsEmailAddressAndPhonesToTheGridsClients()
        GrantSeeAll()

        Dim table = Export("All", False)

        Assert.Equal({"Ann", "Bob"}, table.Rows.Cast(Of DataRow)().Select(Function(r) r("FirstName")).OrderBy(Function(n) n))
        Dim ann = table.Rows.Cast(Of DataRow)().Single(Function(r) r("ClientGUID").Equals(_ann.ClientGUID))
        ' With emails "All" and primaryPhoneOnly False, each phone type gets its own column named
        ' after the type, and the home address is split into columns prefixed with "Home".
        Assert.Equal({"Ms", "Lee, Ann", "Kim Ross", "ann@lee.au", "1 High St", "Sydney", "2000", "NSW", "0400 111 222", "02 9999 0000"},
                     {"Title", "ClientLastFirstName", "Practitioner", "EmailAddress", "HomeAddressLine1", "HomeSuburb", "HomePostcode",
                      "HomeStateRegion", "MobilePhoneNo", "WorkPhoneNo"}.Select(Function(c) ann(c)))
        ' Bob's e-mail is not primary, yet it is still exported under "All".
        Assert.Equal("bob@day.au", table.Rows.Cast(Of DataRow)().Single(Function(r) r("ClientGUID").Equals(_bob.ClientGUID))("EmailAddress"))
        ' The lists pushed to the view match the fixture: one address type and two phone types.
        _view.Received().AddressTypeList = Arg.Is(Of XPCollection(Of AddressType))(Function(l) l.Count = 1)
        _view.Received().PhoneTypeList = Arg.Is(Of XPCollection(Of PhoneType))(Function(l) l.Count = 2)
        _view.DidNotReceive().ShowFlyout()
    End Sub

    <Fact>
    Public Sub ContactDetailExportWithoutSeeAllKeepsTheUsersClientsAndTakesPrimaryEmailAndPhone()
        ' No GrantSeeAll call here, so only clients whose access row grants demographics should
        ' remain.
        Dim table = Export("Primary", True)

        Dim ann = table.Rows.Cast(Of DataRow)().Single()
        Assert.Equal("Ann", ann("FirstName"))
        ' With primaryPhoneOnly True, a single PhoneNo column holds the primary phone instead of
        ' one column per type, as the next assertion on MobilePhoneNo shows.
        Assert.Equal("02 9999 0000", ann("PhoneNo"))
        Assert.Equal("ann@lee.au", ann("EmailAddress"))
        Assert.False(table.Columns.Contains("MobilePhoneNo"))
        ' This path is pinned to exactly four ShowFlyout calls.
        _view.Received(4).ShowFlyout()
    End Sub

End Class
