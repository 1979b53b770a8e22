' Email add view: a write-only client lookup and the Email being recorded.
Imports vellaLix.Data


Public Interface IClientEmailAdd

    WriteOnly Property ClientList() As ICollection(Of UserVisibleClientList)
    Property Email() As Email
End Interface
