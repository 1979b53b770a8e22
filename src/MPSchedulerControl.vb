' Extends the scheduler control so that appointment labels and statuses come from bound data
' sources. Assigning LabelsDataSource or StatusDataSource stores the source, rebuilds the matching
' collection in Storage from its rows and refreshes the control. The six mapped-name properties
' choose which columns supply the id, the colour and the display name. StatusColumnNameConverter
' lets the designer pick a status column from a drop-down filled from the bound source.
Imports System.ComponentModel
Imports System.Globalization
Imports DevExpress.XtraScheduler.iCalendar
Imports DevExpress.XtraScheduler

Public Class MPSchedulerControl
    Inherits SchedulerControl

    Private _statusDataSource As Object
    ''' <summary>
    ''' These defaults match the DefaultValue attributes below, so the designer serializes a mapped
    ''' name only when it differs from them.
    ''' </summary>
    Private Const defaultStatusIdMappedName As String = "Id"
    Private Const defaultStatusColorMappedName As String = "Color"
    Private Const defaultStatusDisplayNameMappedName As String = "DisplayName"

    Private _StatusIdMappedName As String
    Private _StatusColorMappedName As String
    Private _StatusDisplayNameMappedName As String

    Private _labelsDataSource As Object

    Private Const defaultLabelIdMappedName As String = "LocationID"
    Private Const defaultLabelColorMappedName As String = "LocationColour"
    Private Const defaultLabelDisplayNameMappedName As String = "Location"

    Private _LabelIdMappedName As String
    Private _LabelColorMappedName As String
    Private _LabelDisplayNameMappedName As String


    Public Sub New()
        Me.LabelIdMappedName = defaultLabelIdMappedName
        Me.LabelColorMappedName = defaultLabelColorMappedName
        Me.LabelDisplayNameMappedName = defaultLabelDisplayNameMappedName

        Me.StatusIdMappedName = defaultStatusIdMappedName
        Me.StatusColorMappedName = defaultStatusColorMappedName
        Me.StatusDisplayNameMappedName = defaultStatusDisplayNameMappedName


        Me.OptionsBehavior.UseAsyncMode = False
    End Sub

    <System.ComponentModel.Category("Data")> _
    <System.ComponentModel.AttributeProvider(GetType(IListSource))> _
  Public Property StatusDataSource() As Object
        Get
            Return (Me._statusDataSource)
        End Get
        Set(ByVal value As Object)
            ' Only this setter repopulates. Changing a mapped name later just stores it, so set
            ' the names before the data source, or call PopulateStatusStorage again.
            Me._statusDataSource = value
            Me.PopulateStatusStorage()
            Refresh()
        End Set
    End Property
    <System.ComponentModel.Category("Data")> _
  <System.ComponentModel.DefaultValue(defaultStatusIdMappedName)> _
  <System.ComponentModel.TypeConverter(GetType(StatusColumnNameConverter))> _
  Public Property StatusIdMappedName() As String
        Get
            Return (Me._StatusIdMappedName)
        End Get
        Set(ByVal value As String)
            Me._StatusIdMappedName = value
        End Set
    End Property
    <System.ComponentModel.Category("Data")> _
  <System.ComponentModel.DefaultValue(defaultStatusColorMappedName)> _
  <System.ComponentModel.TypeConverter(GetType(StatusColumnNameConverter))> _
  Public Property StatusColorMappedName() As String
        Get
            Return (Me._StatusColorMappedName)
        End Get
        Set(ByVal value As String)
            Me._StatusColorMappedName = value
        End Set
    End Property
    <System.ComponentModel.Category("Data")> _
  <System.ComponentModel.DefaultValue(defaultStatusDisplayNameMappedName)> _
  <System.ComponentModel.TypeConverter(GetType(StatusColumnNameConverter))> _
  Public Property StatusDisplayNameMappedName() As String
        Get
            Return (Me._StatusDisplayNameMappedName)
        End Get
        Set(ByVal value As String)
            Me._StatusDisplayNameMappedName = value
        End Set
    End Property
    <System.ComponentModel.Category("Data")> _
   <System.ComponentModel.AttributeProvider(GetType(IListSource))> _
  Public Property LabelsDataSource() As Object
        Get
            Return (Me._labelsDataSource)
        End Get
        Set(ByVal value As Object)
            ' As with statuses, later changes to the label mapped names take effect only on the
            ' next PopulateLabelsStorage call.
            Me._labelsDataSource = value
            Me.PopulateLabelsStorage()
            Refresh()
        End Set
    End Property
    <System.ComponentModel.Category("Data")> _
  <System.ComponentModel.DefaultValue(defaultLabelIdMappedName)> _
  <System.ComponentModel.TypeConverter(GetType(LabelColumnNameConverter))> _
  Public Property LabelIdMappedName() As String
        Get
            Return (Me._LabelIdMappedName)
        End Get
        Set(ByVal value As String)
            Me._LabelIdMappedName = value
        End Set
    End Property
    <System.ComponentModel.Category("Data")> _
  <System.ComponentModel.DefaultValue(defaultLabelColorMappedName)> _
  <System.ComponentModel.TypeConverter(GetType(LabelColumnNameConverter))> _
  Public Property LabelColorMappedName() As String
        Get
            Return (Me._LabelColorMappedName)
        End Get
        Set(ByVal value As String)
            Me._LabelColorMappedName = value
        End Set
    End Property
    <System.ComponentModel.Category("Data")> _
  <System.ComponentModel.DefaultValue(defaultLabelDisplayNameMappedName)> _
  <System.ComponentModel.TypeConverter(GetType(LabelColumnNameConverter))> _
  Public Property LabelDisplayNameMappedName() As String
        Get
            Return (Me._LabelDisplayNameMappedName)
        End Get
        Set(ByVal value As String)
            Me._LabelDisplayNameMappedName = value
        End Set
    End Property

    ''' <summary>
    ''' Replaces every label in Storage with one label per row of the labels source. Each label uses
    ''' the row's id, its display name as both name and menu caption, and its colour.
    ''' </summary>
    Public Sub PopulateLabelsStorage()
        Dim manager As DataBindingController = New DataBindingController(Me._labelsDataSource, String.Empty)
        ' With no storage attached nothing changes. The source is still kept, so calling this
        ' again after a storage is assigned fills the labels.
        If Storage IsNot Nothing Then
            Storage.Appointments.Labels.Clear()
            For i As Integer = 0 To manager.ItemsCount - 1

                Dim LabelId As Object = manager.GetRowValue(Me.LabelIdMappedName, i)
                ' Unlike the status name, the label name has no fallback, so each row needs a
                ' non-null name or ToString throws.
                Dim LabelDisplayName As String = manager.GetRowValue(Me.LabelDisplayNameMappedName, i).ToString()
                ' The colour column holds a packed ARGB integer: -65536 (0xFFFF0000) gives opaque
                ' red. Convert.ToInt32 turns a Nothing value into 0, which is fully transparent
                ' black, and it throws on DBNull.
                Dim LabelColor As Color = Color.FromArgb(Convert.ToInt32(manager.GetRowValue(Me.LabelColorMappedName, i)))

                Storage.Appointments.Labels.Add(LabelId, LabelDisplayName, LabelDisplayName, LabelColor)
            Next i
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the statuses in Storage the same way as the labels, adding each one as a Custom
    ''' status painted with a solid brush of its colour.
    ''' </summary>
    Public Sub PopulateStatusStorage()
        Dim manager As DataBindingController = New DataBindingController(Me._statusDataSource, String.Empty)
        If Storage IsNot Nothing Then
            Storage.Appointments.Statuses.Clear()

            For i As Integer = 0 To manager.ItemsCount - 1

                Dim StatusID As Object = manager.GetRowValue(Me.StatusIdMappedName, i)
                Dim StatusDisplayName As Object = manager.GetRowValue(Me.StatusDisplayNameMappedName, i)
                ' Only a Nothing value gets N/A. A DBNull name passes through and becomes an empty
                ' string through ToString.
                If StatusDisplayName Is Nothing Then
                    StatusDisplayName = "N/A"
                End If

                Dim strStatusDisplayName As String = StatusDisplayName.ToString()
                Dim StatusColor As Color = Color.FromArgb(Convert.ToInt32(manager.GetRowValue(Me.StatusColorMappedName, i)))

                Storage.Appointments.Statuses.Add(StatusID, AppointmentStatusType.Custom, strStatusDisplayName, strStatusDisplayName, New SolidBrush(StatusColor))

            Next i
        End If
    End Sub

End Class

''' <summary>
''' Type converter for the status mapped-name properties in the property grid. It offers the bound
''' source's column names plus an empty entry, and it shows that empty entry as (none).
''' </summary>
Public Class StatusColumnNameConverter
    Inherits StringConverter

    Const noneString As String = "(none)"

    Public Overrides Function GetStandardValues(ByVal context As ITypeDescriptorContext) As StandardValuesCollection
        Dim list As List(Of String) = Me.GetColumnNames(context)
        ' The empty entry lets a mapping be cleared, and ConvertTo displays it as (none).
        list.Add(String.Empty)

        Return New StandardValuesCollection(list)
    End Function

    ''' <summary>
    ''' Returning True makes the grid show a drop-down. GetStandardValuesExclusive is not
    ''' overridden, so a name that is not in the list can still be typed.
    ''' </summary>
    Public Overrides Function GetStandardValuesSupported(ByVal context As ITypeDescriptorContext) As Boolean
        Return True
    End Function

    Private Function GetColumnNames(ByVal context As ITypeDescriptorContext) As List(Of String)
        ' With no context, or when the instance is not an MPSchedulerControl or has no status
        ' source yet, the list holds only the empty entry that the caller adds.
        If context Is Nothing Then
            Return New List(Of String)()
        End If

        Dim scheduler As MPSchedulerControl = TryCast(context.Instance, MPSchedulerControl)

        If scheduler Is Nothing OrElse scheduler.StatusDataSource Is Nothing Then
            Return New List(Of String)()
        End If
        Return New DataBindingController(scheduler.StatusDataSource, String.Empty).GetColumnNames()
    End Function

    Public Overrides Function ConvertTo(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object, ByVal destinationType As Type) As Object
        Dim columnName As String = TryCast(value, String)
        If String.IsNullOrEmpty(columnName) Then
            Return noneString
        End If
        Return MyBase.ConvertTo(context, culture, value, destinationType)
    End Function

    Public Overrides Function ConvertFrom(ByVal context As ITypeDescriptorContext, ByVal culture As System.Globalization.CultureInfo, ByVal value As Object) As Object
        Dim columnName As String = TryCast(value, String)
        ' Typing (none) in any letter case, compared in the current culture, or leaving the box
        ' empty stores an empty string.
        If String.IsNullOrEmpty(columnName) OrElse String.Compare(columnName, noneString, True, CultureInfo.CurrentCulture) = 0 Then
            Return String.Empty
        End If
        Return MyBase.ConvertFrom(context, culture, value)
    End Function
End Class
