' Turns data into ADO.NET DataTables for grids and reports, from four kinds of source: an XPO
' collection, an XPO data view, SQL text run through the program's configured commands, and
' scheduler time intervals. The SQL overloads share one pattern. Each opens the command's
' connection, builds typed columns from the reader's schema, copies each row as a value array, and
' closes the connection in Finally. GetDataTableStatement adds a running Balance over an Amount
' column, and the invoice-payment query hands its SQL to the plain SQL overload. One method
' instead returns persistent Transactions objects loaded by a stored procedure.
Imports DevExpress.Xpo
Imports System.Data
Imports System.Data.SqlClient
Imports System.ComponentModel
Imports DevExpress.Xpo.Metadata
Imports MPData.DBCommon
Imports DevExpress.Xpo.DB
Imports DevExpress.XtraScheduler
Imports DevExpress.Data.Filtering
Imports vellaLix.Data
Imports MPLicense

Public Class DataTableBuilder

    Public Sub New()
    End Sub

    ''' <summary>
    ''' Loads the collection, then builds one nullable column per persistent property that maps to a
    ''' database field, named and typed after the property. It then adds one row per loaded object.
    ''' Properties without a mapping field get no column and are not read.
    ''' </summary>
    Public Function GetDataTable(coll As XPCollection) As DataTable
        Dim obj As Object
        Dim row As DataRow
        Dim col As DataColumn
        Dim p As XPMemberInfo
        Dim i As Integer = 0


        coll.Load() ' load all records          
        Dim grid As New DataTable
        For Each p In coll.ObjectClassInfo.PersistentProperties
            ' если свойство ассоциировано с фактическим полем в базе, создаем колонку для грида
            If Not IsNothing(p.MappingField) Then
                col = New DataColumn(p.Name, p.MemberType)
                col.AllowDBNull = True
                grid.Columns.Add(col)
                ' i counts the columns created, so the fill loop below walks exactly these columns
                ' by index.
                i += 1
            End If
        Next p
        For Each obj In coll
            row = grid.NewRow
            For colIndex As Integer = 0 To i - 1
                ' Values are read through the object's own property descriptors, matched by column
                ' name, so each column must keep its property's name.
                Dim pdc As PropertyDescriptor = (DirectCast(obj, ICustomTypeDescriptor)).GetProperties()(grid.Columns(colIndex).ColumnName)
                ' A Nothing value is stored as DBNull.Value, which the AllowDBNull columns accept.
                If IsNothing(pdc.GetValue(obj)) Then
                    row(colIndex) = DBNull.Value
                Else
                    row(colIndex) = pdc.GetValue(obj)
                End If
            Next colIndex

            grid.Rows.Add(row)
        Next obj

        Return grid
    End Function

    ''' <summary>
    ''' Runs the given SQL on the command from Config.getDBCommand and copies every result row. A
    ''' query that returns no rows still yields a table with its columns, unlike
    ''' GetDataTableStatement.
    ''' </summary>
    Public Function GetDataTable(strSQL As String) As DataTable
        Dim command As IDbCommand = Config.getDBCommand()
        Dim dt As DataTable = Nothing
        Dim dr As IDataReader
        Dim drt As DataRow
        Dim v() As Object


        Try
            command.CommandText = strSQL
            ' The timeout is in seconds, so the query gets two minutes before the command fails.
            command.CommandTimeout = 120
            With command
                .Connection.Open()
                dr = .ExecuteReader
                dt = New DataTable("Table1")
                'This part of function creates columns in the table, 
                'using DataReader'ss GetSchemaTable function
                Dim sct As DataTable = dr.GetSchemaTable()
                For Each drt In sct.Rows

                    ' Each schema row describes one result column, and its DataType value is
                    ' resolved by its full type name. The DataTable column therefore takes the
                    ' type the reader returns for that column.
                    dt.Columns.Add(Trim(drt("ColumnName").ToString), System.Type.GetType(drt("DataType").ToString))
                Next

                While dr.Read
                    drt = dt.NewRow
                    ' The array is resized to the column count for every row, so GetValues fills
                    ' one value per column and ItemArray gets a matching length. Database nulls
                    ' arrive as DBNull.Value.
                    ReDim v(dt.Columns.Count - 1)
                    dr.GetValues(v)
                    drt.ItemArray = v
                    dt.Rows.Add(drt)
                End While
            End With
        Finally
            ' Closing in Finally releases the connection even when opening, executing or copying
            ' throws, and the exception still reaches the caller.
            command.Connection.Close()
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Follows the same reading pattern as GetDataTable(String) but keeps the command's own
    ''' timeout. The table is built only when the first row is read, so a query with no rows returns
    ''' Nothing rather than an empty table.
    ''' </summary>
    Public Function GetDataTableStatement(ByVal strSQL As String) As DataTable
        Dim command As IDbCommand = Config.getDBCommand()
        Dim dt As DataTable = Nothing
        Dim dr As IDataReader
        Dim drt As DataRow
        Dim v() As Object


        Try
            command.CommandText = strSQL
            With command
                .Connection.Open()

                dr = .ExecuteReader
                While dr.Read
                    If dt Is Nothing Then
                        dt = New DataTable("Table1")
                        'This part of function creates columns in the table, 
                        'using DataReader'ss GetSchemaTable function
                        Dim sct As DataTable = dr.GetSchemaTable()
                        For Each drt In sct.Rows

                            dt.Columns.Add(Trim(drt("ColumnName").ToString), System.Type.GetType(drt("DataType").ToString))
                        Next

                    End If
                    drt = dt.NewRow
                    ReDim v(dt.Columns.Count - 1)
                    dr.GetValues(v)
                    drt.ItemArray = v
                    dt.Rows.Add(drt)
                End While
                'Add balance column to DT
                If Not IsNothing(dt) Then
                    ' Once all rows are loaded, Balance holds the running sum of Amount in result
                    ' order: amounts 100, -30 and 50 give balances 100, 70 and 120. The query must
                    ' return an Amount column whose values CDbl can convert, so a null there
                    ' throws. The query's own ordering decides the order of the sum.
                    dt.Columns.Add("Balance", System.Type.GetType("System.Double"))
                    Dim dblBalance As Double = 0.0
                    For Each balanceRow As DataRow In dt.Rows
                        dblBalance = dblBalance + CDbl(balanceRow("Amount"))
                        balanceRow("Balance") = dblBalance
                    Next
                End If
            End With

        Finally
            command.Connection.Close()
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Appends one row per interval, each tagged with the given practitioner. Passing the returned
    ''' table back in lets the intervals of several practitioners collect in one table. A supplied
    ''' table must have these four columns in this order, because rows are filled by position.
    ''' </summary>
    Public Function GetDataTable(appointmentCollection As TimeIntervalCollection, PractitionerID As Integer, Optional datatable As DataTable = Nothing) As DataTable

        Dim rtn As DataTable
        If IsNothing(datatable) Then
            rtn = New DataTable
            ' This column is added without a type, which makes it a String column, so the
            ' practitioner ID is stored as text.
            rtn.Columns.Add("PractitionerID")
            rtn.Columns.Add("Start", GetType(DateTime))
            rtn.Columns.Add("End", GetType(DateTime))
            rtn.Columns.Add("Duration", GetType(TimeSpan))
        Else
            rtn = datatable
        End If

        For Each intervalitem As TimeInterval In appointmentCollection
            Dim row As DataRow = rtn.NewRow()
            row(0) = PractitionerID
            row(1) = intervalitem.Start
            row(2) = intervalitem.End
            row(3) = intervalitem.Duration
            rtn.Rows.Add(row)
        Next
        Return rtn
    End Function
    ''' <summary>
    ''' Lists the ledger payment entries recorded against one invoice, with payment type, client
    ''' name and the creating user. The inner joins drop any entry whose payment type, client or
    ''' user row is absent. The query runs through GetDataTable(String) and gets its two-minute
    ''' timeout.
    ''' </summary>
    Public Function GetInvoicePaymentsDataTable(InvoiceGUID As Guid) As DataTable
        Dim sqlstr As String = String.Format(
"SELECT GeneralLedger.GLGUID, GeneralLedger.ClientGUID, Client.FirstName + ' ' + Client.LastName AS ClientFirstLastName, GeneralLedgerPayment.AmountPaid AS GLAmount, GeneralLedger.GLTransactionDateTime, GeneralLedger.GLPaymentTypeGUID, PaymentTypes.PaymentType, GeneralLedger.GLTransactionNotes, GeneralLedger.GLEntryCreatedBy, Users.UserID, Users.UserFirstName, Users.UserLastName, GeneralLedger.GLLocationID, GeneralLedger.GLID, Client.FriendlyClientID, Client.PreferredName, GeneralLedgerPayment.GLPaymentForGLGUID FROM GeneralLedger INNER JOIN GeneralLedgerPayment ON GeneralLedger.GLGUID = GeneralLedgerPayment.GLGUID INNER JOIN PaymentTypes ON GeneralLedger.GLPaymentTypeGUID = PaymentTypes.PaymentTypeGUID INNER JOIN Client ON GeneralLedger.ClientGUID = Client.ClientGUID INNER JOIN Users ON GeneralLedger.GLEntryCreatedBy = Users.UserID WHERE (GeneralLedgerPayment.GLPaymentForGLGUID = '{0}')",
 InvoiceGUID.ToString
)
        Return Me.GetDataTable(sqlstr)
    End Function
    ''' <summary>
    ''' Returns persistent Transactions objects, not a DataTable. It runs sp_ClientTransactions with
    ''' the client GUID as the only parameter, and XPO maps each result row to an object in a new
    ''' UnitOfWork.
    ''' </summary>
    Public Function GetTransactionListByClientGUIDDataTable(lClientGUIDToBeCharged As Guid) As ICollection(Of vellaLix.Data.Transactions)
        Dim sprocSession As Session = New UnitOfWork(XpoDefault.DataLayer)
        Return sprocSession.GetObjectsFromSproc(Of vellaLix.Data.Transactions)("sp_ClientTransactions",
                                                New OperandValue() {lClientGUIDToBeCharged})

    End Function
    ''' <summary>
    ''' Uses the same read-all pattern and timeout as GetDataTable(String), but on the command from
    ''' Config.getDBReportCommand.
    ''' </summary>
    Public Function GetDataTableReport(strSQL As String) As DataTable
        Dim command As IDbCommand = Config.getDBReportCommand()
        Dim dt As DataTable = Nothing
        Dim dr As IDataReader
        Dim drt As DataRow
        Dim v() As Object


        Try
            command.CommandText = strSQL
            command.CommandTimeout = 120
            With command
                .Connection.Open()
                dr = .ExecuteReader
                dt = New DataTable("Table1")
                'This part of function creates columns in the table, 
                'using DataReader'ss GetSchemaTable function
                Dim sct As DataTable = dr.GetSchemaTable()
                For Each drt In sct.Rows

                    dt.Columns.Add(Trim(drt("ColumnName").ToString), System.Type.GetType(drt("DataType").ToString))
                Next

                While dr.Read
                    drt = dt.NewRow
                    ReDim v(dt.Columns.Count - 1)
                    dr.GetValues(v)
                    drt.ItemArray = v
                    dt.Rows.Add(drt)
                End While
            End With
        Finally
            command.Connection.Close()
        End Try

        Return dt

    End Function
    ''' <summary>
    ''' Unlike the XPCollection overload, every property of the view becomes a column. Values are
    ''' read per record through its property descriptors, and Nothing becomes DBNull.Value.
    ''' </summary>
    Public Function GetDataTable(DataView As XPDataView) As DataTable
        Dim obj As DataViewRecord
        Dim row As DataRow
        Dim col As DataColumn
        Dim p As DataViewProperty
        Dim i As Integer = 0


        Dim grid As New DataTable
        For Each p In DataView.Properties
            col = New DataColumn(p.Name, p.ValueType)
            col.AllowDBNull = True
            grid.Columns.Add(col)
            i += 1
        Next p
        For Each obj In DataView
            row = grid.NewRow
            For colIndex As Integer = 0 To i - 1
                Dim pdc As PropertyDescriptor = (DirectCast(obj, ICustomTypeDescriptor)).GetProperties()(grid.Columns(colIndex).ColumnName)
                If IsNothing(pdc.GetValue(obj)) Then
                    row(colIndex) = DBNull.Value
                Else
                    row(colIndex) = pdc.GetValue(obj)
                End If
            Next colIndex

            grid.Rows.Add(row)
        Next obj

        Return grid
    End Function
End Class
