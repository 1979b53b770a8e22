' Defines what a new-address form exposes. It has lookup collections for address types, postcodes
' and states, the Address being edited, the owning client's Guid and the UnitOfWork the address
' lives in. Sharing that UnitOfWork lets the caller commit the address with its other changes.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface IAddressNew
    Property AddressTypeList As XPCollection(Of AddressType)
    Property PostcodeList As XPCollection(Of Postcode)
    Property StateList As XPCollection(Of StateRegion)

    Property Address As Address

    Property ClientGUID As Guid
    Property uow As UnitOfWork

End Interface
