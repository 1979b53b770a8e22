' Exposes a readable and writable collection of Data.MedicalConditions records.
Imports DevExpress.Xpo

Public Interface IMedicalConditions

    Property MedicalConditionsList() As XPCollection(Of Data.MedicalConditions)
End Interface
