' Exposes a read/write XPO collection of benefit type records.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface IBenefitTypes

    Property BenefitTypesList() As XPCollection(Of BenefitType)
End Interface
