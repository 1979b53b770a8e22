' Declares one read-write property exposing an XPO collection of Client records.
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Interface IThirdParty
    Property ThirdPartyList() As XPCollection(Of Client)
End Interface
