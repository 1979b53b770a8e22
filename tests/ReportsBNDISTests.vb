Imports vellaLix.Data

''' <summary>
''' Exercises NDISReportPresenter: which invoice lines fall in the date range for the chosen payer,
''' how they are formatted as text, and how PostProcess merges neighbouring lines.
''' </summary>
Public Class ReportsBNDISTests
    Inherits DatabaseTest

    Private _view As INDISReport = Substitute.For(Of INDISReport)()
    ''' <summary>
    ''' Each NDISData assignment is kept; tests read the last one, which is the table left after
    ''' GetNDISReport or PostProcess.
    ''' </summary>
    Private _tables As New List(Of DataTable)
    Private _agency, _otherAgency, _ann As Client
    ''' <summary>
    ''' The constructor and Invoice share this unit of work, and nothing is saved until a test calls
    ''' CommitChanges, which every test does before building a presenter.
    ''' </summary>
    Private _uow As UnitOfWork = NewUow()

    Public Sub New()
        _agency = New Client(_uow) With {.FirstName = "NDIA", .ClientEntryTypeID = 3}
        _otherAgency = New Client(_uow) With {.FirstName = "Plan Co", .ClientEntryTypeID = 3}
        _ann = New Client(_uow) With {.FirstName = "Ann", .LastName = "Lee", .NDISNumber = "430000001"}
        Dim kim As New Users(_uow) With {.UserID = 7, .UserFirstName = "Kim", .UserLastName = "Ross"}
        _view.StartDate.Returns(#3/1/2024#)
        _view.EndDate.Returns(#3/31/2024#)
        ' The payer is returned through a function, so its GUID is read when the presenter asks.
        _view.ThirdPartyGUID.Returns(Function(c) _agency.ClientGUID)
        _view.NDISData = Arg.Do(Of DataTable)(Sub(t) _tables.Add(t))
    End Sub

    ''' <summary>An invoice billed to the payer, one item per (quantity, price, appointment) for Ann.</summary>
    Private Sub Invoice(payer As Client, glid As Integer, day As Date, ParamArray lines As Object()())
        ' GLPractitionerID 7 matches user 7 from the constructor, whose name appears in the
        ' practitioner column.
        Dim gl As New GeneralLedger(_uow) With {.Client = payer, .GLID = glid, .GLTransactionTypeID = 2, .InvoiceStatus = 1,
                                                .GLTransactionDateTime = day, .GLPractitionerID = 7}
        ' ItemOrder numbers lines from 1 in the order they are passed.
        Dim order = 0
        For Each line In lines
            order += 1
            Dim item As New InvoicesItems(_uow) With {.GeneralLedger = gl, .ItemOrder = order, .InvoiceItemCode = "15_037_0128_1_3",
                .ItemQuantity = CDec(line(0)), .InvoiceItemSellPrice = CDec(line(1)), .InvoiceItemReferencedClientGUID = _ann.ClientGUID}
            ' A third value marks an hourly line: the item points at a per-hour Items row and an
            ' appointment starting at 9:00 that lasts that many minutes, so 90 gives 9:00 to
            ' 10:30.
            If line.Length > 2 Then
                Dim hourly As New Items(_uow) With {.IsPerHour = True}
                item.ItemGUID = hourly.ItemGUID
                item.Appointment = New Appointments(_uow) With {.Client = _ann, .AppointmentDate = day,
                    .AppointmentStartTime = day.AddHours(9), .AppointmentEndTime = day.AddHours(9).AddMinutes(CInt(line(2)))}
            End If
        Next
    End Sub

    <Fact>
    Public Sub NDISReportGivesTheLinesBilledToThePayerInTheRangeAsText()
        ' Invoice 12 falls after the range and invoice 13 bills another payer, so only invoice
        ' 11's two lines are expected.
        Invoice(_agency, 11, #3/4/2024#, {2D, 10D}, {3D, 10D})
        Invoice(_agency, 12, #4/1/2024#, {1D, 10D})
        Invoice(_otherAgency, 13, #3/4/2024#, {1D, 10D})
        _uow.CommitChanges()

        Call New NDISReportPresenter(_view).GetNDISReport()

        Dim table = _tables.Last()
        Assert.All(table.Columns.Cast(Of DataColumn)(), Sub(c) Assert.Equal(GetType(String), c.DataType))
        Assert.False(table.Columns.Contains("Duration"))
        Assert.Equal({"2", "3"}, table.Rows.Cast(Of DataRow)().Select(Function(r) r("Quantity")))
        ' The date is expected as yyyy-MM-dd, the claim reference as the GLID, and the
        ' practitioner's name in the column literally named "Remove Column -
        ' PractitionerFullName".
        Assert.Equal({"430000001", "2024-03-04", "15_037_0128_1_3", "11", "Kim Ross"},
                     {"NDISNumber", "SupportsDeliveredFrom", "SupportNumber", "ClaimReference", "Remove Column - PractitionerFullName"}.Select(Function(c) table.Rows(0)(c)))
    End Sub

    <Fact>
    Public Sub NDISReportOffersTheThirdPartyPayers()
        ' Committing saves the two payers created by the constructor before the presenter's
        ' constructor loads the list.
        _uow.CommitChanges()
        Dim payers As XPCollection(Of Client) = Nothing
        _view.ThirdPartyList = Arg.Do(Of XPCollection(Of Client))(Sub(l) payers = l)

        Dim presenter As New NDISReportPresenter(_view)

        Assert.Equal({"NDIA", "Plan Co"}, payers.Cast(Of Client)().Select(Function(c) c.FirstName))
    End Sub

    <Fact>
    Public Sub PostProcessMergesTheAdjacentLinesOfOneSupportAndClaim()
        ' Invoice 11's two lines share a support number and claim reference; invoice 14 has the
        ' same support number but a different claim.
        Invoice(_agency, 11, #3/4/2024#, {2D, 10D}, {3D, 10D})
        Invoice(_agency, 14, #3/4/2024#, {1D, 10D})
        _uow.CommitChanges()
        Dim presenter As New NDISReportPresenter(_view)
        presenter.GetNDISReport()

        presenter.PostProcess(_tables.Last())

        Dim rows = _tables.Last().Rows
        Assert.Equal(2, rows.Count)
        ' Merging 2 and 3 gives quantity 5 at unit price 10; practitioner names are joined with a
        ' hyphen, and Hours stays empty for lines that are not hourly.
        Assert.Equal({"5", "", "10", "Kim Ross-Kim Ross"}, {"Quantity", "Hours", "UnitPrice", "Remove Column - PractitionerFullName"}.Select(Function(c) rows(0)(c).ToString()))
        ' Invoice 14 stays a separate row because its claim reference differs from 11.
        Assert.Equal("14", rows(1)("ClaimReference"))
    End Sub

    <Fact>
    Public Sub PostProcessAddsTheHoursOfHourlyLinesAndScalesTheUnitPrice()
        Invoice(_agency, 11, #3/4/2024#, {1D, 50D, 60}, {0.5D, 50D, 30})
        _uow.CommitChanges()
        Dim presenter As New NDISReportPresenter(_view)
        presenter.GetNDISReport()
        ' Before merging, 60 and 30 minutes are shown as h:mm.
        Assert.Equal({"1:00", "0:30"}, _tables.Last().Rows.Cast(Of DataRow)().Select(Function(r) r("Hours").ToString()))

        presenter.PostProcess(_tables.Last())

        ' (first Price 50 + second Price 25) / 1.5 hours
        Dim row = _tables.Last().Rows.Cast(Of DataRow)().Single()
        ' Quantity is blanked once hourly lines are merged; only Hours and UnitPrice carry the
        ' result.
        Assert.Equal({"", "1:30", "50"}, {"Quantity", "Hours", "UnitPrice"}.Select(Function(c) row(c).ToString()))
    End Sub

    <Fact>
    Public Sub PostProcessKeepsTheCentsOfMergedPricesAndTheHoursOfALongFirstLine()
        ' Prices with cents check that merged unit prices are not rounded to whole units.
        Invoice(_agency, 11, #3/4/2024#, {2D, 10.25D}, {3D, 10.25D})
        ' The first hourly line runs 90 minutes, more than one hour, so the hours sum must keep
        ' the whole duration.
        Invoice(_agency, 12, #3/4/2024#, {1.5D, 50.5D, 90}, {0.5D, 50.5D, 30})
        _uow.CommitChanges()
        Dim presenter As New NDISReportPresenter(_view)
        presenter.GetNDISReport()

        presenter.PostProcess(_tables.Last())

        ' quantities: (20.50 + 30.75) / 5; hours: (50.50 x 1.5 + 25.25) / 2
        Dim rows = _tables.Last().Rows.Cast(Of DataRow)()
        Assert.Equal({"5", ""}, rows.Select(Function(r) r("Quantity").ToString()))
        ' Invoice 12 merges 90 and 30 minutes into two hours at 50.5 each.
        Assert.Equal({10.25D, 50.5D}, rows.Select(Function(r) CDec(r("UnitPrice"))))
    End Sub

End Class
