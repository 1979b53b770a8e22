' Backs a form that creates and edits a third-party client record held by the view. It works in
' the unit of work behind the view's ClientList, so the new client, its phones, emails and
' address, and the lookups they link to all share one session. CreateNewThirdPartyRecord must run
' first, because every Get and Set helper reads _view.ClientRecord. UpdateClient then saves the
' record. New client IDs are drawn from MPLicense.Config until one is found that is not already in
' the database.
Imports DevExpress
Public Class ThirdPartyAdditionPresenter

    Private _dataSession As Xpo.UnitOfWork
    Public Property DataSession() As Xpo.UnitOfWork
        Get
            Return _dataSession
        End Get
        Set(ByVal value As Xpo.UnitOfWork)
            _dataSession = value
        End Set
    End Property

    Private _view As IThirdPartyAddition
    Public Sub New(ByVal view As IThirdPartyAddition)
        _view = view
        ' TryCast leaves DataSession as Nothing if the list's session is not a UnitOfWork, and
        ' every later query and new object uses this session.
        _dataSession = TryCast(_view.ClientList.Session, Xpo.UnitOfWork)
        Init()
    End Sub

    Private Sub Init()
        GetPostcodes()
        GetPaymentTypes()
    End Sub

    Private Sub GetPostcodes()
        _view.PostcodeList = New Xpo.XPCollection(Of Data.Postcode)(DataSession,
                                                                    Nothing,
                                                                    New Xpo.SortProperty(Data.Postcode.Fields.Suburb, DevExpress.Xpo.DB.SortingDirection.Ascending))

    End Sub

    Private Sub GetPaymentTypes()
        _view.PaymentTypeList = New Xpo.XPCollection(Of Data.PaymentTypes)(DataSession,
                                                                           Data.PaymentTypes.Fields.Enabled = 1,
                                                                           New Xpo.SortProperty(Data.PaymentTypes.Fields.PaymentType, DevExpress.Xpo.DB.SortingDirection.Ascending))
    End Sub

    'New Third Party
    Public Function CreateNewThirdPartyRecord() As Data.Client
        ' The new client is placed on the view first so the helpers below operate on it. The names
        ' start empty, and the entry type marks the record as a third party.
        _view.ClientRecord = New Data.Client(DataSession)
        With _view.ClientRecord
            .FirstName = ""
            .LastName = ""
            .ClientEntryTypeID = Data.ClientEntryType.ThirdParty
            .FriendlyClientID = GetNewClientID()
        End With
        Return _view.ClientRecord
    End Function

    'Get/Set Client Phone Number by phone type
    Public Function GetClientPhone(ByVal phoneType As String) As Data.Phone
        For Each p As Data.Phone In _view.ClientRecord.Phones
            ' Matching is case-insensitive after trimming the stored type name. The argument is
            ' lower-cased but not trimmed, so "Mobile" matches a stored "MOBILE " but " Mobile"
            ' does not.
            If p.PhoneType.PhoneType_.Trim.ToLower = phoneType.ToLower Then Return p
        Next
        Return Nothing
    End Function
    Public Sub SetClientPhone(ByVal phoneType As String, ByVal phoneNo As String)
        Dim phone As Data.Phone = GetClientPhone(phoneType)
        ' A missing phone is created only for a non-empty number, while an existing phone is
        ' updated even to an empty string.
        If phone Is Nothing Then
            If Not phoneNo = "" Then
                phone = New Data.Phone(DataSession)
                phone.PhoneNo = phoneNo
                phone.Client = _view.ClientRecord
                phone.PhoneType = GetPhoneType(phoneType)
                phone.Save()
                _view.ClientRecord.Phones.Add(phone)
            End If
        Else
            phone.PhoneNo = phoneNo
            phone.Save()
        End If
    End Sub

    'Get/Set client email address
    Public Function GetClientEmail() As Data.Email
        ' Returns the first email in the collection, or Nothing when there is none.
        For Each e As Data.Email In _view.ClientRecord.Emails
            Return e
        Next
        Return Nothing
    End Function
    Public Sub SetClientEmail(ByVal emailAddress As String)
        Dim email As Data.Email = GetClientEmail()
        ' Follows the same rule as phones: a new record is created only for a non-empty address,
        ' and an existing one is overwritten even with an empty string.
        If email Is Nothing Then
            If Not emailAddress = "" Then
                email = New Data.Email(DataSession)
                email.EmailAddress = emailAddress
                email.Client = _view.ClientRecord
                email.Save()
                _view.ClientRecord.Emails.Add(email)
            End If
        Else
            email.EmailAddress = emailAddress
            email.Save()
        End If
    End Sub

    'Get/Set Client Address for third parties this will always be the Home address type
    Public Function GetClientAddress(ByVal addrType As String) As Data.Address
        For Each addr As Data.Address In _view.ClientRecord.Addresses
            If addr.AddressType.AddressType_.Trim.ToLower = addrType.ToLower Then Return addr
        Next
        Return Nothing
    End Function
    Public Sub SetClientAddress(ByVal addrType As String, ByVal addr1 As String, ByVal addr2 As String, ByVal clientPostcode As Data.Postcode)
        ' The Home address is reused, or created and attached to the client. Every field is then
        ' overwritten and saved, with the type set to Home.
        Dim addr As Data.Address = GetClientAddress("Home")
        If addr Is Nothing Then
            addr = New Data.Address(DataSession)
            _view.ClientRecord.Addresses.Add(addr)
        End If
        addr.AddressLine1 = addr1
        addr.AddressLine2 = addr2
        addr.Postcode = clientPostcode
        addr.AddressType = GetAddressType("Home")
        addr.Client = _view.ClientRecord
        addr.Save()
    End Sub

    'get payment types
    Public Function GetPaymentType(ByVal payType As Guid) As Data.PaymentTypes
        Return DataSession.FindObject(Of Data.PaymentTypes)(DevExpress.Data.Filtering.CriteriaOperator.Parse("PaymentTypeGUID = ?", payType))
    End Function

    'get phone types
    Public Function GetPhoneType(ByVal pType As String) As Data.PhoneType
        ' TRIM is applied to the stored name only, so pType must be given without padding. Nothing
        ' comes back when no type matches.
        Return DataSession.FindObject(Of Data.PhoneType)(DevExpress.Data.Filtering.CriteriaOperator.Parse("TRIM(PhoneType_) = ?", pType))
    End Function

    'get postcode
    Public Function GetPostCode(ByVal pCodeGUID As Guid) As Data.Postcode
        Return DataSession.FindObject(Of Data.Postcode)(DevExpress.Data.Filtering.CriteriaOperator.Parse("PostcodeGUID = ?", pCodeGUID))
    End Function

    'get unknown postcode value
    Public Function GetUnknownPostcodeValue() As Data.Postcode
        ' Finds the postcode whose trimmed code equals "Unknown", or returns Nothing if there is
        ' none.
        Return DataSession.FindObject(Of Data.Postcode)(DevExpress.Data.Filtering.CriteriaOperator.Parse("TRIM(Postcode_) = ?", "Unknown"))
    End Function

    'get address types
    Public Function GetAddressType(ByVal aType As String) As Data.AddressType
        Return DataSession.FindObject(Of Data.AddressType)(DevExpress.Data.Filtering.CriteriaOperator.Parse("TRIM(AddressType_) = ?", aType))
    End Function

    'update client record
    Public Sub UpdateClient()
        ' This marks the client for saving without committing, so the changes reach the database
        ' only when DataSession is committed.
        DataSession.Save(_view.ClientRecord)
    End Sub

    'client ID checking
    Public Function GetNewClientID() As String

        Dim newID As String

        ' Keeps requesting the next formatted ID until ValidateClientID finds no client using it,
        ' so IDs already taken are skipped.
        Do
            newID = MPLicense.Config.GetNextFormattedClientID
        Loop Until ValidateClientID(newID)
        Return newID

    End Function

    Public Sub ResetNextClientID()
        MPLicense.Config.ResetNextClientID()
    End Sub

    Public Function ValidateClientID(ByVal ID As String) As Boolean
        'check if client ID is already in use
        Using uow As New Xpo.UnitOfWork(Xpo.XpoDefault.DataLayer)
            Dim crit As DevExpress.Data.Filtering.CriteriaOperator = DevExpress.Data.Filtering.CriteriaOperator.Parse("FriendlyClientID = ?", ID)
            Dim xpclientCol As New Xpo.XPCollection(Of Data.Client)(uow, crit)
            If xpclientCol.Count > 0 Then Return False
            Return True
        End Using
    End Function


End Class
