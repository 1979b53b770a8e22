' Edit view holding a single PhoneCall record.
Imports vellaLix.Data


Public Interface IClientPhoneCallEdit
    Property PhoneCall() As PhoneCall
End Interface
