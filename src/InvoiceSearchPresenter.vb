' Looks up general-ledger transactions for one GLID with a SQL query joined to the client's names
' and hands the resulting table to the view. The constructor also supplies the view with a lookup
' table mapping transaction types to one-letter codes. On query failure the error is shown in a
' message box and an empty table is still passed to the view.
Imports DevExpress.XtraEditors

Public Class InvoiceSearchPresenter

#Region " Constructors "

    Private _view As IInvoiceSearch
    ''' <summary>
    ''' String.Format fills {0} with the GLID; both name orders are returned so the view can show
    ''' either.
    ''' </summary>
    Private strSQL As String = "SELECT    GeneralLedger.GLGUID, GeneralLedger.ClientGUID, Client.FirstName + ' ' + Client.LastName AS ClientFirstLastName, Client.LastName + ', ' + Client.FirstName AS ClientLastFirstName, GeneralLedger.GLAmount, GeneralLedger.GLID,  GeneralLedger.GLTransactionDateTime, GeneralLedger.GLTransactionTypeID " & _
                               "FROM GeneralLedger WITH (NOLOCK) INNER JOIN Client WITH (NOLOCK) ON GeneralLedger.ClientGUID = Client.ClientGUID " & _
                               "WHERE GeneralLedger.GLID = {0}"

    Public Sub New(ByVal view As IInvoiceSearch)
        _view = view
        GetTransactionTypes()
    End Sub

#End Region

    Public Sub GetTransactions(ByVal GLID As Integer)
        Dim cmd As System.Data.IDbCommand = MPLicense.Config.getDBCommand
        Dim dtbl As New DataTable

        Try
            With cmd
                .CommandType = CommandType.Text
                .CommandText = String.Format(strSQL, GLID)
                .Connection.Open()
                dtbl.Load(.ExecuteReader)

            End With
        Catch ex As Exception
            XtraMessageBox.Show(ex.Message, "GetTransactions")
        Finally
            cmd.Connection.Close()
        End Try

        _view.GeneralLedgerList = dtbl

    End Sub


    Private Sub GetTransactionTypes()
        Dim dt As New DataTable
        With dt
            .Columns.Add("ID", GetType(Integer))
            .Columns.Add("Description", GetType(String))
            .BeginLoadData()
            ' I, P and R are the display codes for Invoice, Payment and Refund; AcceptChanges
            ' leaves every row unmodified.
            Dim row As DataRow = dt.NewRow : row(0) = Data.TransactionType.Invoice : row(1) = "I" : .Rows.Add(row)
            row = dt.NewRow : row(0) = Data.TransactionType.Payment : row(1) = "P" : .Rows.Add(row)
            row = dt.NewRow : row(0) = Data.TransactionType.Refund : row(1) = "R" : .Rows.Add(row)
            .EndLoadData()
            .AcceptChanges()
        End With
        _view.TransactionTypeList = dt
    End Sub

End Class
