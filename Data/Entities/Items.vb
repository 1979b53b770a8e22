Namespace vellaLix.Data

    Public Class Items
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' InvoicesItems.ItemGUID stores this key by value.
        ''' </summary>
        <Key(True)> Public Property ItemGUID As Guid
        Public Property ItemCode As String
        Public Property ItemDescription As String
        <Size(SizeAttribute.Unlimited)> Public Property ItemLongDescription As String
        Public Property ItemSellPrice As Decimal
        ''' <summary>
        ''' GSTApplicable and SellPriceIncludesGST are separate flags, and ItemSellPrice holds no
        ''' GST split itself.
        ''' </summary>
        Public Property GSTApplicable As Boolean
        Public Property SellPriceIncludesGST As Boolean
        ''' <summary>
        ''' For per-hour items, an invoice line's ItemQuantity counts hours, such as 1.5 for ninety
        ''' minutes.
        ''' </summary>
        Public Property IsPerHour As Boolean
        Public Property GroupConsultation As Boolean
        ''' <summary>
        ''' Both are bare Guids. GSTCodeGUID holds a GSTCode key, and neither is checked against its
        ''' table.
        ''' </summary>
        Public Property AccountGUID As Guid
        Public Property GSTCodeGUID As Guid
        ''' <summary>The item's colour on the calendar, as an ARGB integer.</summary>
        Public Property ItemColour As Integer

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property AccountGUID As OperandProperty
                Get
                    ' This lets queries find all items posted to one account.
                    Return New OperandProperty(GetNestedName("AccountGUID"))
                End Get
            End Property
            Public ReadOnly Property GSTCodeGUID As OperandProperty
                Get
                    ' This lets queries find all items that use one GST code, for example before
                    ' that code is removed.
                    Return New OperandProperty(GetNestedName("GSTCodeGUID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
