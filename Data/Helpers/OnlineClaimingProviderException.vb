Namespace vellaLix.Data

    ''' <summary>The online claiming service refused a provider's details; the message is its reply.</summary>
    Public Class OnlineClaimingProviderException
        Inherits Exception

        Public Sub New(message As String)
            MyBase.New(message)
        End Sub
    End Class

End Namespace
