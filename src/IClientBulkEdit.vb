' Bulk client editing over a Client collection with a write-only health fund lookup.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface IClientBulkEdit

    Property ClientBulkEditList() As XPCollection(Of Client)
    WriteOnly Property HealthFundList() As XPCollection(Of HealthFund)
End Interface
