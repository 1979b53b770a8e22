Namespace vellaLix.Data

    ''' <summary>Client.ClientEntryTypeID values.</summary>
    Public Enum ClientEntryType
        Client = 1
        MeetingType = 2
        ThirdParty = 3
        ''' <summary>A deleted client: the row stays, its records are gone.</summary>
        NotApplicable = 5
    End Enum

End Namespace
