' Exposes a readable and writable collection of Data.MaritalStatus records.
Imports DevExpress.Xpo

Public Interface IMaritalStatus

    Property MaritalStatusList() As XPCollection(Of Data.MaritalStatus)
End Interface
