Namespace vellaLix

    Public Class SMS

        ''' <summary>How replies to an SMS come back; Email sends the SMS through the provider's e-mail gateway.</summary>
        Public Enum ReplyOptionType
            Email = 1
        End Enum

    End Class

End Namespace
