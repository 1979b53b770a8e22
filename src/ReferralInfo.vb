' Builds a referral progress label such as 2/6: the appointment's place among the referral's
' counted appointments, over the referral's visit total. The constructor stores an empty string
' when there is no referral or the GUID is empty.
Imports DevExpress

Public Class ReferralInfo
    Private _referralInfoString As String
    Private _referralTotalNumber As Integer = 0

    Public Sub New(ByVal Referral As Data.Referral, ByVal AppointmentGUID As Guid)
        If Referral Is Nothing OrElse AppointmentGUID.Equals(System.Guid.Empty) Then
            ReferralInfoString = ""
        Else
            ReferralInfoString = GetReferralInfo(Referral, AppointmentGUID)
        End If
    End Sub

    Private Function GetReferralInfo(ByVal Referral As Data.Referral, ByVal AppointmentGUID As Guid) As String

        If Not IsNothing(Referral) Then

            ' A missing or zero visit total also yields an empty string.
            If IsDBNull(Referral.ReferralDurationNoOfVisits) OrElse Referral.ReferralDurationNoOfVisits = 0 Then
                Return ""
            Else
                _referralTotalNumber = Referral.ReferralDurationNoOfVisits
            End If
        Else
            Return ""
        End If

        If Referral.Appointments.Count > 0 Then
            Referral.Appointments.Sorting.Add(New Xpo.SortProperty("AppointmentStartTime", Xpo.DB.SortingDirection.Ascending))
            Dim intAttNum As Integer = 0
            For Each objAppointment In Referral.Appointments
                If objAppointment.AppointmentCancelled = False Then
                    ' Only appointments that are not cancelled and have a referral GUID are
                    ' numbered, in start-time order. With six visits and appointments ordered
                    ' cancelled, live, then the target, the result is 2/6.
                    If Not Guid.Empty.Equals(objAppointment.AppointmentReferralGUID) Then
                        intAttNum += 1

                        If objAppointment.AppointmentGUID.Equals(AppointmentGUID) Then
                            Return String.Format("{0}/{1}", intAttNum, _referralTotalNumber)
                        End If
                    End If
                End If
            Next
        End If
        ' The target was not among the numbered appointments, for example because it is cancelled,
        ' so the label is 0/total.
        Return "0/" + _referralTotalNumber.ToString
    End Function

    Public Property ReferralInfoString As String
        Get
            Return _referralInfoString
        End Get
        Set(value As String)
            _referralInfoString = value
        End Set
    End Property

End Class
