''' <summary>
''' Referral report extending IReport that takes two referral tables write-only and exchanges start
''' and end dates.
''' </summary>
Public Interface IReferralReport
    Inherits IReport

    WriteOnly Property ReferralList() As DataTable
    WriteOnly Property ReferralList1() As DataTable
    Property StartDate() As Date
    Property EndDate() As Date

End Interface
