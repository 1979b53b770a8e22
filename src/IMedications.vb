' Exposes a readable and writable collection of Data.Medications records.
Imports DevExpress.Xpo

Public Interface IMedications

    Property MedicationsList() As XPCollection(Of Data.Medications)
End Interface
