Imports vellaLix.Data

Public Class RulesClientNewTests
    Inherits DatabaseTest

    <Fact>
    Public Sub NewClientIsSavedWithAFreeIDAndFoundAsAPossibleMatch()
        Dim view = Substitute.For(Of IClientNew)()
        Dim matches As DataTable = Nothing
        view.PossibleMatchesList = Arg.Do(Of DataTable)(Sub(t) matches = t)
        Dim presenter As New ClientNewPresenter(view)
        presenter.LoadPostalCodeList()

        Dim client As New Client(presenter.Uow) With {.FriendlyClientID = presenter.GetNewClientID(), .ClientEntryTypeID = 1,
                                                       .FirstName = "Ann", .LastName = "O'Brien"}
        presenter.Uow.CommitChanges()
        presenter.GetMatches("o'bri")

        Dim stored = New XPCollection(Of Client)(NewUow()).Single()
        Assert.Equal("000001", stored.FriendlyClientID)
        Assert.Equal(client.ClientGUID, CType(matches.Rows.Cast(Of DataRow)().Single()("ClientGUID"), Guid))
        Assert.Equal("O'Brien, Ann", matches.Rows(0)("ClientName"))
        presenter.GetMatches("Smith")
        Assert.Equal(0, matches.Rows.Count)
    End Sub

    <Fact>
    Public Sub NextClientIDIsNeverHandedOutTwiceAndSkipsIDsInUse()
        Dim uow = NewUow()
        Dim taken As New Client(uow) With {.FriendlyClientID = "000002", .ClientEntryTypeID = 1}
        uow.CommitChanges()
        Dim presenter As New ClientNewPresenter(Substitute.For(Of IClientNew)())

        Assert.Equal({"000001", "000003", "000004"}, {presenter.GetNewClientID(), presenter.GetNewClientID(), presenter.GetNewClientID()})
        Assert.False(presenter.ValidateClientID("000002"))
        Assert.True(presenter.ValidateClientID("000005"))

        taken.FriendlyClientID = "000041"
        uow.CommitChanges()
        presenter.ResetNextClientID()
        Assert.Equal("000042", presenter.GetNewClientID())
    End Sub

End Class
