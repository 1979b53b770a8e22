' Stand-in for DevExpress.XtraScheduler.SchedulerControl, SchedulerOptionsBehavior and DataBindingController:
' our own plain WinForms code, not the library.
Imports System.Windows.Forms
Imports DevExpress.StandIn

Namespace DevExpress.XtraScheduler

    ''' <summary>
    ''' A scheduler control showing the appointments of its Storage (Nothing until the caller sets
    ''' one). Drawing the calendar is not modelled.
    ''' </summary>
    Public Class SchedulerControl
        Inherits Control

        Public Property Storage As SchedulerStorage

        Public ReadOnly Property OptionsBehavior As New SchedulerOptionsBehavior()
    End Class

    Public Class SchedulerOptionsBehavior
        Public Property UseAsyncMode As Boolean = True
    End Class

    ''' <summary>
    ''' Reads the rows of a data source by column name: a DataTable or DataView (its columns), an
    ''' XPCollection or other list (the items' properties). A source of Nothing has no rows.
    ''' </summary>
    Public Class DataBindingController

        Private ReadOnly _rows As IList

        Public Sub New(dataSource As Object, dataMember As String)
            If Not String.IsNullOrEmpty(dataMember) Then
                dataSource = ListBindingHelper.GetList(dataSource, dataMember)
            End If
            _rows = DataRows.GetList(dataSource)
        End Sub

        Public ReadOnly Property ItemsCount As Integer
            Get
                Return _rows.Count
            End Get
        End Property

        ''' <summary>The value of a column in a row (DBNull as stored); Nothing when the row has no such column.</summary>
        Public Function GetRowValue(columnName As String, rowIndex As Integer) As Object
            Return DataRows.ReadMember(_rows, _rows(rowIndex), columnName)
        End Function

        Public Function GetColumnNames() As List(Of String)
            Return DataRows.MemberNames(_rows)
        End Function

    End Class

End Namespace
