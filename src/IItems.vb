' Item list contract: items are editable, while GST codes, accounts and service types are only
' written in.
Imports DevExpress.Xpo

Public Interface IItems


    WriteOnly Property GSTCodeList() As XPCollection(Of Data.GSTCode)
    Property ItemsList() As XPCollection(Of Data.Items)
    WriteOnly Property AccountList() As XPCollection(Of Data.Account)
    WriteOnly Property ServiceTypeList() As XPCollection(Of Data.ServiceType)
End Interface
