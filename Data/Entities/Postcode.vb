Namespace vellaLix.Data

    ''' <summary>
    ''' A postcode row with its suburb and its state or region.
    ''' </summary>
    Public Class Postcode
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property PostcodeGUID As Guid
        ''' <summary>
        ''' The column is Postcode, but criteria must use the property name Postcode_.
        ''' </summary>
        <Persistent("Postcode")> Public Property Postcode_ As String
        Public Property Suburb As String
        ''' <summary>
        ''' Stored in the StateID column as the StateRegion's integer key.
        ''' </summary>
        <Persistent("StateID")> Public Property StateRegion As StateRegion

        ''' <summary>
        ''' Only Suburb has a typed operand, and it gives "Suburb" from this unprefixed instance.
        ''' </summary>
        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Suburb As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Suburb"))
                End Get
            End Property
        End Class
    End Class

End Namespace
