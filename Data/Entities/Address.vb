Namespace vellaLix.Data

    ''' <summary>
    ''' One address of a client, stored in its own table; the Client, AddressType and Postcode
    ''' references are each saved as the other row's key, in the column that Persistent names, such
    ''' as ClientGUID.
    ''' </summary>
    Public Class Address
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property AddressGUID As Guid
        ''' <summary>
        ''' The association name must match the one on Client.Addresses, the other end, so that XPO
        ''' keeps the reference and that collection in step.
        ''' </summary>
        <Persistent("ClientGUID"), Association("Client-Addresses")> Public Property Client As Client
        <Persistent("AddressTypeGUID")> Public Property AddressType As AddressType
        Public Property AddressLine1 As String
        Public Property AddressLine2 As String
        <Size(SizeAttribute.Unlimited)> Public Property AddressNotes As String
        <Persistent("PostcodeGUID")> Public Property Postcode As Postcode

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Postcode As OperandProperty
                Get
                    ' GetNestedName puts the constructor's path in front: the shared Fields yields
                    ' "Postcode", while New FieldsClass("Address") yields "Address.Postcode".
                    Return New OperandProperty(GetNestedName("Postcode"))
                End Get
            End Property
        End Class
    End Class

End Namespace
