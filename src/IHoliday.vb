' Exposes a readable and writable collection of Data.Holiday records.
Imports DevExpress.Xpo

Public Interface IHoliday

    Property HolidayList As XPCollection(Of Data.Holiday)
End Interface
