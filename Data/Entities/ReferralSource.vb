Namespace vellaLix.Data

    ''' <summary>ReferrersPresenter sorts by "ReferralSource", the column of ReferralSource_.</summary>
    Public Class ReferralSource
        Inherits XPLiteObject

        ''' <summary>
        ''' XPO constructs the object in this session, and the session handles loading and saving
        ''' it.
        ''' </summary>
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ReferralSourceGUID As Guid
        ''' <summary>
        ''' Criteria built on the property would use ReferralSource_.
        ''' </summary>
        <Persistent("ReferralSource")> Public Property ReferralSource_ As String
    End Class

End Namespace
