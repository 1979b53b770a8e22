' Phone call view: a write-only client lookup and the PhoneCall being recorded.
Imports vellaLix.Data


Public Interface IClientPhoneCall

    WriteOnly Property ClientList() As ICollection(Of UserVisibleClientList)
    Property PhoneCall() As PhoneCall

End Interface
