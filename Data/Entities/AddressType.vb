Namespace vellaLix.Data

    Public Class AddressType
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property AddressTypeGUID As Guid
        ''' <summary>
        ''' Stored in column AddressType; the trailing underscore keeps the property's name apart
        ''' from the class's.
        ''' </summary>
        <Persistent("AddressType")> Public Property AddressType_ As String
    End Class

End Namespace
