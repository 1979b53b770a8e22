' Exposes a readable and writable collection of Data.ReferralSource records.
Imports DevExpress.Xpo

Public Interface IReferralSource

    Property ReferralSourceList() As XPCollection(Of Data.ReferralSource)
End Interface
