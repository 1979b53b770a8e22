' Grid of permitted ClientAccess rows with load, delete and an untyped (Object) UserID.
Imports DevExpress.Xpo
Imports vellaLix.Data


Public Interface IClientAccessGrid

    Sub LoadData()

    Property PermittedUsers() As XPCollection(Of ClientAccess)

    ReadOnly Property UserID
    Sub DeleteRow()
End Interface
