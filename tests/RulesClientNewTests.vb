Imports vellaLix.Data

''' <summary>
''' Checks ClientNewPresenter's lookup lists, how it hands out new client IDs and validates them,
''' and its possible-match search.
''' </summary>
Public Class RulesClientNewTests
    Inherits DatabaseTest

    <Fact>
    Public Sub NewClientGetsLookupsAFreeIDAndIsFoundAsAPossibleMatch()
        Dim arrange = NewUow()
        ' Tuples are name, Enabled and System; only enabled, non-system funds are expected, sorted
        ' by name.
        For Each hf In {("Zeta", True, False), ("Alpha", True, False), ("Off", False, False), ("Sys", True, True)}
            Dim fund As New HealthFund(arrange) With {.HealthFund_ = hf.Item1, .Enabled = hf.Item2, .System = hf.Item3}
        Next
        Dim payer As New Client(arrange) With {.FirstName = "Payer", .ClientEntryTypeID = 3}
        ' Suburbs are created out of order so the expected list proves sorting by suburb.
        Dim zed As New Postcode(arrange) With {.Suburb = "Zed"}, ayr As New Postcode(arrange) With {.Suburb = "Ayr"}
        arrange.CommitChanges()
        Dim view = Substitute.For(Of IClientNew)()
        Dim funds As XPCollection(Of HealthFund) = Nothing, payers As XPCollection(Of Client) = Nothing
        Dim postcodes As XPCollection(Of Postcode) = Nothing, matches As DataTable = Nothing
        view.HealthFundList = Arg.Do(Of XPCollection(Of HealthFund))(Sub(l) funds = l)
        view.ThirdPartyList = Arg.Do(Of XPCollection(Of Client))(Sub(l) payers = l)
        view.PostalCodeList = Arg.Do(Of XPCollection(Of Postcode))(Sub(l) postcodes = l)
        view.PossibleMatchesList = Arg.Do(Of DataTable)(Sub(t) matches = t)

        ' The constructor is expected to fill the fund and payer lists; postcodes arrive only
        ' after LoadPostalCodeList.
        Dim presenter As New ClientNewPresenter(view)
        presenter.LoadPostalCodeList()
        ' The client is built in the presenter's own unit of work and committed there before
        ' GetMatches runs.
        Dim client As New Client(presenter.Uow) With {.FriendlyClientID = presenter.GetNewClientID(), .ClientEntryTypeID = 1,
                                                       .FirstName = "Ann", .LastName = "O'Brien"}
        presenter.Uow.CommitChanges()
        ' A lower-case fragment containing an apostrophe must still match the last name.
        presenter.GetMatches("o'bri")

        Assert.Equal({"Alpha", "Zeta"}, funds.Select(Function(f) f.HealthFund_).ToArray())
        Assert.Equal({"Payer"}, payers.Select(Function(c) c.FirstName).ToArray())
        Assert.Equal({"Ayr", "Zed"}, postcodes.Select(Function(p) p.Suburb).ToArray())
        ' The first ID handed out is 000001, six digits with zero padding.
        Assert.Equal("000001", New XPCollection(Of Client)(NewUow(), Client.Fields.ClientEntryTypeID = 1).Single().FriendlyClientID)
        Assert.Equal(client.ClientGUID, CType(matches.Rows.Cast(Of DataRow)().Single()("ClientGUID"), Guid))
        Assert.Equal("O'Brien, Ann", matches.Rows(0)("ClientName"))
        presenter.GetMatches("Smith")
        ' A search without hits is expected to yield an empty table, not Nothing.
        Assert.Equal(0, matches.Rows.Count)
    End Sub

    <Fact>
    Public Sub NextClientIDIsNeverHandedOutTwiceAndSkipsIDsInUse()
        Dim uow = NewUow()
        Dim taken As New Client(uow) With {.FriendlyClientID = "000002", .ClientEntryTypeID = 1}
        uow.CommitChanges()
        Dim presenter As New ClientNewPresenter(Substitute.For(Of IClientNew)())

        ' Each call advances the sequence even though nothing is saved, and 000002 is skipped
        ' because a stored client uses it.
        Assert.Equal({"000001", "000003", "000004"}, {presenter.GetNewClientID(), presenter.GetNewClientID(), presenter.GetNewClientID()})
        Assert.False(presenter.ValidateClientID("000002"))
        Assert.True(presenter.ValidateClientID("000005"))

        ' After the stored ID moves to 000041, ResetNextClientID makes the next ID one past it,
        ' 000042.
        taken.FriendlyClientID = "000041"
        uow.CommitChanges()
        presenter.ResetNextClientID()
        Assert.Equal("000042", presenter.GetNewClientID())
    End Sub

End Class
