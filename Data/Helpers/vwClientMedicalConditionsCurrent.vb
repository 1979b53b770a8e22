Namespace vellaLix.Data

    ''' <summary>The current medical conditions of a client.</summary>
    Public Class vwClientMedicalConditionsCurrent

        ''' <summary>MedicalConditionGUID, MedicalConditionDescription, MedicalConditionCurrent, MedicalConditionPast, MedicalConditionPastDate; by MedicalConditionDescription.</summary>
        Public Shared Function GetList(clientGUID As Guid) As XPView
            ' The columns are the same as in vwClientMedicalConditions.GetList, read from the link
            ' rows in a new session on the default data layer.
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(ClientMedicalConditions))
            view.AddProperty("MedicalConditionGUID", "MedicalCondition.MedicalConditionGUID")
            view.AddProperty("MedicalConditionDescription", "MedicalCondition.MedicalConditionDescription")
            view.AddProperty("MedicalConditionCurrent", "MedicalConditionCurrent")
            view.AddProperty("MedicalConditionPast", "MedicalConditionPast")
            view.AddProperty("MedicalConditionPastDate", "MedicalConditionPastDate")
            ' Only link rows whose MedicalConditionCurrent is True pass, and a row with the flag
            ' False or null is left out even if it has no past date.
            view.Criteria = CriteriaOperator.Parse("Client.ClientGUID = ? And MedicalConditionCurrent = ?", clientGUID, True)
            ' The sort follows the MedicalCondition reference, so rows are ordered by the
            ' condition's own description, not by anything on the link row.
            view.Sorting.Add(New SortProperty("MedicalCondition.MedicalConditionDescription", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

    End Class

End Namespace
