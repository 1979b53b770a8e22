' Exposes a readable and writable collection of Data.HealthFund records.
Imports DevExpress.Xpo
Public Interface IHealthFund

    Property HealthFundList As XPCollection(Of Data.HealthFund)
End Interface
