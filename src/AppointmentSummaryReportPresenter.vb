' Builds the data table for the appointment summary report. A fixed SQL template is filled with
' the view's start and end dates, and a client-access restriction is added when the user lacks the
' view-all permission. The query is run through DataTableBuilder, and the rows are trimmed to the
' requested appointment type before the table goes to the view. No state is kept besides the view,
' so each GetAppointmentList call rebuilds the table from scratch.
Imports DevExpress.Xpo

Public Class AppointmentSummaryReportPresenter
    Dim _view As IAppointmentSummaryReport

    ''' <summary>
    ''' {0} and {1} are replaced by timestamp literals, and the WHERE clause must stay last because
    ''' a permission clause may be appended after it. LEFT joins keep appointments with no
    ''' ethnicity, location, item, referral or status, while INNER joins drop any whose client or
    ''' practitioner row is missing. NULL TypeID rows are kept explicitly because NULL &lt;&gt; 4 is
    ''' not true in SQL.
    ''' </summary>
    Dim strSQL As String = "SELECT Appointments.AppointmentGUID, Appointments.ClientGUID, Appointments.AppointmentStartTime, " & _
                                 "Appointments.AppointmentEndTime, Appointments.AppointmentItemGUID, Appointments.AppointmentNotes, " & _
                                 "Appointments.ClientHasArrived, Items.ItemDescription,  Appointments.AppointmentCancelled, " & _
                                 "Ethnicity.Ethnicity, Client.EthnicityGUID, Appointments.PractitionerID, Appointments.LabelID, Locations.Location, " & _
                                 "Appointments.TypeID, Appointments.AppointmentDate, CancellationReason.CancellationReason, Appointments.CancellationReasonGUID, " & _
                                 " Appointments.AppointmentTypeID, Client.LastName + ', ' + Client.FirstName AS ClientLastFirstName, Client.FirstName + ' ' + Client.LastName AS " & _
                                 "ClientFirstLastName, Users.UserLastName AS PractitionerLastName,  " & _
                                 "Users.UserFirstName AS PractitionerFirstName, Users.UserFirstName + ' ' + Users.UserLastName AS PractitionerFullName, Items.GroupConsultation, " & _
                                 "dbo.Referral.ReferralDate, " & _
                                 " dbo.Referrers.ReferrerFirstName + ' ' + dbo.Referrers.ReferrerLastName AS Referrer, [Appointment Status] = AppointmentStatus.DisplayName " & _
                                 " FROM Appointments  INNER JOIN Client ON Client.ClientGUID = Appointments.ClientGUID  LEFT OUTER JOIN Ethnicity ON Ethnicity.EthnicityGUID = Client.EthnicityGUID " & _
                                 " INNER JOIN Users ON Users.UserID = Appointments.PractitionerID  LEFT OUTER JOIN Locations ON Locations.LocationID = Appointments.LabelID  " & _
                                 " LEFT OUTER JOIN CancellationReason ON CancellationReason.CancellationReasonGUID = Appointments.CancellationReasonGUID " & _
                                 " LEFT OUTER JOIN Items ON Items.ItemGUID = Appointments.AppointmentItemGUID " & _
                                 " LEFT OUTER JOIN Referral ON Referral.ReferralGUID = Appointments.AppointmentReferralGUID " & _
                                 " LEFT OUTER JOIN Referrers ON Referrers.ReferrerGUID = Referral.ReferrerGUID " & _
                                  " LEFT OUTER JOIN AppointmentStatus ON AppointmentStatus.Id = Appointments.StatusID " & _
                                 " WHERE (Appointments.AppointmentDate BETWEEN {0} AND {1}) AND (Appointments.TypeID <> 4 OR Appointments.TypeID IS NULL)"


    Public Sub New(ByVal view As IAppointmentSummaryReport)
        _view = view
        Init()
    End Sub

    Private Sub Init()

    End Sub

    Public Sub GetAppointmentList(ByVal AppointmentType As ApplicationEnums.AppointmentTypes)

        Dim db As New DataTableBuilder
        ' The doubled braces emit literal braces, giving text of the form {ts 'yyyy-MM-dd
        ' HH:mm:ss'}. The invariant culture keeps the digits and separators the same on any
        ' machine locale.
        Dim FormattedStartDate As String = String.Format("{{ts '{0}'}}", _view.StartDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        Dim FormattedEndDate As String = String.Format("{{ts '{0}'}}", _view.EndDate.ToString("yyyy-MM-dd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
        Dim sql As String = String.Format(strSQL, FormattedStartDate, FormattedEndDate)

        ' A restricted user sees appointments where they are the practitioner and have client
        ' access with Consultations 1 or 3. They also see any appointment for a client they can
        ' access with Consultations 2, 4 or 5. The whole clause sits in its own parentheses so its
        ' ORs stay inside the AND with the date filter.
        If Not Data.PermissionsManager.HasPermission(ApplicationEnums.Permissions.CanViewAllAppointments) Then
            sql &= String.Format(" AND ((Appointments.PractitionerID = {0} AND (Client.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE " & _
                                    " (ClientAccess.UserID = {0}) AND (Consultations = 1 OR Consultations = 3)))) " & _
                                    " OR  (Appointments.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE  (ClientAccess.UserID = {0})" & _
                                    " AND (Consultations = 4 OR Consultations = 5 or Consultations = 2))))", _view.UserID)

            ' Tells the view the list is restricted, after the query text is final but before it
            ' runs.
            _view.ShowFlyout()

        End If

        Dim dt As DataTable = db.GetDataTable(sql)

        Select Case AppointmentType
            Case ApplicationEnums.AppointmentTypes.Appointments
                ' The loop walks backwards so a deletion never shifts the index of rows still to
                ' be checked. CInt needs a non-null AppointmentTypeID. For example, asking for
                ' Meetings deletes every row whose type differs from the Meetings value.
                For i = dt.Rows.Count - 1 To 0 Step -1
                    If CInt(dt.Rows(i).Item("AppointmentTypeID")) <> ApplicationEnums.AppointmentTypes.Appointments Then
                        dt.Rows(i).Delete()
                    End If
                Next

            Case ApplicationEnums.AppointmentTypes.Meetings
                For i = dt.Rows.Count - 1 To 0 Step -1
                    If CInt(dt.Rows(i).Item("AppointmentTypeID")) <> ApplicationEnums.AppointmentTypes.Meetings Then
                        dt.Rows(i).Delete()
                    End If
                Next

            Case ApplicationEnums.AppointmentTypes.All

        End Select

        ' Turns the pending deletions into real removals, so the view receives only the kept rows,
        ' all marked unchanged.
        dt.AcceptChanges()
        _view.AppointmentList = dt
    End Sub

End Class
