Namespace vellaLix.Data

    ''' <summary>The supplements of a client.</summary>
    Public Class vwClientSupplements

        ''' <summary>SupplementGUID, SupplementDescription; by description.</summary>
        Public Shared Function GetList(clientGUID As Guid) As XPView
            ' Each row is a ClientSupplements link row, read in a new session on the default data
            ' layer; unlike the medication views, it has no current or past columns.
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(ClientSupplements))
            view.AddProperty("SupplementGUID", "Supplements.SupplementGUID")
            view.AddProperty("SupplementDescription", "Supplements.SupplementDescription")
            ' A Guid that matches no client gives an empty view.
            view.Criteria = CriteriaOperator.Parse("Client.ClientGUID = ?", clientGUID)
            view.Sorting.Add(New SortProperty("Supplements.SupplementDescription", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

    End Class

End Namespace
