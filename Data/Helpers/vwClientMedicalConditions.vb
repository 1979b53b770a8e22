Namespace vellaLix.Data

    ''' <summary>The medical conditions of a client, current and past.</summary>
    Public Class vwClientMedicalConditions

        ''' <summary>MedicalConditionGUID, MedicalConditionDescription, MedicalConditionCurrent, MedicalConditionPast, MedicalConditionPastDate; by MedicalConditionDescription.</summary>
        Public Shared Function GetList(clientGUID As Guid) As XPView
            ' Rows are the client's ClientMedicalConditions link rows, one per condition recorded,
            ' read in a new session on the default data layer.
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(ClientMedicalConditions))
            ' The GUID and description come through the MedicalCondition reference, while the
            ' current, past and past-date columns are read from the link row itself.
            view.AddProperty("MedicalConditionGUID", "MedicalCondition.MedicalConditionGUID")
            view.AddProperty("MedicalConditionDescription", "MedicalCondition.MedicalConditionDescription")
            view.AddProperty("MedicalConditionCurrent", "MedicalConditionCurrent")
            view.AddProperty("MedicalConditionPast", "MedicalConditionPast")
            view.AddProperty("MedicalConditionPastDate", "MedicalConditionPastDate")
            ' The client is matched by the key of the Client reference, so a Guid that matches no
            ' client gives an empty view.
            view.Criteria = CriteriaOperator.Parse("Client.ClientGUID = ?", clientGUID)
            view.Sorting.Add(New SortProperty("MedicalCondition.MedicalConditionDescription", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

    End Class

End Namespace
