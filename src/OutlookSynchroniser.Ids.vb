''' <summary>
''' The other half of OutlookSynchroniser: the practitioner tag on Outlook items. An item exported
''' for a practitioner carries that practitioner's user ID in the Outlook user property
''' OutlookUserPropertyName ("PractitionerID"); the delete check in the synchronising handler only
''' lets an item go when its tag is the current user's.
''' </summary>
Partial Public Class OutlookSynchroniser

    ''' <summary>
    ''' The user ID tagged on an Outlook item; 0 when there is no item, no tag, or a tag that is not
    ''' a number (so untagged items never count as the current user's).
    ''' </summary>
    Private Function GetOutlookAppointmentUserId(ByVal outlookAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem) As Integer
        If outlookAppointment Is Nothing Then
            Return 0
        End If
        Dim tag As Microsoft.Office.Interop.Outlook.UserProperty = outlookAppointment.UserProperties.Find(OutlookUserPropertyName)
        If tag Is Nothing OrElse tag.Value Is Nothing OrElse Not IsNumeric(tag.Value) Then
            Return 0
        End If
        Return CInt(tag.Value)
    End Function

    ''' <summary>
    ''' Tags an Outlook item with the current user's ID (_userID), adding the user property when the
    ''' item does not have it yet. Does nothing when there is no item.
    ''' </summary>
    Private Sub SetOutlookAppointmentUserId(ByVal outlookAppointment As Microsoft.Office.Interop.Outlook.AppointmentItem)
        If outlookAppointment Is Nothing Then
            Return
        End If
        Dim tag As Microsoft.Office.Interop.Outlook.UserProperty = outlookAppointment.UserProperties.Find(OutlookUserPropertyName)
        If tag Is Nothing Then
            tag = outlookAppointment.UserProperties.Add(OutlookUserPropertyName, Microsoft.Office.Interop.Outlook.OlUserPropertyType.olInteger)
        End If
        tag.Value = _userID
    End Sub

End Class
