' Exposes a readable and writable collection of Data.ReferralReason records.
Imports DevExpress.Xpo

Public Interface IReferralReason

    Property ReferralReasonList() As XPCollection(Of Data.ReferralReason)
End Interface
