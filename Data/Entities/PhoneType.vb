Namespace vellaLix.Data

    ''' <summary>
    ''' A phone type lookup row whose text sits in the PhoneType column and whose flag marks mobile
    ''' types.
    ''' </summary>
    Public Class PhoneType
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property PhoneTypeGUID As Guid
        <Persistent("PhoneType")> Public Property PhoneType_ As String
        Public Property IsMobilePhoneType As Boolean
    End Class

End Namespace
