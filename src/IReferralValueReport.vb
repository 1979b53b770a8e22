' Only receives a DataTable of referral values.
Imports DevExpress.Xpo

Public Interface IReferralValueReport
    WriteOnly Property ReferralValueList() As DataTable

End Interface
