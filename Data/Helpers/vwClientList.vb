Namespace vellaLix.Data

    ''' <summary>Lists of clients of one kind.</summary>
    Public Class vwClientList

        ''' <summary>The third parties (ClientEntryTypeID 3) by name, loaded in the given session so edits commit with it.</summary>
        Public Shared Function GetThirdPartyList(session As Session) As XPCollection(Of Client)
            Return New XPCollection(Of Client)(session, CriteriaOperator.Parse("ClientEntryTypeID = ?", CInt(ClientEntryType.ThirdParty)),
                                               New SortProperty("ClientFirstLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))
        End Function

    End Class

End Namespace
