Namespace vellaLix.Data

    ''' <summary>Which date places a referral in a report's date range.</summary>
    Public Enum ReferralCriteria
        ReferralDate
        FirstAppt
    End Enum

End Namespace
