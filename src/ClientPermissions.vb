Imports DevExpress
Imports vellaLix.Data

''' <summary>
''' Holds the current user's access levels for one client, loaded from that user's ClientAccess row.
''' From those levels it derives whether the user may change the client's practitioner or open
''' consultation notes for an appointment.
''' </summary>
Public Class ClientPermissions


    ''' <summary>
    ''' Reads at most one ClientAccess row for the current user and this client. With no row, the
    ''' user gets view-only demographics and no access to history, consultations or documents.
    ''' Passed5001 is refreshed on every call.
    ''' </summary>
    Public Sub Load(ByVal Client As Client)
        Dim uow As New Xpo.UnitOfWork(Xpo.XpoDefault.DataLayer)
        Dim query As String = String.Format("SELECT TOP (1) ClientAccessGUID, ClientGUID, UserID, PrimaryPractitioner, ManualUpdate, Consultations, History, Demographics, Documents FROM ClientAccess WHERE UserID = {0} AND ClientGUID = '{1}'", PermissionsManager.CurrentUser.UserID.ToString, Client.ClientGUID.ToString)
        Dim lstAccess As System.Collections.Generic.ICollection(Of ClientAccessNP) = uow.GetObjectsFromQuery(Of ClientAccessNP)(query)
        ' The session is released as soon as the rows are read; only their values are used after
        ' this.
        uow.Dispose()
        Dim clientAccess As ClientAccessNP = Nothing
        ' TOP (1) caps the result, so Count = 1 means a row was found. Nothing or an empty
        ' collection falls through to the defaults.
        If Not IsNothing(lstAccess) AndAlso lstAccess.Count = 1 Then
            clientAccess = lstAccess.First
        End If
        If IsNothing(clientAccess) Then
            ' default client permissions are equivalent to actions done in the manage client access dialog
            Demographics = ClientPermissions.ClientDemographicVisibility.View
            History = ClientPermissions.ClientHistoryVisibility.None
            Consultations = ClientPermissions.ClientConsultationVisibility.None
            Documents = ClientPermissions.ClientDocumentVisibility.None
            IsPrimaryPractitioner = False
        Else
            ' set values from client access record
            Demographics = clientAccess.Demographics
            History = clientAccess.History
            Consultations = clientAccess.Consultations
            Documents = clientAccess.Documents
            IsPrimaryPractitioner = clientAccess.PrimaryPractitioner
        End If
        Passed5001 = vellaLix.Data.PermissionsManager.HasPermission(5001)
    End Sub

    ''' <summary>
    ''' The enum members count up from 0 in declaration order, so None is 0. The client searches
    ''' treat Demographics &gt; 0 as having access.
    ''' </summary>
    Public Enum ClientDemographicVisibility
        None
        View
        Edit
    End Enum

    Public Enum ClientHistoryVisibility
        None
        View
        Edit
    End Enum

    ''' <summary>
    ''' ViewOwn through ViewAllEditOwn are 1 to 5.
    ''' </summary>
    Public Enum ClientConsultationVisibility
        None
        ViewOwn
        ViewAll
        ViewEditOwn
        ViewEditAll
        ViewAllEditOwn
    End Enum

    Public Enum ClientDocumentVisibility
        None
        ViewListAdd
        ViewListOpenEditOwn
        ViewListOpenEditAll
    End Enum

    Private _Demographics As ClientDemographicVisibility
    Property Demographics() As ClientDemographicVisibility
        Get
            Return _Demographics
        End Get
        Set(ByVal Value As ClientDemographicVisibility)
            _Demographics = Value
        End Set
    End Property

    Private _History As ClientHistoryVisibility
    Property History() As ClientHistoryVisibility
        Get
            Return _History
        End Get
        Set(ByVal Value As ClientHistoryVisibility)
            _History = Value
        End Set
    End Property

    Private _Consultations As ClientConsultationVisibility
    Property Consultations() As ClientConsultationVisibility
        Get
            Return _Consultations
        End Get
        Set(ByVal Value As ClientConsultationVisibility)
            _Consultations = Value
        End Set
    End Property

    Private _Documents As ClientDocumentVisibility
    Property Documents() As ClientDocumentVisibility
        Get
            Return _Documents
        End Get
        Set(ByVal Value As ClientDocumentVisibility)
            _Documents = Value
        End Set
    End Property

    Private _Passed5001 As Boolean
    Private Property Passed5001() As Boolean
        Get
            Return _Passed5001
        End Get
        Set(ByVal Value As Boolean)
            _Passed5001 = Value
        End Set
    End Property

    Private _IsPrimaryPractitioner As Boolean
    Property IsPrimaryPractitioner() As Boolean
        Get
            Return _IsPrimaryPractitioner
        End Get
        Set(ByVal Value As Boolean)
            _IsPrimaryPractitioner = Value
        End Set
    End Property

    ''' <summary>
    ''' True when the user holds permission 5001 or is this client's primary practitioner. Or
    ''' evaluates both operands.
    ''' </summary>
    Public ReadOnly Property CanEditClientPractitioner() As Boolean
        Get
            Return Passed5001 Or IsPrimaryPractitioner        ' passed5001 is correct
        End Get
    End Property


    ''' <summary>
    ''' Decided only by the Documents level. ViewListOpenEditOwn allows it only if the current user
    ''' is the practitioner for the appointment. ViewListOpenEditAll always allows it. None and
    ''' ViewListAdd deny it.
    ''' </summary>
    Public Function CanAccessConsultationNotesForAppointment(ByVal clientGUID As Guid, ByVal apptGUID As Guid) As Boolean
        If Documents = ClientPermissions.ClientDocumentVisibility.ViewListOpenEditOwn Then
            Return PermissionsManager.IsPractitionerForAppointment(apptGUID)
        ElseIf Documents = ClientPermissions.ClientDocumentVisibility.ViewListOpenEditAll Then
            Return True
        End If
        Return False

    End Function
End Class
