Imports vellaLix.Data
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Public Class Options_PracticeInformationPresenter


    Private _view As IOptions_PracticeInformation
    Private _uOW As UnitOfWork
    Private _modelLocations As XPCollection(Of Locations)
    Private _modelPostcodes As XPCollection(Of Postcode)
    Private _modelLocationType As XPCollection(Of LocationType)

    Public Sub New(view As IOptions_PracticeInformation)
        _view = view
        Init()
    End Sub

    ''' <summary>
    ''' All three collections share the lazily created unit of work, so edits made through any of
    ''' them stay pending until ApplyChanges commits. Calling Init again replaces the collections
    ''' but keeps the same unit of work and its pending changes.
    ''' </summary>
    Public Sub Init()
        ' Only locations whose System field is 0 are loaded, sorted by name. Postcodes are loaded
        ' unfiltered and sorted by suburb.
        _modelLocations = New XPCollection(Of Locations)(UOW, Locations.Fields.System = 0, New SortProperty(Locations.Fields.Location, DevExpress.Xpo.DB.SortingDirection.Ascending))
        _modelLocationType = New XPCollection(Of LocationType)(UOW)
        _modelPostcodes = New XPCollection(Of Postcode)(UOW, Nothing, New SortProperty(Postcode.Fields.Suburb, DevExpress.Xpo.DB.SortingDirection.Ascending))
    End Sub


    ''' <summary>
    ''' Saved as a database option at once, outside the unit of work, so ApplyChanges is not needed
    ''' to keep it.
    ''' </summary>
    Public Sub Update_DivisionOfGP()
        MPLicense.Config.setDBOptionValue("DivisionOfGeneralPractice", _view.DivisionOfGeneralPractice)
    End Sub

  
    Public ReadOnly Property ModelPostcodes As DevExpress.Xpo.XPCollection(Of Postcode)
        Get
            Return _modelPostcodes
        End Get
    End Property
    Public ReadOnly Property ModelLocations As DevExpress.Xpo.XPCollection(Of Locations)
        Get
            Return _modelLocations
        End Get
    End Property
    Public ReadOnly Property ModelLocationTypes As DevExpress.Xpo.XPCollection(Of LocationType)
        Get
            Return _modelLocationType
        End Get
    End Property

    Public ReadOnly Property UOW As UnitOfWork
        Get
            If IsNothing(_uOW) Then
                _uOW = New UnitOfWork(XpoDefault.DataLayer)
            End If
            Return _uOW
        End Get
    End Property

    ''' <summary>
    ''' Returns an empty string when the option has never been set.
    ''' </summary>
    Public Function GetDivisionOfGeneralPractice() As String
        Return MPLicense.Config.getDBOptionValue("DivisionOfGeneralPractice", "")


    End Function
 

    Public Sub ApplyChanges()
        UOW.CommitChanges()
    End Sub
End Class
