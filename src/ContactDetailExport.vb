' Builds a contact-detail export table by querying clients, then widening each client row with
' email, address and phone columns. ProcessContactDetails is the entry point: it turns the grid's
' rows into a quoted SQL IN list, loads the matching clients into dtClients, then runs each
' requested detail query and merges the results into dtClients through AppendDataTable. The merged
' table is handed back through the view's ContactDetailList. When the view has no grid, every
' query runs without the client IN list, so it covers all clients the permission filters allow.
' Each detail step relies on dtClients and ClientGuidList having been set first.
Imports DevExpress.XtraGrid.Views.Grid
Imports DevExpress.Xpo
Imports vellaLix.Data
Imports System.Text

Public Class ContactDetailExport
    Private gv As GridView
    Private _view As IContactDetailExport
    Private _uow As UnitOfWork
    ''' <summary>
    ''' Holds the parenthesised SQL IN list of quoted client GUIDs, or an empty string when the grid
    ''' has no rows.
    ''' </summary>
    Private _clientguidList As String
    ''' <summary>
    ''' Target of every merge: detail queries add columns to this table and fill them in place.
    ''' </summary>
    Private _dtClients As DataTable
    Private _dtEmail As DataTable
    Private _dtAddress As DataTable
    Private _dtPhone As DataTable

    ''' <summary>
    ''' Takes the grid from the view once, so the gv Nothing checks in later methods reflect the
    ''' view at construction time.
    ''' </summary>
    Public Sub New(ByVal view As IContactDetailExport)
        Me._view = view
        Me.gv = view.gView
        Init()
    End Sub

    Private Sub Init()
        _uow = New UnitOfWork(XpoDefault.DataLayer)
        GetAddressTypeList()
        GetPhoneTypeList()
    End Sub

    Private Sub GetAddressTypeList()
        _view.AddressTypeList = New XPCollection(Of AddressType)(New UnitOfWork(XpoDefault.DataLayer))
    End Sub

    Private Sub GetPhoneTypeList()
        _view.PhoneTypeList = New XPCollection(Of PhoneType)(_uow)
    End Sub

    ''' <summary>
    ''' Doubles single quotes so a value can sit inside a quoted SQL string, for example O'Neil
    ''' becomes O''Neil.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return String.Format("{0}", value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Strips one pair of surrounding quotes before escaping and re-quoting, so 'abc' and abc both
    ''' become 'abc' rather than a double-quoted value.
    ''' </summary>
    Private Shared Function SqlLiteral(ByVal value As Object) As String
        Dim text As String = String.Format("{0}", value).Trim()
        If text.Length >= 2 AndAlso text.StartsWith("'") AndAlso text.EndsWith("'") Then
            text = text.Substring(1, text.Length - 2)
        End If
        Return String.Format("'{0}'", SqlText(text))
    End Function

#Region " Main Processing Method "
    ''' <summary>
    ''' Order matters: the client list and dtClients must exist before any detail step, because
    ''' AppendDataTable writes into dtClients rows.
    ''' </summary>
    Public Sub ProcessContactDetails(ByVal incEmail As Boolean, ByVal emailsAll As String, ByVal incAddress As Boolean, ByVal addressTypeList As List(Of String), ByVal incPhone As Boolean, ByVal primaryPhoneOnly As Boolean, ByVal phoneTypeList As List(Of String))
        ClientGuidList = GetClientGUIDList()
        GetClientList(ClientGuidList)
        If incEmail = True Then
            ProcessEmail(emailsAll)
        End If
        If incAddress = True Then
            ProcessAddress(addressTypeList)
        End If
        If incPhone = True Then
            ProcessPhone(primaryPhoneOnly, phoneTypeList)
        End If

        ' The view receives dtClients with whatever columns the selected detail steps added.
        _view.ContactDetailList = dtClients

    End Sub
#End Region

#Region " Generate Client List "
    Public Property ClientGuidList() As String
        Get
            Return _clientguidList
        End Get
        Set(ByVal value As String)
            _clientguidList = value
        End Set
    End Property

    ''' <summary>
    ''' Returns an empty string for a missing or empty grid; otherwise the rows' ClientGUID values
    ''' joined as a SQL list.
    ''' </summary>
    Private Function GetClientGUIDList() As String
        Dim clientsGuidList As String
        If Not IsNothing(gv) Then
            ' Group rows are expanded before DataRowCount is read and rows are fetched by index.
            gv.ExpandAllGroups()
            If gv.DataRowCount = 0 Then
                clientsGuidList = ""
                Return clientsGuidList
            End If
        Else
            clientsGuidList = ""
            Return clientsGuidList
        End If

        Dim sb As New StringBuilder
        sb.Append("(")
        For i As Integer = 0 To _view.gView.DataRowCount - 1
            Dim rowview As DataRowView
            ' Each row must be a DataRowView with a ClientGUID column for the lookup to work.
            rowview = gv.GetRow(i)
            sb.Append(String.Format("'{0}', ", SqlText(rowview("ClientGUID"))))
        Next
        ' Drops the trailing comma and space left by the loop, for example ('a', 'b', ) becomes
        ' ('a', 'b'). Empty grids return earlier, so at least two characters are always there to
        ' remove.
        sb.Remove(sb.Length - 2, 2)
        sb.Append(")")
        clientsGuidList = sb.ToString()
        Return clientsGuidList

    End Function

    ''' <summary>
    ''' With a grid but an empty GUID list it leaves dtClients unchanged and returns; without a grid
    ''' it loads every client the permission filter allows.
    ''' </summary>
    Private Sub GetClientList(ByVal ClientGUIDList As String)
        If Not IsNothing(gv) Then
            If Len(ClientGUIDList) = 0 Then Return
        End If

        Dim sSQL As String
        If Not IsNothing(gv) Then
            sSQL = String.Format("SELECT Client.ClientGUID, Titles.Title, Client.FirstName, Client.LastName, Client.LastName + ', ' + Client.FirstName AS ClientLastFirstName, Client.FirstName + ' ' + Client.LastName AS ClientFirstLastName, Client.Gender, Client.DateOfBirth AS DOB, Client.Deceased AS Inactive, Client.MailingList, vwPrimaryPractitioner.[UserName] AS Practitioner " & _
                                 "FROM Client LEFT OUTER JOIN Titles ON Client.ClientTitleGUID = Titles.TitleGUID LEFT OUTER JOIN vwPrimaryPractitioner ON Client.ClientGUID = dbo.vwPrimaryPractitioner.ClientGUID " & _
                                 "WHERE (Client.ClientEntryTypeID <> 5 AND Client.ClientEntryTypeID <> 6) AND Client.ClientGUID IN {0} ", ClientGUIDList)
            ' Users without SeeAll only get clients granted to them in ClientAccess with
            ' Demographics above zero, and the view's flyout is shown.
            If PermissionsManager.HasPermission(Permissions.SeeAll) = False Then
                sSQL = sSQL & String.Format(" AND Client.ClientGUID IN (SELECT ClientAccess.ClientGUID FROM ClientAccess WHERE UserID = '{0}' AND Demographics > 0)", SqlText(_view.UserID))
                _view.ShowFlyout()
            End If
        Else
            sSQL = "SELECT Client.ClientGUID, Titles.Title, Client.FirstName, Client.LastName, Client.LastName + ', ' + Client.FirstName AS ClientLastFirstName, Client.FirstName + ' ' + Client.LastName AS ClientFirstLastName, Client.Gender, Client.DateOfBirth AS DOB, Client.Deceased AS Inactive, Client.MailingList, vwPrimaryPractitioner.[UserName] AS Practitioner " & _
                                 "FROM Client LEFT OUTER JOIN Titles ON Client.ClientTitleGUID = Titles.TitleGUID LEFT OUTER JOIN vwPrimaryPractitioner ON Client.ClientGUID = vwPrimaryPractitioner.[ClientGUID] " & _
                                 "WHERE (Client.ClientEntryTypeID <> 5 AND Client.ClientEntryTypeID <> 6)"
            If PermissionsManager.HasPermission(Permissions.SeeAll) = False Then
                sSQL = sSQL & String.Format(" AND Client.ClientGUID IN (SELECT ClientAccess.ClientGUID FROM ClientAccess WHERE UserID = '{0}' AND Demographics > 0)", SqlText(_view.UserID))
                _view.ShowFlyout()
            End If
        End If
        ' Ordering by GUID applies to both branches because it is appended after the WHERE clause
        ' is complete.
        sSQL = sSQL & " ORDER BY Client.ClientGUID"

        Dim db As New DataTableBuilder
        dtClients = db.GetDataTable(sSQL)
    End Sub
#End Region

#Region " Process Email "
    ''' <summary>
    ''' Any EmailsAll value other than "All" limits results to primary emails.
    ''' </summary>
    Private Sub ProcessEmail(ByVal EmailsAll As String)
        If Not IsNothing(gv) Then
            If Len(ClientGuidList) = 0 Then Return
        End If
        Dim sSQL As String
        If Not IsNothing(gv) Then

            Select Case EmailsAll
                Case "All"
                    sSQL = String.Format("SELECT ClientGUID, EmailAddress FROM Email WHERE ClientGUID IN {0} ", _clientguidList)
                Case Else
                    sSQL = String.Format("SELECT ClientGUID, EmailAddress FROM Email WHERE ClientGUID IN {0} AND PrimaryEmail = 1 ", _clientguidList)
            End Select
            ' Users without this permission are restricted to clients listed for them in
            ' ClientAccess.
            If PermissionsManager.HasPermission4000() = False Then
                sSQL = sSQL & String.Format(" AND ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}')", SqlText(_view.UserID))
                _view.ShowFlyout()
            End If

        Else

            Select Case EmailsAll
                Case "All"
                    sSQL = "SELECT ClientGUID, EmailAddress FROM Email "
                    If PermissionsManager.HasPermission4000() = False Then
                        ' This branch has no earlier WHERE, so the access filter must start one;
                        ' the primary branch below already has WHERE and uses AND.
                        sSQL = sSQL & String.Format(" WHERE ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}')", SqlText(_view.UserID))
                        _view.ShowFlyout()
                    End If
                Case Else
                    sSQL = "SELECT ClientGUID, EmailAddress FROM Email WHERE PrimaryEmail = 1 "
                    If PermissionsManager.HasPermission4000() = False Then
                        sSQL = sSQL & String.Format(" AND ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}')", SqlText(_view.UserID))
                        _view.ShowFlyout()
                    End If
            End Select

        End If
        sSQL = sSQL & " ORDER BY ClientGUID"

        Dim db As New DataTableBuilder
        dtEmail = db.GetDataTableReport(sSQL)
        ' Email columns are added without a prefix, and a client with several emails keeps the
        ' values of its last row.
        AppendDataTable(dtEmail)
    End Sub
#End Region

#Region " Process Address "
    ''' <summary>
    ''' Runs one query per address type GUID, so each type becomes its own set of prefixed columns.
    ''' </summary>
    Private Sub ProcessAddress(ByVal addressTypeList As List(Of String))
        If Not IsNothing(gv) Then
            If Len(ClientGuidList) = 0 Then Return
        End If
        Dim sSQL As String
        For Each addrType In addressTypeList
            If Not IsNothing(gv) Then
                ' The type GUID goes through SqlLiteral, so the list may hold GUIDs with or
                ' without surrounding quotes.
                sSQL = String.Format("SELECT Address.ClientGUID, AddressType.AddressType, Address.AddressLine1, Address.AddressLine2, Postcode.Suburb, Postcode.Postcode, StateRegion.StateRegion " & _
                                     "FROM Address INNER JOIN AddressType ON Address.AddressTypeGUID = AddressType.AddressTypeGUID INNER JOIN  Postcode ON Address.PostcodeGUID = Postcode.PostcodeGUID INNER JOIN " & _
                                     "StateRegion ON Postcode.StateID = StateRegion.StateID " & _
                                     "WHERE Address.AddressTypeGUID = {0} AND Address.ClientGUID IN {1}", SqlLiteral(addrType), ClientGuidList)

            Else
                sSQL = String.Format("SELECT Address.ClientGUID, AddressType.AddressType, Address.AddressLine1, Address.AddressLine2, Postcode.Suburb, Postcode.Postcode, StateRegion.StateRegion " & _
                                     "FROM Address INNER JOIN AddressType ON Address.AddressTypeGUID = AddressType.AddressTypeGUID INNER JOIN  Postcode ON Address.PostcodeGUID = Postcode.PostcodeGUID INNER JOIN " & _
                                     "StateRegion ON Postcode.StateID = StateRegion.StateID " & _
                                     "WHERE Address.AddressTypeGUID = {0}", _
                                     SqlLiteral(addrType))
            End If

            If PermissionsManager.HasPermission4000() = False Then
                sSQL = sSQL & String.Format(" AND Address.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}')", SqlText(_view.UserID))
                _view.ShowFlyout()
            End If

            Dim db As New DataTableBuilder
            dtAddress = db.GetDataTableReport(sSQL)
            ' The "Address" prefix makes AppendDataTable name columns after the type text, for
            ' example Home gives HomeAddressLine1.
            AppendDataTable(dtAddress, "Address")
        Next
    End Sub
#End Region

#Region " Process Phone "
    ''' <summary>
    ''' primaryPhoneOnly takes priority: it runs a single query and ignores phoneTypeList.
    ''' </summary>
    Private Sub ProcessPhone(ByVal primaryPhoneOnly As Boolean, ByVal phoneTypeList As List(Of String))
        If Not IsNothing(gv) Then
            If Len(ClientGuidList) = 0 Then Return
        End If
        Dim sSQL As String
        If primaryPhoneOnly = True Then
            If Not IsNothing(gv) Then
                sSQL = String.Format("SELECT Phone.ClientGUID, Phone.PhoneNo, Phone.PhoneExtension, Phone.PrimaryPhone, PhoneType.PhoneType FROM Phone INNER JOIN PhoneType ON Phone.PhoneTypeGUID = PhoneType.PhoneTypeGUID WHERE Phone.PrimaryPhone = 1 AND Phone.ClientGUID IN {0}", ClientGuidList)
            Else
                sSQL = "SELECT Phone.ClientGUID, Phone.PhoneNo, Phone.PhoneExtension, Phone.PrimaryPhone, PhoneType.PhoneType FROM Phone INNER JOIN PhoneType ON Phone.PhoneTypeGUID = PhoneType.PhoneTypeGUID WHERE Phone.PrimaryPhone = 1"
            End If
            If PermissionsManager.HasPermission4000() = False Then
                sSQL = sSQL & String.Format(" AND Phone.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}')", SqlText(_view.UserID))
                _view.ShowFlyout()
            End If

            Dim db As New DataTableBuilder
            dtPhone = db.GetDataTableReport(sSQL)
            ' Primary phones are merged without a prefix, so their columns keep plain names such
            ' as PhoneNo.
            AppendDataTable(dtPhone)

            ' Stops here so the per-type loop below does not also run.
            Return

        End If

        ' Each phone type GUID yields its own query and its own prefixed column set, named after
        ' the PhoneType text of the first returned row.
        For Each phoneType In phoneTypeList
            If Not IsNothing(gv) Then
                sSQL = String.Format("SELECT Phone.ClientGUID, Phone.PhoneNo, Phone.PhoneExtension, Phone.PrimaryPhone, PhoneType.PhoneType FROM Phone INNER JOIN PhoneType ON Phone.PhoneTypeGUID = PhoneType.PhoneTypeGUID WHERE Phone.PhoneTypeGUID = {0} AND Phone.ClientGUID IN {1}", SqlLiteral(phoneType), ClientGuidList)
            Else
                sSQL = String.Format("SELECT Phone.ClientGUID, Phone.PhoneNo, Phone.PhoneExtension, Phone.PrimaryPhone, PhoneType.PhoneType FROM Phone INNER JOIN PhoneType ON Phone.PhoneTypeGUID = PhoneType.PhoneTypeGUID WHERE Phone.PhoneTypeGUID = {0}", SqlLiteral(phoneType))

            End If
            If PermissionsManager.HasPermission4000() = False Then
                sSQL = sSQL & String.Format(" AND Phone.ClientGUID IN (SELECT ClientGUID FROM ClientAccess WHERE UserID = '{0}')", SqlText(_view.UserID))
                _view.ShowFlyout()
            End If

            Dim db As New DataTableBuilder
            dtPhone = db.GetDataTableReport(sSQL)
            AppendDataTable(dtPhone, "Phone")
        Next
    End Sub
#End Region

#Region " Datatable Appender "
    ''' <summary>
    ''' Merges detail rows into dtClients by ClientGUID, first adding one column per non-GUID column
    ''' of dt, prefixed when PrefixToAdd is Address or Phone.
    ''' </summary>
    Private Sub AppendDataTable(ByVal dt As DataTable, Optional ByVal PrefixToAdd As String = "")
        If IsNothing(dt) Then Return
        ' An empty result adds no columns, so a type with no matches leaves no columns in the
        ' export.
        If dt.Rows.Count = 0 Then Return

        ' Reference dtClients datatable
        Dim colPrefix As String
        ' The prefix comes from the first row only; every row in one per-type query shares that
        ' type, so the first row stands for all of them.
        Select Case PrefixToAdd
            Case "Address"
                colPrefix = Trim(dt.Rows(0).Item("AddressType"))
            Case "Phone"
                colPrefix = Trim(dt.Rows(0).Item("PhoneType"))
            Case Else
                colPrefix = ""
        End Select


        ' Add new columns to the dtClients datatable based on the current dt being processed.
        ' Loop through the columns in the current datatable and add this column to the dtClients datatable if it doesn't contain clientguid column
        For Each column As DataColumn In dt.Columns
            ' ClientGUID is skipped because dtClients already has it and it serves as the join
            ' key.
            If Not String.Compare(column.ColumnName, "ClientGUID") = 0 Then
                If String.Compare(colPrefix, "") = 0 Then
                    ' Column names must be new to dtClients, since DataColumnCollection.Add throws
                    ' DuplicateNameException on a repeated name.
                    dtClients.Columns.Add(column.ColumnName, Type.GetType(column.DataType.ToString))
                Else
                    dtClients.Columns.Add(colPrefix & column.ColumnName, Type.GetType(column.DataType.ToString))
                End If
            End If
        Next

        ' Each detail row is checked against every client row, so the cost grows with detail rows
        ' times client rows.
        For Each drRef As DataRow In dt.Rows


            'Loop through the rows in the current datatable

            For Each drClient As DataRow In dtClients.Rows
                ' Detail rows whose client is not in dtClients are silently dropped.
                If drRef("ClientGUID").Equals(drClient.Item("ClientGUID")) Then ' check for a match


                    ' Loop through the columns in the current datatable and add current row data to the respective row in the dtclients datatable
                    For Each column As DataColumn In dt.Columns
                        If Not String.Compare(column.ColumnName, "ClientGUID") = 0 Then
                            If String.Compare(colPrefix, "") = 0 Then
                                ' Writes overwrite, so when one client has several rows in dt the
                                ' last one in dt's order stays.
                                drClient.Item(column.ColumnName) = drRef(column.ColumnName)
                            Else
                                drClient.Item(colPrefix & column.ColumnName) = drRef(column.ColumnName)
                            End If
                        End If
                    Next

                End If
            Next
        Next

    End Sub
#End Region

#Region " DataTable Properties "
    ''' <summary>
    ''' Public access to the merged result table, which is also where GetClientList stores its query
    ''' result.
    ''' </summary>
    Public Property dtClients() As DataTable
        Get
            Return _dtClients
        End Get
        Set(ByVal value As DataTable)
            _dtClients = value
        End Set
    End Property

    Public Property dtEmail() As DataTable
        Get
            Return _dtEmail
        End Get
        Set(ByVal value As DataTable)
            _dtEmail = value
        End Set
    End Property

    Public Property dtAddress() As DataTable
        Get
            Return _dtAddress
        End Get
        Set(ByVal value As DataTable)
            _dtAddress = value
        End Set
    End Property

    Public Property dtPhone() As DataTable
        Get
            Return _dtPhone
        End Get
        Set(ByVal value As DataTable)
            _dtPhone = value
        End Set
    End Property
#End Region

End Class
