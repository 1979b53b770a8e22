' Fills a reminder template by replacing every token listed in the TemplateVariables table with a
' value for one appointment. The value comes from the appointment, its client, its location
' (looked up by the appointment's LabelID), that location's postcode, the practitioner, or the
' user name the caller passes in. All lookups share one UnitOfWork. A token whose data is missing,
' or that the Select Case does not handle, is replaced with an empty string, so it disappears from
' the message instead of staying as literal text.
Imports vellaLix.Data
Imports DevExpress.Xpo

Public Class MessageTransformer
    ''' <summary>
    ''' DefaultDateFormat is a VB Format pattern applied to the appointment date only; the time
    ''' always uses a fixed 12-hour pattern.
    ''' </summary>
    Public Function ProcessReminderMessage(ByVal Message As String, ByVal AppointmentGUID As Guid, ByVal UserFullName As String, ByVal DefaultDateFormat As String) As String
        Dim _message As String = ""
        Dim TemplateVariable As String
        Dim DatabaseField As String
        Dim ReplacementValue As String

        Dim GoalSession As UnitOfWork = New UnitOfWork

        Dim _Appointment As Appointments = Nothing
        Dim _Location As Locations = Nothing

        'Retrieve appointment information
        If Not IsNothing(AppointmentGUID) Then
            ' Guid.Empty means no appointment, so the lookups are skipped and every appointment
            ' and location token becomes empty.
            If Not AppointmentGUID.Equals(Guid.Empty) Then
                _Appointment = GoalSession.GetObjectByKey(Of Appointments)(AppointmentGUID)
                If Not IsNothing(_Appointment) Then
                    ' The location is keyed by the appointment's LabelID; an unknown key leaves
                    ' _Location as Nothing and the location tokens empty.
                    _Location = GoalSession.GetObjectByKey(Of Locations)(_Appointment.LabelID)
                End If
            End If
        End If

        'Initialise the message as the original message
        _message = Message

        ' Requires a client on a found appointment. With no appointment the appointment and client
        ' tokens are replaced with empty strings.
        Dim _FirstName As String = _Appointment?.Client.FirstName
        ' A non-empty PreferredName wins over FirstName, e.g. FirstName "Robert" with
        ' PreferredName "Bob" makes [ClientFirstName] become "Bob".
        If Not String.IsNullOrEmpty(_Appointment?.Client.PreferredName) Then
            _FirstName = _Appointment.Client.PreferredName
        End If

        ' populate template variables
        Dim _templateVariables = New XPCollection(Of vellaLix.Data.TemplateVariables)(GoalSession)

        ' Replacements are applied one after another to the running result, so a replacement value
        ' that itself contains another token can be replaced by a later pass.
        For Each item As vellaLix.Data.TemplateVariables In _templateVariables

            TemplateVariable = item.TemplateVariable
            DatabaseField = item.DatabaseField
            ' The value is reset on each pass so that a previous token's value never leaks into
            ' this one.
            ReplacementValue = String.Empty

            Select Case TemplateVariable
                Case "[ClientFullName]"
                    If Not IsNothing(_Appointment) Then ReplacementValue = _Appointment.Client.ClientFirstLastName
                Case "[Date]"
                    If Not IsNothing(_Appointment) Then ReplacementValue = Format(_Appointment.AppointmentDate, DefaultDateFormat)
                Case "[DayOfWeek]"
                    If Not IsNothing(_Appointment) Then ReplacementValue = _Appointment.AppointmentDate.DayOfWeek.ToString
                Case "[Time]"
                    ' Time is always 12-hour with AM/PM, e.g. a start time of 14:30 becomes "02:30
                    ' PM".
                    If Not IsNothing(_Appointment) Then ReplacementValue = Format(_Appointment.AppointmentStartTime, "hh:mm tt")
                Case "[Location]",
                     "[LocationPhone]",
                     "[LocationReturnEmail]"
                    ' DatabaseField from the template row names the Locations member to read, so
                    ' these three tokens depend on that column holding a valid member name.
                    If Not IsNothing(_Location) AndAlso
                        Not IsNothing(_Location.GetMemberValue(DatabaseField)) Then
                        ReplacementValue = _Location.GetMemberValue(DatabaseField).ToString
                    End If
                Case "[LocationAddress]"
                    If Not IsNothing(_Location) Then
                        ReplacementValue = _Location.LocationAddressLine1
                        ' The second address line goes after a line break whenever it is not
                        ' Nothing, so an empty second line still adds a trailing newline.
                        If Not IsNothing(_Location.LocationAddressLine2) Then
                            ReplacementValue &= Environment.NewLine & _Location.LocationAddressLine2
                        End If
                    End If
                Case "[LocationSuburb]"
                    If Not IsNothing(_Location) Then
                        If Not IsNothing(_Location.Postcode) Then
                            ' The postcode is fetched again by its GUID in the same session, and
                            ' only its suburb is used.
                            Dim _postcode As Postcode = GoalSession.GetObjectByKey(Of Postcode)(_Location.Postcode.PostcodeGUID)
                            ReplacementValue = _postcode.Suburb
                        End If
                    End If
                Case "[UserFullName]"
                    ReplacementValue = UserFullName
                Case "[ClientFirstName]"
                    ReplacementValue = _FirstName
                Case "[PractitionerFullName]"
                    If Not IsNothing(_Appointment) Then
                        ' An unknown PractitionerID leaves _Practitioner as Nothing, and the token
                        ' is replaced with an empty string.
                        Dim _Practitioner As Users = GoalSession.GetObjectByKey(Of Users)(_Appointment.PractitionerID)
                        If Not IsNothing(_Practitioner) Then ReplacementValue = _Practitioner.UserFirstLastName
                    End If

            End Select

            ' Every occurrence is replaced, and the match is case-sensitive under VB's default
            ' binary compare.
            _message = Replace(_message, TemplateVariable, ReplacementValue)

        Next


        Return _message

    End Function
End Class
