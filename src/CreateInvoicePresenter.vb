Imports DevExpress.Data.Filtering

''' <summary>
''' Builds the third-party billing list and sets the preselected payer from the client record.
''' </summary>
Public Class CreateInvoicePresenter

#Region " Constructors "

    Private _view As ICreateInvoice
    Private _uow As Data.UOWBPA

    Public Sub New(ByVal view As ICreateInvoice)
        _view = view
        Init()
    End Sub

    Private Sub Init()
        '3rd party billing list
        Dim lst As DevExpress.Xpo.XPCollection(Of Data.Client) = Data.vwClientList.GetThirdPartyList(uOW)
        _view.ThirdPartyList = lst

        'Get the Client, then query if they have a 3rd party billing GUID set, if not set to Guid.Empty, 
        'otherwise set to the value stored on the client record
        'Default select is 'Same as 'Patient'

        Dim Client As Data.Client = uOW.GetObjectByKey(Of Data.Client)(_view.ClientGUID)
        ' Guid.Empty is the "Same as Patient" choice, used when the client has no third-party
        ' GUID.
        If IsDBNull(Client.ThirdPartyBillableGUID) Then
            _view.ThirdPartyBillableGUID = Guid.Empty
        Else
            _view.ThirdPartyBillableGUID = Client.ThirdPartyBillableGUID
        End If
    End Sub

    Public Property uOW() As Data.UOWBPA
        Get
            If IsNothing(_uow) Then _uow = New Data.UOWBPA(DevExpress.Xpo.XpoDefault.DataLayer)
            Return _uow
        End Get
        Set(ByVal value As Data.UOWBPA)
            _uow = value
        End Set
    End Property
#End Region

    
End Class
