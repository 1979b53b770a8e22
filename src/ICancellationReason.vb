' Exposes a read/write XPO collection of cancellation reason records.
Imports DevExpress.Xpo

Public Interface ICancellationReason

    Property CancelReasonList() As XPCollection(Of vellaLix.Data.CancellationReason)

End Interface
