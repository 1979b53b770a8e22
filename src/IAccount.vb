' Exposes a read/write XPO collection of Account records to an implementing view.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface IAccount
    Property AccountList As XPCollection(Of Account)

End Interface
