' Sets the next number the general ledger will use for a transaction type, optionally for one
' location. The one-argument form asks the user for the number and for confirmation. It then
' passes the number to the three-argument form, which writes it to the GeneralLedgerNextID record
' in a fresh unit of work and commits.
Imports DevExpress.Xpo
Imports System.Windows.Forms
Public Class GeneralLedgerNextIDUpdater


#Region "Constructor"

    Public Sub New()

    End Sub

#End Region

#Region "Next ID Processing"

    Public Sub ProcessNewID(ByVal TransactionTypeID As Data.TransactionType, _
                           Optional ByVal LocationID As Integer = -1)


        Dim TransactionType As String = String.Empty
        ' Only Invoice, Payment, Credit and RefundOrCreditCard get a label, so any other type
        ' leaves the prompt text without one.
        Select Case TransactionTypeID
            Case Data.TransactionType.Invoice
                TransactionType = "Invoice"
            Case Data.TransactionType.Payment
                TransactionType = "Payment"
            Case Data.TransactionType.Credit
                TransactionType = "Credit"
            Case Data.TransactionType.RefundOrCreditCard
                TransactionType = "Refund"
        End Select

        Dim NewID As String = InputBox(String.Format("Enter the next {0} Number", TransactionType), _
                                  String.Format("{0} number update", TransactionType))
        ' Cancelling the InputBox returns an empty string, so cancel, blank input and non-numeric
        ' input all stop here without any change.
        If NewID = String.Empty Then Exit Sub
        If Not IsNumeric(NewID) Then Exit Sub
        Dim res As DialogResult = DevExpress.XtraEditors.XtraMessageBox.Show(String.Format("Important! - This process will change the Next {0} Number in your database to {1}." & vbCrLf & _
                                           "Click 'Yes' to proceed with the change or 'No' to cancel the operation.", _
                                           TransactionType, NewID), "Confirm Invoice ID Change", MessageBoxButtons.YesNo, MessageBoxIcon.Exclamation)
        If Not res = DialogResult.Yes Then Exit Sub
        ProcessNewID(TransactionTypeID, LocationID, CInt(NewID))
    End Sub


    Public Sub ProcessNewID(ByVal TransactionTypeID As Data.TransactionType, _
                            ByVal LocationID As Integer, _
                            ByVal newID As Integer)


        Dim uow As New Data.UOWBPA(XpoDefault.DataLayer)
        Dim col As New XPCollection(Of Data.GeneralLedgerNextID)(uow, _
                                                              (Data.GeneralLedgerNextID.Fields.GLNextIDTransactionTypeID = CInt(TransactionTypeID)) And _
                                                              (Data.GeneralLedgerNextID.Fields.GLNextIDLocationID = LocationID))

        ' Rows are keyed by type and location, with -1 as the default location. A missing row is
        ' created; otherwise the first match is updated.
        If col.Count = 0 Then
            Dim newGLID As New Data.GeneralLedgerNextID(uow)
            newGLID.GLNextIDLocationID = LocationID
            newGLID.GLNextIDTransactionTypeID = TransactionTypeID
            newGLID.GLNextID = newID
            col.Add(newGLID)
        Else
            col(0).GLNextID = newID
        End If
        ' Nothing is written to the database until this commit.
        uow.CommitChanges()

    End Sub


#End Region

End Class
