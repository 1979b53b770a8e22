' Holds editable locations and takes postcodes write-only.
Imports DevExpress.Xpo

Public Interface ILocations

    Property LocationsList() As XPCollection(Of Data.Locations)
    WriteOnly Property PostcodeList() As XPCollection(Of Data.Postcode)
End Interface
