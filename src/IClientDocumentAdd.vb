' Document add view: a client lookup, the Document being added and a log path.
Imports vellaLix.Data


Public Interface IClientDocumentAdd

    WriteOnly Property ClientList() As ICollection(Of UserVisibleClientList)
    Property Document() As Document

    Property DocumentLogPath() As String
End Interface
