' Extends IReport with a transaction DataSet and from/to dates held as strings. It also adds three
' write-only lookup lists that callers can assign but cannot read back.
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Interface ITransactions
    Inherits IReport
    Property TransactionList() As DataSet
    WriteOnly Property ClientList() As ICollection(Of UserVisibleClientList)
    WriteOnly Property PaymentMethodList() As XPCollection(Of PaymentTypes)
    WriteOnly Property LocationList() As XPCollection(Of Locations)
    Property FromDate() As String
    Property ToDate() As String
End Interface
