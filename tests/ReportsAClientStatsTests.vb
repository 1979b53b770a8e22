Imports vellaLix.Data

Public Class ReportsAClientStatsTests
    Inherits ReportsATest

    ''' <summary>
    ''' Stubs the view's filter type and value and captures whatever DataSet the presenter assigns
    ''' to reportdata. The first table then becomes a map from its first column to Quantity, and
    ''' Nothing means reportdata was never assigned.
    ''' </summary>
    Private Shared Function Run(view As IClientStats, filterType As String, months As Integer) As Dictionary(Of String, Integer)
        view.filtertype.Returns(filterType)
        view.filtervalue.Returns(months)
        Dim result As DataSet = Nothing
        view.reportdata = Arg.Do(Of DataSet)(Sub(ds) result = ds)
        Call New ClientStatsPresenter(view).GetReportData()
        If result Is Nothing Then Return Nothing
        ' ToDictionary throws on a repeated key, so a name listed twice in the table would also
        ' fail the test here.
        Return result.Tables(0).Rows.Cast(Of DataRow).ToDictionary(Function(r) CStr(r(0)), Function(r) CInt(r("Quantity")))
    End Function

    ''' <summary>
    ''' Adds one appointment per offset in days from today; negative offsets give past visits,
    ''' positive ones future visits.
    ''' </summary>
    Private Shared Sub Visit(uow As UnitOfWork, client As Client, ParamArray daysFromToday As Integer())
        For Each d In daysFromToday
            Dim a As New Appointments(uow) With {.Client = client, .AppointmentDate = Today.AddDays(d)}
        Next
    End Sub

    Private Shared Sub Has(uow As UnitOfWork, client As Client, ParamArray conditions As MedicalConditions())
        For Each condition In conditions
            Dim link As New ClientMedicalConditions(uow) With {.Client = client, .MedicalCondition = condition}
        Next
    End Sub

    <Fact>
    Public Sub CountsEachClientOncePerMedicalConditionFromPastAppointments()
        Dim uow = NewUow()
        Dim asthma As New MedicalConditions(uow) With {.MedicalConditionDescription = "Asthma"}
        Dim diabetes As New MedicalConditions(uow) With {.MedicalConditionDescription = "Diabetes"}
        Dim ann = NewClient(uow, "Ann", "Lee"), bob = NewClient(uow, "Bob", "Ray"), cat = NewClient(uow, "Cat", "Cole")
        Has(uow, ann, asthma, diabetes)
        Has(uow, bob, asthma)
        Has(uow, cat, diabetes)
        ' Ann's three past visits still count her only once per condition. Cat's only visit is
        ' five days ahead, so her diabetes is not counted, which leaves Asthma 2 (Ann, Bob) and
        ' Diabetes 1 (Ann).
        Visit(uow, ann, -1, -10, -20)
        Visit(uow, bob, -5)
        Visit(uow, cat, 5)
        uow.CommitChanges()

        Dim counts = Run(Substitute.For(Of IClientStats)(), "Medical Condition", 0)

        Assert.Equal(New Dictionary(Of String, Integer) From {{"Asthma", 2}, {"Diabetes", 1}}, counts)
    End Sub

    <Fact>
    Public Sub CountsMedicationsSupplementsAndReferralReasons()
        Dim uow = NewUow()
        Dim ann = NewClient(uow, "Ann", "Lee"), bob = NewClient(uow, "Bob", "Ray")
        Dim ibuprofen As New Medications(uow) With {.Medication = "Ibuprofen"}
        Dim zinc As New Supplements(uow) With {.SupplementDescription = "Zinc"}
        Dim back As New ReferralReason(uow) With {.ReferralReason_ = "Back pain"}
        Dim a1 As New ClientMedications(uow) With {.Client = ann, .Medications = ibuprofen}
        Dim a2 As New ClientMedications(uow) With {.Client = bob, .Medications = ibuprofen}
        Dim a3 As New ClientSupplements(uow) With {.Client = bob, .Supplements = zinc}
        Dim a4 As New Referral(uow) With {.Client = ann, .ReferralReason = back}
        Visit(uow, ann, -2)
        Visit(uow, bob, -3)
        uow.CommitChanges()

        ' Each filter type counts clients against its own list: both clients take ibuprofen, only
        ' Bob takes zinc and only Ann has a back pain referral.
        Assert.Equal(New Dictionary(Of String, Integer) From {{"Ibuprofen", 2}}, Run(Substitute.For(Of IClientStats)(), "Medication", 0))
        Assert.Equal(New Dictionary(Of String, Integer) From {{"Zinc", 1}}, Run(Substitute.For(Of IClientStats)(), "Supplement", 0))
        Assert.Equal(New Dictionary(Of String, Integer) From {{"Back pain", 1}}, Run(Substitute.For(Of IClientStats)(), "Referral Reason", 0))
    End Sub

    <Fact>
    Public Sub PeriodKeepsAppointmentsOfTheLastMonthsAndOtherChoicesLeaveTheReportAlone()
        Dim uow = NewUow()
        Dim asthma As New MedicalConditions(uow) With {.MedicalConditionDescription = "Asthma"}
        Dim ann = NewClient(uow, "Ann", "Lee"), bob = NewClient(uow, "Bob", "Ray")
        Has(uow, ann, asthma)
        Has(uow, bob, asthma)
        ' Ann's visit lies about two months back and Bob's about seven, so the period value
        ' decides who is counted.
        Visit(uow, ann, -60)
        Visit(uow, bob, -210)
        uow.CommitChanges()

        ' A period value of 1 leaves reportdata unassigned. Three months reaches only Ann's visit,
        ' giving 1, and twelve months reaches both, giving 2.
        Assert.Null(Run(Substitute.For(Of IClientStats)(), "Medical Condition", 1))
        Assert.Equal(1, Run(Substitute.For(Of IClientStats)(), "Medical Condition", 3)("Asthma"))
        Assert.Equal(2, Run(Substitute.For(Of IClientStats)(), "Medical Condition", 12)("Asthma"))
        ' Period 2 and the filter type "Allergy" are choices for which the presenter must not
        ' produce report data.
        For Each choice In {("Medical Condition", 2), ("Allergy", 0)}
            Dim view = Substitute.For(Of IClientStats)()
            Run(view, choice.Item1, choice.Item2)
            ' With any-args matching, this passes only if the reportdata setter was never called
            ' at all, whatever value it might have been given.
            view.DidNotReceiveWithAnyArgs().reportdata = Nothing
        Next
    End Sub

End Class
