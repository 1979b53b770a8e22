Namespace vellaLix.Data

    ''' <summary>Links a payment (GLGUID) to the invoice it pays (GLPaymentForGLGUID).</summary>
    Public Class GeneralLedgerPayment
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' The key is generated by XPO on creation, so one invoice can have any number of payment
        ''' links.
        ''' </summary>
        <Key(True)> Public Property GeneralLedgerPaymentGUID As Guid
        ''' <summary>The payment, credit or refund ledger row.</summary>
        Public Property GLGUID As GeneralLedger
        ''' <summary>The invoice paid.</summary>
        <Association("GeneralLedger-GeneralLedgerPayments")> Public Property GLPaymentForGLGUID As GeneralLedger
        ''' <summary>
        ''' AmountPaid is the part of the payment applied to this invoice, and the GST in it is kept
        ''' separately. For example, a payment of 100 split over two invoices gives two rows, such
        ''' as 60 and 40.
        ''' </summary>
        Public Property AmountPaid As Decimal
        Public Property GeneralLedgerPaymentGST As Decimal
        ''' <summary>
        ''' Stored as a plain Guid value, not a reference.
        ''' </summary>
        Public Property XeroInvoiceGUID As Guid

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property GLGUID As OperandProperty
                Get
                    ' An OperandProperty, so criteria can compare the payment row itself but not
                    ' its members.
                    Return New OperandProperty(GetNestedName("GLGUID"))
                End Get
            End Property
            Public ReadOnly Property GLPaymentForGLGUID As GeneralLedger.FieldsClass
                Get
                    ' This returns GeneralLedger.FieldsClass, so criteria can reach the paid
                    ' invoice's members under the path GLPaymentForGLGUID.
                    Return New GeneralLedger.FieldsClass(GetNestedName("GLPaymentForGLGUID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
