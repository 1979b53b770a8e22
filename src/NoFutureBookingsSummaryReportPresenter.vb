' Lists, for each client, the latest appointment in a date range when that client has no
' appointment after the range end, together with contact details. The constructor stores the view.
' GetNoFutureAppointmentList puts the view's dates into a fixed SQL template and, for users
' without full appointment access, adds a WHERE clause and shows the view's flyout. It then runs
' the query through DataTableBuilder and gives the table to the view.
Imports vellaLix.Data
Imports vellaLix.DataTableBuilder
Imports System.Globalization
Public Class NoFutureBookingsSummaryReportPresenter

	Private _view As IAppointmentSummaryReport

	''' <summary>
	''' The temp CTE takes each client's latest AppointmentDate between {0} and {1}, counting only
	''' type 1 appointments that are not cancelled. It excludes clients with any appointment after
	''' {1}, whatever its type or cancelled state. The outer query joins back on client and that
	''' date, so two appointments at the same latest time both appear. Email and phone subqueries
	''' take TOP 1 with the primary entry first, and AddressLine2 gets a comma only when it is not
	''' empty. The inner join to Users drops appointments with no matching practitioner. The
	''' template ends in a space, so a clause can be appended.
	''' </summary>
	Private strSQL As String = "WITH temp (LastAppDate, ClientGUID) As " &
							"(Select MAX(Appointments.AppointmentDate), " &
							"Appointments.ClientGUID " &
							"FROM Appointments " &
							"WHERE (Appointments.AppointmentDate BETWEEN {0} AND {1}) AND " &
										"(Appointments.AppointmentTypeID = 1) AND " &
										"(Appointments.AppointmentCancelled = 0) AND " &
										"Appointments.ClientGUID NOT IN (SELECT FutureApp.ClientGUID FROM Appointments AS FutureApp WHERE FutureApp.AppointmentDate > {1}) " &
							"GROUP BY Appointments.ClientGUID) " &
					"SELECT Appointments.AppointmentGUID, Appointments.ClientGUID, Appointments.AppointmentItemGUID, " &
							" Appointments.AppointmentDate, Items.ItemDescription, " &
							" Appointments.PractitionerID, Appointments.LabelID, Locations.Location, Client.DateOfBirth, " &
							"Client.LastName + ', ' + Client.FirstName AS ClientLastFirstName, Client.FirstName + ' ' + Client.LastName AS ClientFirstLastName, " &
							" Users.UserLastName AS PractitionerLastName, Users.UserFirstName AS PractitionerFirstName, Users.UserFirstName + ' ' + Users.UserLastName AS PractitionerFullName " &
							",EmailAddress = (SELECT TOP 1 Email.EmailAddress FROM Email WHERE Email.ClientGUID = Client.ClientGUID ORDER BY Email.PrimaryEmail DESC) " &
							", HomePhoneNo = (SELECT TOP 1 Phone.PhoneNo " &
							" FROM Phone INNER JOIN PhoneType ON PhoneType.PhoneTypeGUID = Phone.PhoneTypeGUID WHERE Phone.ClientGUID = Client.ClientGUID " &
							"And PhoneType.PhoneType = 'Home' ORDER BY Phone.PrimaryPhone DESC) " &
							",WorkPhoneNo = (SELECT TOP 1 Phone.PhoneNo " &
							" FROM Phone INNER JOIN PhoneType ON PhoneType.PhoneTypeGUID = Phone.PhoneTypeGUID WHERE Phone.ClientGUID = Client.ClientGUID " &
							"And PhoneType.PhoneType = 'Work' ORDER BY Phone.PrimaryPhone DESC) " &
							",MobilePhoneNo = (SELECT TOP 1 Phone.PhoneNo " &
							" FROM Phone INNER JOIN PhoneType ON PhoneType.PhoneTypeGUID = Phone.PhoneTypeGUID WHERE Phone.ClientGUID = Client.ClientGUID " &
							"And PhoneType.PhoneType = 'Mobile' ORDER BY Phone.PrimaryPhone DESC) " &
							",HomeAddress = (SELECT TOP 1 COALESCE(AddressLine1, '') + " &
							"CASE " &
							"WHEN COALESCE(AddressLine2, '') <> '' THEN ', ' + COALESCE(AddressLine2, '') " &
							"ELSE '' " &
							"END + " &
							"', ' + COALESCE(Postcode.Suburb, '') + " &
							"', ' + COALESCE(StateRegion.StateRegion, '') + '-' + COALESCE(Postcode.Postcode, '') " &
							" from Address " &
							"INNER JOIN Postcode On Address.PostcodeGUID = Postcode.PostcodeGUID " &
							"INNER JOIN StateRegion On StateRegion.StateID = Postcode.StateID " &
							"INNER JOIN AddressType On Address.AddressTypeGUID = AddressType.AddressTypeGUID " &
							"WHERE Address.ClientGUID = Client.ClientGUID " &
							"And AddressType.AddressType = 'Home') " &
							"FROM Appointments " &
							" INNER JOIN temp On Appointments.ClientGUID = temp.ClientGUID " &
							"And Appointments.AppointmentDate = temp.LastAppDate " &
							"INNER JOIN Client On temp.ClientGUID = Client.ClientGUID " &
							"LEFT OUTER JOIN Locations On Locations.LocationID = Appointments.LabelID " &
							" INNER JOIN Users On Users.UserID = Appointments.PractitionerID " &
							" LEFT OUTER JOIN Items On Items.ItemGUID = Appointments.AppointmentItemGUID " &
							" "

	Public Sub New(ByVal view As IAppointmentSummaryReport)
		_view = view
		Init()
	End Sub

	Private Sub Init()

	End Sub

	Public Sub GetNoFutureAppointmentList()
		Dim tb As New DataTableBuilder
		Dim newList As DataTable

		' Both bounds are ODBC timestamp escapes in the invariant culture. EndDate is used as
		' given, so BETWEEN stops at that exact time.
		Dim strStartDate As String = $"{{ts '{_view.StartDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)}'}}"
		Dim strEndDate As String = $"{{ts '{_view.EndDate.ToString("yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture)}'}}"

		Dim sql As String = String.Format(strSQL, strStartDate, strEndDate)

		' Without permission to view all appointments, rows are limited to clients this user has ClientAccess to
		' at the listed Consultations values, and the view is told to show its flyout.
		If Not PermissionsManager.HasPermission(ApplicationEnums.Permissions.CanViewAllAppointments) Then
			' This filter applies only to the outer query. The CTE's latest-date pick and its
			' future-appointment check still run over all clients.
			sql &= String.Format(" WHERE ((Appointments.PractitionerID = {0} AND (Client.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE " &
																				" (ClientAccess.UserID = {0}) AND (Consultations = 1 OR Consultations = 3))))  OR  " &
																				"(Appointments.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE  " &
																				"(ClientAccess.UserID = {0}) AND (Consultations = 4 OR Consultations = 5 or Consultations = 2))))", _view.UserID)
			_view.ShowFlyout()
		End If

		' AcceptChanges marks the loaded rows as unchanged before the view receives the table.
		newList = tb.GetDataTable(sql)
		newList.AcceptChanges()
		_view.AppointmentList = newList

	End Sub
End Class
