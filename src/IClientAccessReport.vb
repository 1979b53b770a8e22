' Access report view: ClientAccess rows plus write-only client and user lookups.
Imports DevExpress.Xpo
Imports vellaLix.Data


Public Interface IClientAccessReport

    Property ClientAccessList() As XPCollection(Of ClientAccess)
    WriteOnly Property ClientList() As ICollection(Of UserVisibleClientList)
    WriteOnly Property UsersList() As ICollection(Of Users)
End Interface
