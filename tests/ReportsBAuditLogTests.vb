Imports vellaLix.Data

Public Class ReportsBAuditLogTests
    Inherits DatabaseTest

    <Fact>
    Public Sub AuditLogListsTheChangesOfTheDateRangeNewestFirst()
        ' All four audits belong to one client and user 5 in a single unit of work, and RecordKey
        ' stores each audit's time as HH:mm so result rows can be told apart.
        Dim uow = NewUow()
        Dim ann As New Client(uow) With {.FirstName = "Ann", .LastName = "Lee"}
        ' The times straddle the requested range: one is a minute before its start and one falls
        ' exactly at the end date's midnight, yet the test expects only the two daytime entries
        ' back.
        For Each at As Date In {#2/29/2024 11:59:00 PM#, #3/1/2024 9:00:00 AM#, #3/1/2024 4:00:00 PM#, #3/2/2024#}
            Dim a As New Audit(uow) With {.UserID = 5, .AuditDate = at, .Action = Action.Read, .AuditedRecord = "Client", .RecordKey = at.ToString("HH:mm"), .Client = ann}
        Next
        uow.CommitChanges()
        Dim morning = New XPCollection(Of Audit)(uow).Single(Function(a) a.RecordKey = "09:00").AuditID
        ' The ModificationInfo row is inserted with raw SQL keyed by the 09:00 audit's ID, so only
        ' that audit carries a property change and the field assertions on rows(1) depend on it.
        uow.ExecuteQuery("INSERT INTO ModificationInfo (Audit, PropertyName, OldValue, NewValue) VALUES (@p0, 'LastName', 'Li', 'Lee')",
                         New DevExpress.Xpo.DB.QueryParameterCollection(New OperandValue(morning)))
        Dim view = Substitute.For(Of IAuditLog)()
        view.FromDate.Returns("2024-03-01")
        view.ToDate.Returns("2024-03-02")
        Dim list As XPDataView = Nothing
        ' Arg.Do captures whatever XPDataView the presenter assigns to AuditLogList, so the test
        ' can read rows the view would have shown.
        view.AuditLogList = Arg.Do(Of XPDataView)(Sub(l) list = l)

        Call New AuditLogPresenter(view).GetAuditLogList()

        Dim rows = list.Cast(Of DataViewRecord)().ToList()
        Assert.Equal({"16:00", "09:00"}, rows.Select(Function(r) r("RecordKey")))
        ' Action.Read is expected back as 1 and the client name as first and last name joined by a
        ' space.
        Assert.Equal({5, 1, "Client", "LastName", "Li", "Lee", "Ann Lee"},
                     {"UserID", "Action", "AuditedRecord", "PropertyName", "OldValue", "NewValue", "ClientFirstLastName"}.Select(Function(c) rows(1)(c)))
        Assert.Equal(#3/1/2024 9:00:00 AM#, rows(1)("AuditDate"))
    End Sub

End Class
