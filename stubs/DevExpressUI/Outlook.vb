' Stand-in for the Microsoft.Office.Interop.Outlook members the scheduler's Outlook synchronisation needs
' (AppointmentItem and its user properties); Outlook is a host program that is not here. Our own plain code.
' The other Outlook interop stand-ins (Application, MailItem, ...) are in stubs/Services.

Namespace Microsoft.Office.Interop.Outlook

    ''' <summary>An appointment item of an Outlook calendar folder.</summary>
    Public Interface AppointmentItem
        Property Start As Date
        ReadOnly Property UserProperties As UserProperties
    End Interface

    ''' <summary>The named extra values of an Outlook item.</summary>
    Public Interface UserProperties
        ''' <summary>The property with this name; Nothing when the item has none.</summary>
        Function Find(Name As String, Optional Custom As Object = Nothing) As UserProperty
        Function Add(Name As String, Type As OlUserPropertyType, Optional AddToFolderFields As Object = Nothing, Optional DisplayFormat As Object = Nothing) As UserProperty
    End Interface

    Public Interface UserProperty
        Property Value As Object
    End Interface

    Public Enum OlUserPropertyType
        olInteger = 20
    End Enum

End Namespace
