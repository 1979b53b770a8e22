' Decides whether the configured SQL Server runs on this machine, and backs two options screens.
' MyWMIQuery first checks the configured server name, then derives a short instance name from the
' configured instance name and looks for this machine and that instance among the SQL Server
' sources seen on the network. Options_InvoicesPresenter pushes the stored invoice settings and
' the active locations into its view when it is built, and passes each edit straight to
' Data.Utils. OptionsPresenter loads two sets of CalendarVisibility rows for the current user
' through one unit of work and can discard unsaved edits to either set.
Imports vellaLix.Data
Imports System.Data.Sql
Imports DevExpress
Imports DevExpress.Data.Filtering

Public Class MyWMIQuery
    Private Shared sqlcmd As System.Data.SqlClient.SqlCommand

    ''' <summary>
    ''' Returns True at the first check that matches. Only when both name checks fail does it fall
    ''' back to the slower network enumeration.
    ''' </summary>
    Public Shared Function isMPServerInstalledLocally() As Boolean
        Dim serverName As String = MPLicense.Config.getLocalSQLServer()
        ' A leading "." is the local shorthand, as in ".\SQLEXPRESS".
        If serverName.StartsWith(".") Then Return True
        ' The name before any "\", "," or "." must be this machine's, ignoring case, so "MACHINE\instance"
        ' forms are accepted and "MACHINE2" is not.
        If serverName.Split("\"c, ","c, "."c)(0).ToLower = My.Computer.Name.ToLower Then Return True

        Dim serviceName As String = MPLicense.Config.getInstanceName()

        ' Stays "MP" unless the instance name has a usable part after "$" or "\".
        Dim shrtServiceName As String = "MP"
        Dim namedInstance As String()
        ' "MSSQL$FOO" splits to {"MSSQL", "FOO"}, which gives the short name "FOO". A value like
        ' "MSSQL$" leaves one entry, so the default is kept.
        If serviceName.Contains("$") Then
            namedInstance = serviceName.Split({"$"}, StringSplitOptions.RemoveEmptyEntries)
            If namedInstance.Length <> 1 Then
                shrtServiceName = namedInstance(1)
                Dim srvDBName As String = ".\" & namedInstance(1)
            End If
        ElseIf serviceName.Contains("\") Then
            'Local
            namedInstance = serviceName.Split({"\"}, StringSplitOptions.RemoveEmptyEntries)
            ' "HOST\FOO" gives the short name "FOO" and the service name "MSSQL$FOO". A single
            ' part means the default instance.
            If namedInstance.Length = 1 Then
                serviceName = "MSSQLSERVER"
            Else
                shrtServiceName = namedInstance(1)
                serviceName = "MSSQL$" & namedInstance(1)
            End If
        End If

        Try
            ' Each returned row holds the server name in column 0 and the instance name in column
            ' 1. Both are compared without regard to case.
            Using sources As DataTable = SqlDataSourceEnumerator.Instance.GetDataSources()
                Dim isLocal As Boolean = False
                For Each row As DataRow In sources.Rows
                    If row(0).ToString.ToLower = My.Computer.Name.ToLower AndAlso row(1).ToString.ToLower = shrtServiceName.ToLower Then
                        isLocal = True
                        Exit For
                    End If
                Next

                Return isLocal
            End Using

        Catch ex As Exception
            Console.WriteLine(String.Format("Error: {0}, {1}, {2}", ex.Message, vbCrLf, ex.StackTrace))
            ' Any failure while enumerating, such as a network error, is written to the console
            ' and reported as not local.
            Return False

        End Try
    End Function

    Public Shared Function ISMPServerLocal() As Boolean
        Return isMPServerInstalledLocally()
    End Function

End Class

Public Class Options_InvoicesPresenter
    Private _view As IOptions_Invoices
    ''' <summary>
    ''' Lives as long as the presenter and holds the Locations collection given to the view.
    ''' </summary>
    Private _uOW As New Xpo.UnitOfWork(Xpo.XpoDefault.DataLayer)
    ''' <summary>
    ''' The view must accept property assignments as soon as it is passed in, because every setting
    ''' is read and pushed before the constructor returns.
    ''' </summary>
    Public Sub New(ByVal view As IOptions_Invoices)
        _view = view
        GetInvoiceNumberingPerLocation()
        GetAllowInvoicePriceEditing()
        GetConfirmInvoicePrintedOK()
        GetMultipleClientsPerInvoice()
        SetLocations()
    End Sub
    Public Sub SetInvoiceNumberingPerLocation(ByVal Value As Boolean)
        Data.Utils.SetInvoiceNumberingPerLocation(Value)
    End Sub
    Private Sub GetInvoiceNumberingPerLocation()
        _view.InvoiceNumberingPerLocation = Data.Utils.GetInvoiceNumberingPerLocation
    End Sub
    Private Sub GetConfirmInvoicePrintedOK()
        _view.ConfirmInvoicePrintedOK = Data.Utils.GetConfirmInvoicePrintedOK
    End Sub
    Private Sub GetAllowInvoicePriceEditing()
        _view.AllowInvoicePriceEditing = Data.Utils.GetAllowInvoicePriceEditing
    End Sub
    Private Sub GetMultipleClientsPerInvoice()
        _view.AllowMultipleClientsPerInvoice = Data.Utils.GetMultipleClientsPerInvoice()
    End Sub
    Public Sub SetAllowInvoicePriceEditing(ByVal value As Boolean)
        Data.Utils.SetAllowInvoicePriceEditing(value)
    End Sub
    Private Sub SetLocations()
        ' Lists only locations that are neither inactive nor system locations, sorted by name in
        ' ascending order.
        Dim models = New Xpo.XPCollection(Of Locations)(_uOW, CriteriaOperator.And(Locations.Fields.LocationInactive = 0, _
            Locations.Fields.System = 0), New Xpo.SortProperty() {New Xpo.SortProperty(Locations.Fields.Location, DevExpress.Xpo.DB.SortingDirection.Ascending)})
        _view.Locations = models
    End Sub

    Public Sub SetMultipleClientsPerThirdPartyInvoice(ByVal allowMultipleClientsPerInvoice As Boolean)
        Data.Utils.SetMultipleClientsPerInvoice(allowMultipleClientsPerInvoice)
    End Sub

    Public Sub SetConfirmInvoicePrintedOK(ByVal confirmInvoicePrintedOK As Boolean)
        Data.Utils.SetConfirmInvoicePrintedOK(confirmInvoicePrintedOK)
    End Sub

    Public Sub SetMYOBDepositAccNo(ByVal AccountNo As String)
        Data.Utils.SetMYOBDepositAccNo(AccountNo)
    End Sub
End Class

Public Class OptionsPresenter
    ''' <summary>
    ''' Both collections stay Nothing until Init runs, and the parameterless constructor never calls
    ''' it. CancelCalendarUpdates therefore needs Init to have run first.
    ''' </summary>
    Private _modelCalendars As Xpo.XPCollection(Of CalendarVisibility) = Nothing
    Private _modelMyCalendarViewers As Xpo.XPCollection(Of CalendarVisibility) = Nothing

    Private _view As IOptions

    Public Sub New()

    End Sub

    Public Sub New(ByVal view As IOptions)
        _view = view
        Init()
    End Sub

    ''' <summary>
    ''' Calls RejectChanges on every loaded row, which drops any unsaved edits in both collections.
    ''' </summary>
    Public Sub CancelCalendarUpdates()
        For Each op In _modelCalendars
            op.RejectChanges()
        Next

        For Each op In _modelMyCalendarViewers
            op.RejectChanges()
        Next
    End Sub

    Public Sub Init()
        ' Each call makes a new unit of work that both collections share, and it replaces any
        ' collections loaded before.
        Dim uow As New Xpo.UnitOfWork(Xpo.XpoDefault.DataLayer)
        _modelCalendars = New Xpo.XPCollection(Of CalendarVisibility)(uow, CalendarVisibility.Fields.User.UserID = MPLicense.Config.GetUserID(), New Xpo.SortProperty("CalendarOrder", Xpo.DB.SortingDirection.Ascending))
        ' Loads the rows whose Practitioner matches the current user's ID, unlike the line above,
        ' which matches on the owning user.
        _modelMyCalendarViewers = New Xpo.XPCollection(Of CalendarVisibility)(uow, CalendarVisibility.Fields.Practitioner = MPLicense.Config.GetUserID())
    End Sub

    Public ReadOnly Property ModelCalendars As Xpo.XPCollection(Of CalendarVisibility)
        Get
            Return _modelCalendars
        End Get
    End Property

    Public ReadOnly Property ModelMycalendarViewers As Xpo.XPCollection(Of CalendarVisibility)
        Get
            Return _modelMyCalendarViewers
        End Get
    End Property

End Class
