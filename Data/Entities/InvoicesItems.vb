Namespace vellaLix.Data

    Public Class InvoicesItems
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property InvoiceItemGUID As Guid
        ''' <summary>
        ''' The ledger row's key is stored in the GLGUID column, and the association puts this line
        ''' in that invoice's item collection.
        ''' </summary>
        <Persistent("GLGUID"), Association("GeneralLedger-InvoicesItems")> Public Property GeneralLedger As GeneralLedger
        ''' <summary>
        ''' A one-way reference saved as InvoiceItemAppointmentGUID, with no association back to the
        ''' appointment.
        ''' </summary>
        <Persistent("InvoiceItemAppointmentGUID")> Public Property Appointment As Appointments
        ''' <summary>
        ''' A bare Guid holding an Items key. The code, description and price below are this line's
        ''' own columns, so they can differ from the item's current values.
        ''' </summary>
        Public Property ItemGUID As Guid
        Public Property ItemOrder As Integer
        Public Property InvoiceItemCode As String
        Public Property InvoiceItemDescription As String
        ''' <summary>Hours for items charged per hour, so not always whole.</summary>
        Public Property ItemQuantity As Decimal
        Public Property InvoiceItemSellPrice As Decimal
        ''' <summary>
        ''' Discount and GST are stored per line and are not computed in this class.
        ''' </summary>
        Public Property ItemDiscount As Decimal
        Public Property ItemGSTAmount As Decimal
        ''' <summary>GST-inclusive unit price of an imported item (the invoice works its discount back from it).</summary>
        Public Property ItemNettPrice As Decimal
        ''' <summary>
        ''' A bare Guid, so nothing checks that the referenced client exists.
        ''' </summary>
        Public Property InvoiceItemReferencedClientGUID As Guid
        Public Property InvoiceItemLoyaltyAmount As Decimal
        Public Property InvoiceItemRebateAmount As Decimal
        ''' <summary>
        ''' A free-text column with no reference or meaning fixed here.
        ''' </summary>
        Public Property InvoiceItemResponseCode As String

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property ItemGUID As OperandProperty
                Get
                    ' This lets queries find every invoice line that used one item by matching
                    ' that item's ItemGUID.
                    Return New OperandProperty(GetNestedName("ItemGUID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
