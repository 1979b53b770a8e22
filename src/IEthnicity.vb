' Exposes a readable and writable collection of Data.Ethnicity records.
Imports DevExpress.Xpo

Public Interface IEthnicity

    Property EthnicityList As XPCollection(Of Data.Ethnicity)
End Interface
