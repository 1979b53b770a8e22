' Prepares what a referrer view needs: the referrer list, sorted lookup lists for titles,
' postcodes and referral sources, and a table of secure messaging providers. Init creates the unit
' of work first, since every collection is bound to it, and then fills the view. Update commits
' edits made through any of those collections in one call.
Imports vellaLix.Data

Public Class ReferrersPresenter

    Private _view As IReferrers

    Private _uOW As DevExpress.Xpo.UnitOfWork
    Public Property uOW() As DevExpress.Xpo.UnitOfWork
        Get
            Return _uOW
        End Get
        Set(ByVal value As DevExpress.Xpo.UnitOfWork)
            _uOW = value
        End Set
    End Property


    Sub New(ByVal view As IReferrers)
        Me._view = view
        Init()
    End Sub

    Private Sub Init()
        ' This is assigned before any collection is built, because each collection below is bound
        ' to this object.
        uOW = New UOWBPA(DevExpress.Xpo.XpoDefault.DataLayer)

        LoadReferrers()

        _view.TitlesList = New DevExpress.Xpo.XPCollection(Of Data.Titles)(uOW, Nothing, New DevExpress.Xpo.SortProperty("Title", DevExpress.Xpo.DB.SortingDirection.Ascending))

        _view.PostcodeList = New DevExpress.Xpo.XPCollection(Of Data.Postcode)(uOW, Nothing, New DevExpress.Xpo.SortProperty("Suburb", DevExpress.Xpo.DB.SortingDirection.Ascending))
        _view.ReferralSource = New DevExpress.Xpo.XPCollection(Of Data.ReferralSource)(uOW, Nothing, New DevExpress.Xpo.SortProperty("ReferralSource", DevExpress.Xpo.DB.SortingDirection.Ascending))

        ' The provider lookup is built from the enum itself, one row per member, so adding a
        ' member adds a row.
        Dim DT As New DataTable
        DT.Columns.Add("ID", System.Type.GetType("System.Int32"))
        DT.Columns.Add("SecureMessagingProvider", System.Type.GetType("System.String"))
        DT.Columns.Add("SecureMessagingProviderName", System.Type.GetType("System.String"))
        For Each Item As ApplicationEnums.SecureMessagingProvider In [Enum].GetValues(GetType(ApplicationEnums.SecureMessagingProvider))
            Dim DTR As DataRow = DT.NewRow
            ' The same enum value fills the numeric ID column and the SecureMessagingProvider text
            ' column, and only the third column holds a display label.
            DTR(0) = Item
            DTR(1) = Item
            ' A member not matched by a case below is left with an empty display-name column.
            Select Case Item
                Case ApplicationEnums.SecureMessagingProvider.A
                    DTR(2) = "Argus"
                Case ApplicationEnums.SecureMessagingProvider.M
                    DTR(2) = "Medical-Objects"
                Case ApplicationEnums.SecureMessagingProvider.R
                    DTR(2) = "ReferralNet"
                Case ApplicationEnums.SecureMessagingProvider.U
                    DTR(2) = "Unknown/None"
            End Select
            DT.Rows.Add(DTR)
        Next
        _view.SecureMessagingProviderList = DT
    End Sub

    ''' <summary>
    ''' This is public, so a caller can rebuild the referrer list, sorted by last name, and push the
    ''' new collection to the view. It reuses the current unit of work.
    ''' </summary>
    Sub LoadReferrers()
        ReferrersList = New DevExpress.Xpo.XPCollection(Of Data.Referrers)(uOW, Nothing, New DevExpress.Xpo.SortProperty("ReferrerLastName", DevExpress.Xpo.DB.SortingDirection.Ascending))
        _view.ReferrersList = ReferrersList
    End Sub

    Private _ReferrersList As DevExpress.Xpo.XPCollection(Of Data.Referrers)
    Public Property ReferrersList() As DevExpress.Xpo.XPCollection(Of Data.Referrers)
        Get
            Return _ReferrersList
        End Get
        Set(ByVal value As DevExpress.Xpo.XPCollection(Of Data.Referrers))
            _ReferrersList = value
        End Set
    End Property


    Public Sub Update()
        uOW.CommitChanges()
    End Sub
End Class
