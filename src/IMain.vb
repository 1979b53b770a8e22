' Main window contract: it supplies practice name, country code and user details, holds the
' location list, takes shared lookup data in one call, and shows a Data.Notes record as a
' notification.
Imports DevExpress.Xpo
Public Interface IMain

    ReadOnly Property PracticeName() As String
    ReadOnly Property CountryCode() As Integer
    ReadOnly Property UserID() As Integer
    ReadOnly Property UserName() As String
    Property LocationList() As DevExpress.Xpo.XPCollection(Of Data.Locations)
    ''' <summary>
    ''' Receives every lookup in one call: all locations, all and active users as XPViews, and the
    ''' consultation, history and document permission collections, so they arrive together.
    ''' </summary>
    Sub LoadPersistentRepositoryLookups(ByVal LocationListAll As DevExpress.Xpo.XPCollection(Of Data.Locations), ByVal UserListAll As DevExpress.Xpo.XPView, ByVal UserListActive As DevExpress.Xpo.XPView, ByVal ConsultationPermissionsList As DevExpress.Xpo.XPCollection(Of Data.ConsultationPermission), ByVal HistoryPermissionsList As DevExpress.Xpo.XPCollection(Of Data.HistoryPermission), ByVal DocumentPermissionsList As DevExpress.Xpo.XPCollection(Of Data.DocumentPermission))
    Sub ShowNotifier(ByVal Note As Data.Notes)
    ''' <summary>
    ''' Readable and writable, so callers can record and check whether an alert form is currently
    ''' showing.
    ''' </summary>
    Property AlertFormShowing() As Boolean
End Interface
