' Gives a view a write-only XPDataView of account items to display.
Imports DevExpress.Xpo

Public Interface IAccountItems

    WriteOnly Property AccountItemsList() As XPDataView

End Interface
