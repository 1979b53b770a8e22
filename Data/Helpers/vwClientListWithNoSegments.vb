Namespace vellaLix.Data

    ''' <summary>Clients that belong to no segment.</summary>
    Public Class vwClientListWithNoSegments

        ''' <summary>ClientGUID, FriendlyClientID, ClientFirstLastName of clients (ClientEntryTypeID 1) in no segment, by name; deceased ones only with includeDeceased.</summary>
        Public Shared Function GetList(includeDeceased As Boolean) As XPView
            ' The view gets its own session on the default data layer, so its rows are read apart
            ' from any session a caller holds.
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(Client))
            view.AddProperty("ClientGUID", "ClientGUID")
            view.AddProperty("FriendlyClientID", "FriendlyClientID")
            view.AddProperty("ClientFirstLastName", "ClientFirstLastName")
            ' Both conditions always apply: the entry type must be a plain client, and Segments
            ' must be empty, since a ContainsOperator with no condition matches any collection
            ' holding at least one element.
            Dim criteria As CriteriaOperator = CriteriaOperator.And(
                CriteriaOperator.Parse("ClientEntryTypeID = ?", CInt(ClientEntryType.Client)),
                New UnaryOperator(UnaryOperatorType.Not, New ContainsOperator("Segments", Nothing)))
            ' A null Deceased counts as not deceased, so those clients stay listed when
            ' includeDeceased is False.
            If Not includeDeceased Then criteria = CriteriaOperator.And(criteria, CriteriaOperator.Parse("Deceased = ? Or Deceased Is Null", False))
            view.Criteria = criteria
            view.Sorting.Add(New SortProperty("ClientFirstLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

    End Class

End Namespace
