' Exposes a readable and writable collection of Data.MBS records.
Imports DevExpress.Xpo
Public Interface IMBS

    Property MBSList() As XPCollection(Of Data.MBS)

End Interface
