Imports System.ComponentModel
Imports System.Globalization

''' <summary>
''' Property-grid converter listing the label source's column names, with an empty entry shown as
''' "(none)" to clear a mapping. The twin of StatusColumnNameConverter (src/MPSchedulerControl.vb),
''' reading MPSchedulerControl.LabelsDataSource instead of StatusDataSource.
''' </summary>
Public Class LabelColumnNameConverter
    Inherits StringConverter

    Const noneString As String = "(none)"

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Dim list As List(Of String) = Me.GetColumnNames(context)
        list.Add(String.Empty)

        Return New StandardValuesCollection(list)
    End Function

    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Private Function GetColumnNames(ByVal context As ITypeDescriptorContext) As List(Of String)
        ' Without a context, a scheduler instance or a label source, the list is empty and only
        ' "(none)" is offered.
        If context Is Nothing Then
            Return New List(Of String)()
        End If

        Dim scheduler As MPSchedulerControl = TryCast(context.Instance, MPSchedulerControl)

        If scheduler Is Nothing OrElse scheduler.LabelsDataSource Is Nothing Then
            Return New List(Of String)()
        End If
        Return New DevExpress.XtraScheduler.DataBindingController(scheduler.LabelsDataSource, String.Empty).GetColumnNames()
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        Dim columnName As String = TryCast(value, String)
        ' Nothing or an empty name is displayed as "(none)".
        If String.IsNullOrEmpty(columnName) Then
            Return noneString
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As CultureInfo, ByVal value As Object) As Object
        Dim columnName As String = TryCast(value, String)
        ' "(none)" is matched case-insensitively and stored back as an empty string.
        If String.IsNullOrEmpty(columnName) OrElse String.Compare(columnName, noneString, True, CultureInfo.CurrentCulture) = 0 Then
            Return String.Empty
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
End Class
