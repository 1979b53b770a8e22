Namespace vellaLix.Data

    ''' <summary>The medications of a client, current and past.</summary>
    Public Class vwClientMedications

        ''' <summary>MedicationGUID, Medication, MedicationCurrent, MedicationPast, MedicationPastDate; by Medication.</summary>
        Public Shared Function GetList(clientGUID As Guid) As XPView
            ' Each row is one of the client's ClientMedications link rows, read in a new session
            ' on the default data layer.
            Dim view As New XPView(New Session(XpoDefault.DataLayer), GetType(ClientMedications))
            ' The GUID and name come through the Medications reference, while the current, past
            ' and past-date columns come from the link row.
            view.AddProperty("MedicationGUID", "Medications.MedicationGUID")
            view.AddProperty("Medication", "Medications.Medication")
            view.AddProperty("MedicationCurrent", "MedicationCurrent")
            view.AddProperty("MedicationPast", "MedicationPast")
            view.AddProperty("MedicationPastDate", "MedicationPastDate")
            ' A Guid that matches no client gives an empty view.
            view.Criteria = CriteriaOperator.Parse("Client.ClientGUID = ?", clientGUID)
            view.Sorting.Add(New SortProperty("Medications.Medication", DevExpress.Xpo.DB.SortingDirection.Ascending))
            Return view
        End Function

    End Class

End Namespace
