' Exposes a readable and writable collection of Data.Occupations records.
Imports DevExpress.Xpo

Public Interface IOccupationsPresenter

    Property OccupationsList() As XPCollection(Of Data.Occupations)
End Interface
