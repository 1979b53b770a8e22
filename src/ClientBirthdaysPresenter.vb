' Fetches clients whose birthdays fall in a date range from a stored procedure and gives them to a
' view as a DataTable with computed age and full-name columns. The presenter seeds the view with a
' default range of today through seven days later. The parameterless GetClientBirthdays reads the
' range back from the view and calls the parameterised overload, which picks a per-user or an
' all-users procedure by permission.
Imports LumiSoft.Net.MIME
Imports System.Globalization
Imports DevExpress.XtraEditors
Imports System.Data.SqlClient
Imports vellaLix.Data
<Serializable>
Public Class ClientBirthdaysPresenter
    Private _view As IClientBirthdays = Nothing
    Private _startDate As Date = Today
    ''' <summary>
    ''' The default range is seven days wide: opened on day 10 of a month, it runs to day 17.
    ''' </summary>
    Private _endDate As Date = DateAdd(DateInterval.Day, 7, Today)
    Public Sub New(ByVal view As IClientBirthdays)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        _view.StartDate = StartDate
        _view.EndDate = EndDate
    End Sub
    ''' <summary>
    ''' Returns Nothing when no rows come back. An error is shown to the user and also gives Nothing,
    ''' never the rows read before it.
    ''' </summary>
    Public Function GetClientBirthdays(Optional ByVal startDate As Date = #1/1/1900#, Optional ByVal endDate As Date = #1/1/1900#) As DataTable

        ' Dates go to the procedure as invariant yyyy-MM-dd text, so their form does not depend on
        ' the local culture's day and month order.
        Dim startString As String = startDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)
        Dim endString As String = endDate.ToString("yyyy-MM-dd", CultureInfo.InvariantCulture)

        'Call the stored proc
        Dim sql As String
        Dim userID As Object = Nothing
        ' Users without the view-all permission get only their own rows. The user ID comes from
        ' the view, a third parameter is added, and the view's flyout is shown.
        If Not Data.PermissionsManager.HasPermission(Data.AppPermissions.UserManagement_ViewAllUserReports) Then
            userID = _view.UserID
            sql = "EXEC sp_ClientBirthdaysByUser @StartDate, @EndDate, @UserID"
            _view.ShowFlyout()
        Else
            sql = "EXEC sp_ClientBirthdays @StartDate, @EndDate"
        End If
        Dim myCommand = MPLicense.Config.getDBCommand()
        Dim myReader As IDataReader
        Dim dt As DataTable = Nothing
        Try
            myCommand.CommandText = sql
            AddParameter(myCommand, "@StartDate", startString)
            AddParameter(myCommand, "@EndDate", endString)
            If userID IsNot Nothing Then AddParameter(myCommand, "@UserID", userID)
            With myCommand
                ' The connection is closed in Finally, so a failure anywhere in the read loop
                ' still releases it.
                .Connection.Open()
                myReader = .ExecuteReader
                While myReader.Read
                    ' The table is built from the reader's schema only when the first row arrives,
                    ' which is why a result with no rows leaves dt unset.
                    If dt Is Nothing Then
                        'first time around - add the column names
                        dt = New DataTable("Appointments")
                        Dim schemaTable As DataTable = myReader.GetSchemaTable()
                        For Each schemaRow As DataRow In schemaTable.Rows
                            dt.Columns.Add(schemaRow.Item("ColumnName").ToString, Type.GetType(schemaRow.Item("DataType").ToString))
                        Next

                        ' The two computed columns come after every reader column. The cols array
                        ' below is sized to all the columns, so GetValues leaves its last two
                        ' slots as Nothing until they are filled next.
                        dt.Columns.Add("ClientAge", Type.GetType("System.Int32"))
                        dt.Columns.Add("ClientFirstLastName", Type.GetType("System.String"))
                    End If
                    Dim newRow As DataRow = dt.NewRow()
                    Dim cols(dt.Columns.Count - 1) As Object
                    myReader.GetValues(cols)
                    newRow.ItemArray = cols
                    ' A null DateOfBirth makes CDate throw, which the Catch below reports.
                    newRow.Item("ClientAge") = Client.CalculateAge(CDate(newRow.Item("DateOfBirth")))
                    newRow.Item("ClientFirstLastName") = String.Format("{0} {1}", newRow.Item("FirstName"), newRow.Item("LastName"))
                    dt.Rows.Add(newRow)
                End While
            End With
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message, "GetClientBirthdays")
            dt = Nothing
        Finally
            myCommand.Connection.Close()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Creates the parameter through the command itself, so the helper works with whatever provider
    ''' the configured command belongs to.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal command As IDbCommand, ByVal name As String, ByVal value As Object)
        Dim parameter As IDbDataParameter = command.CreateParameter()
        parameter.ParameterName = name
        parameter.Value = value
        command.Parameters.Add(parameter)
    End Sub

    ''' <summary>
    ''' The result goes straight into the view's list, so an error or an empty range sets that list
    ''' to Nothing.
    ''' </summary>
    Public Sub GetClientBirthdays()
        Dim startMonth As Integer = Month(_view.StartDate)
        Dim endMonth As Integer = Month(_view.EndDate)
        Dim startDay As Integer = _view.StartDate.Day
        Dim endDay As Integer = _view.EndDate.Day

        _view.CLientBirthdaysList = GetClientBirthdays(_view.StartDate, _view.EndDate)
    End Sub

    ''' <summary>
    ''' These only seed the view in Init; the query reads its range back from the view, not from
    ''' here.
    ''' </summary>
    Public Property StartDate() As Date
        Get
            Return _startDate
        End Get
        Set(ByVal value As Date)
            _startDate = value
        End Set
    End Property
    Public Property EndDate() As Date
        Get
            Return _endDate
        End Get
        Set(ByVal value As Date)
            _endDate = value
        End Set
    End Property

End Class
