Namespace vellaLix.Data

    ''' <summary>What an Audit row records was done to the audited record.</summary>
    Public Enum Action
        Read = 1
    End Enum

End Namespace
