' Exposes readable and writable postcode and state region collections.
Imports DevExpress.Xpo
Public Interface IPostcodePresenter

    Property PostcodeList() As XPCollection(Of Data.Postcode)
    Property StateList() As XPCollection(Of Data.StateRegion)
End Interface
