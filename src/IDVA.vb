' Exposes a readable and writable collection of Data.DVAAlliedHealthItems records.
Imports DevExpress.Xpo

Public Interface IDVA

    Property DVAList As XPCollection(Of Data.DVAAlliedHealthItems)
End Interface
