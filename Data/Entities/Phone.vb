Namespace vellaLix.Data

    ''' <summary>
    ''' One phone number of a client, with its type, an extension and a primary flag.
    ''' </summary>
    Public Class Phone
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property PhoneGUID As Guid
        ''' <summary>
        ''' Stored in the ClientGUID column. The association name must match the one on Client's
        ''' collection of phones.
        ''' </summary>
        <Persistent("ClientGUID"), Association("Client-Phones")> Public Property Client As Client
        ''' <summary>
        ''' Stored in the PhoneTypeGUID column as the phone type's key.
        ''' </summary>
        <Persistent("PhoneTypeGUID")> Public Property PhoneType As PhoneType
        Public Property PhoneNo As String
        Public Property PhoneExtension As String
        Public Property PrimaryPhone As Boolean

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            ''' <summary>
            ''' These are reference operands: criteria compare them with an object, so "Client" can
            ''' be matched against a Client instance to find its phones.
            ''' </summary>
            Public ReadOnly Property Client As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Client"))
                End Get
            End Property
            Public ReadOnly Property PhoneType As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("PhoneType"))
                End Get
            End Property
        End Class
    End Class

End Namespace
