' Wraps an SMS provider behind ISMS. The constructor copies the credentials and provider from the
' given ISMSHelper and creates the matching ISMSInfo, which then does the sending and the balance
' and status queries. SendMessage normalises the number with GetMobileNo and sends. If the send is
' not an error or a test, AddToContactHistory saves a Contacts row and, when the appointment
' exists, an AutoReminderHistory row in one UnitOfWork. MessageBody and MessageID carry values
' from SendMessage into AddToContactHistory, so they must be set before it is called directly.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Class uSMS
    Implements ISMS

    ''' <summary>
    ''' Left as Nothing when the provider is none of the three values handled in the constructor.
    ''' </summary>
    Private SMS As ISMSInfo
    ''' <summary>
    ''' Copied from the helper once; GetMsgResult uses it to pick a parsing rule, and its name is
    ''' saved with each contact record.
    ''' </summary>
    Public SMSProvider As ApplicationEnums.SMSProvider
    ''' <summary>
    ''' Source of the credentials, the provider and the CountryID prefix that GetMobileNo adds.
    ''' </summary>
    Private mSMSHelper As ISMSHelper

    ''' <summary>
    ''' Username and Password are set before the provider object is built, so they are already
    ''' filled in when that object receives this instance.
    ''' </summary>
    Public Sub New(ByVal smsHelper As ISMSHelper)
        mSMSHelper = smsHelper
        Username = mSMSHelper.SMSUsername
        Password = mSMSHelper.SMSPassword
        SMSProvider = mSMSHelper.Provider

        Select Case SMSProvider
            Case ApplicationEnums.SMSProvider.SMSCentral
                SMS = New SMSInfoSMSCentral(Me)

            Case ApplicationEnums.SMSProvider.SMSGlobal
                SMS = New SMSInfoSMSGlobal(Me)

            Case ApplicationEnums.SMSProvider.MessageMedia
                SMS = New SMSInfoMessageMedia(Me)

        End Select
    End Sub

#Region "Properties"
    Private m_clientGUID As Guid
    Public Property ClientGUID() As Guid Implements ISMS.ClientGUID
        Get
            Return m_clientGUID
        End Get
        Set(ByVal value As Guid)
            m_clientGUID = value
        End Set
    End Property

    ''' <summary>
    ''' Set by SendMessage and saved as the contact record's MessageDetail.
    ''' </summary>
    Private _messageBody As String
    Public Property MessageBody() As String Implements ISMS.MessageBody
        Get
            Return _messageBody
        End Get
        Set(ByVal value As String)
            _messageBody = value
        End Set
    End Property

    Private _username As String
    Public Property Username() As String Implements ISMS.Username
        Get
            Return _username
        End Get
        Set(ByVal value As String)
            _username = value
        End Set
    End Property


    Private _password As String
    Public Property Password() As String Implements ISMS.Password
        Get
            Return _password
        End Get
        Set(ByVal value As String)
            _password = value
        End Set
    End Property

    Private _aPIID As String
    Public Property APIID() As String Implements ISMS.APIID
        Get
            Return _aPIID
        End Get
        Set(ByVal value As String)
            _aPIID = value
        End Set
    End Property

    Private _messageID As String
    ''' <summary>
    ''' Holds the value SendMsg returned last; AddToContactHistory saves it as SMSMsgID when the
    ''' provider reports session info.
    ''' </summary>
    Public Property MessageID() As String Implements ISMS.MessageID
        Get
            Return _messageID
        End Get
        Set(ByVal value As String)
            _messageID = value
        End Set
    End Property

    Private _sendername As String
    Public Property Sendername() As String Implements ISMS.Sendername
        Get
            Return _sendername
        End Get
        Set(ByVal value As String)
            _sendername = value
        End Set
    End Property
#End Region

#Region "Functions"

    ''' <summary>
    ''' Any exception from the provider query becomes the text "Not Available" instead of reaching
    ''' the caller.
    ''' </summary>
    Public Function GetSMSBalance() As String Implements ISMS.GetSMSBalance
        Dim CreditBalance As String

        Try
            CreditBalance = SMS.QueryBalance
        Catch
            CreditBalance = "Not Available"
        End Try

        Return CreditBalance
    End Function


    ''' <summary>
    ''' Everything is created in one UnitOfWork and saved by a single CommitChanges at the end, so
    ''' both records are saved together or not at all.
    ''' </summary>
    Public Sub AddToContactHistory(ByVal ClientGUID As Guid, ByVal AppointmentGUID As Guid, ByVal MobileNumber As String, ByVal TestMessage As Boolean) Implements ISMS.AddToContactHistory

        If TestMessage Then
            'Don't add test messages to the contact history
            Exit Sub
        End If

        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            ' If no appointment matches the Guid, appt is Nothing: both dates stay at MinValue and
            ' no AutoReminderHistory row is made.
            Dim appt As Appointments = uow.GetObjectByKey(Of Appointments)(AppointmentGUID)

            Dim ApptDate As DateTime = DateTime.MinValue
            Dim ApptTime As DateTime = DateTime.MinValue
            If IsNothing(appt) = False Then
                ApptDate = appt.AppointmentDate
                ApptTime = appt.AppointmentStartTime
            End If

            'Update record in Contact History table
            Dim C As New Contacts(uow) With {.MessageDetail = MessageBody, _
               .ContactDate = Date.Today, _
                .ContactTime = Date.Now, _
                .ContactTypes = uow.GetObjectByKey(Of ContactTypes)(3), _
               .Client = uow.GetObjectByKey(Of Client)(ClientGUID)
       }

            ' With no provider session info, SMSMsgID gets the placeholder "1"; otherwise it gets
            ' the MessageID from the last send. SMSSessionID stores UserInfo in both cases.
            If SMS.UserInfo = "" Then
                C.SMSMsgID = "1"
            Else
                C.SMSMsgID = MessageID
            End If
            C.SMSSessionID = SMS.UserInfo
            C.SMSResult = SMSResultCode.NotProcessed

            ' A Date set to Nothing is 1/1/0001, the same as DateTime.MinValue, so the reminder
            ' date is only saved when a found appointment supplied a real date.
            Dim dtEmpty As Date = Nothing
            If dtEmpty.Equals(ApptDate) = False Then
                C.ReminderAppointmentDate = ApptDate
            End If

            ' Stores the enum member's name as text, for example "SMSGlobal".
            C.SMSProvider = SMSProvider.ToString

            C.MessageMediaId = SMS.MessageMediaId

            ' Clearing the local reference does not discard the object; the UnitOfWork still
            ' tracks it and saves it at commit.
            C = Nothing

            If IsNothing(appt) = False Then
                Dim ARH As New AutoReminderHistory(uow)
                ARH.ClientGUID = ClientGUID
                ARH.AppointmentGUID = AppointmentGUID
                ARH.AppointmentStartTime = ApptTime
                ' A non-empty UserInfo must be in Guid format here, because New Guid(String)
                ' throws FormatException otherwise; an empty value uses a fixed Guid.
                If SMS.UserInfo = "" Then
                    ARH.InternalSessionID = New System.Guid("22222222-2222-2222-2222-222222222222")
                Else
                    ARH.InternalSessionID = New System.Guid(SMS.UserInfo)
                End If
                ARH.NotificationType = "S"
                ARH.SendDateTime = Date.Now
                ARH.SentTo = MobileNumber
                ARH.SMSResultCode = SMSResultCode.NotProcessed
                ARH = Nothing
            End If

            ' Saves the Contacts record and, if one was created, the AutoReminderHistory record.
            uow.CommitChanges()
        End Using
    End Sub

    ''' <summary>
    ''' Also sets ClientGUID as a side effect. It prefers the primary phone if it is a mobile type,
    ''' then any mobile, and returns the cleaned number or an empty string. Phones with no type
    ''' are skipped.
    ''' </summary>
    Public Function GetMobilePhone(ByVal _ClientGUID As Guid) As String Implements ISMS.GetMobilePhone
        Me.ClientGUID = _ClientGUID
        Dim uow As New UnitOfWork(XpoDefault.DataLayer)

        ' Loads only the phones whose Client is the one fetched by ClientGUID.
        Dim ClientPhoneList As XPCollection(Of Phone) = New XPCollection(Of Phone)(uow, _
            Phone.Fields.Client = uow.GetObjectByKey(Of Client)(Me.ClientGUID))
        ' Phone types are loaded once; each phone's type is checked against this list by Guid to
        ' read IsMobilePhoneType.
        Using phoneTypes As New XPCollection(Of PhoneType)(uow)
            For Each c As Phone In ClientPhoneList
                ' First pass: the primary phone wins at once if its type is mobile.
                If c.PrimaryPhone AndAlso Not IsNothing(c.PhoneType) Then
                    For Each pt As PhoneType In phoneTypes
                        If c.PhoneType.PhoneTypeGUID = pt.PhoneTypeGUID AndAlso pt.IsMobilePhoneType Then
                            Return GetMobileNo(c.PhoneNo)
                        End If
                    Next
                End If
            Next

            'if there's no primary phone or the primary phone is not of type 'Mobile', get any phone of type 'Mobile'
            For Each c As Phone In ClientPhoneList
                ' Second pass: returns the first mobile-typed phone in collection order, so with
                ' several mobiles and no mobile primary, the one chosen depends on load order.
                If IsNothing(c.PhoneType) Then Continue For
                For Each pt As PhoneType In phoneTypes
                    If c.PhoneType.PhoneTypeGUID = pt.PhoneTypeGUID AndAlso pt.IsMobilePhoneType Then
                        Return GetMobileNo(c.PhoneNo)
                    End If
                Next
            Next
        End Using
        ' Reached only when no phone has a mobile type.
        Return String.Empty
    End Function


    ''' <summary>
    ''' Example, assuming CountryID is "61": "0400 123-456" becomes "0400123456", then "400123456",
    ''' then "61400123456". "+61 400 123 456" becomes "61400123456" and already has the prefix. "*"
    ''' is also stripped, so entries from GetMobilePhones can be passed in.
    ''' </summary>
    Private Function GetMobileNo(ByVal MobileNo As String) As String
        'remove any spaces
        MobileNo = Replace(MobileNo, " ", "")

        'remove any *, +, -
        MobileNo = Replace(MobileNo, "*", "")
        MobileNo = Replace(MobileNo, "+", "")
        MobileNo = Replace(MobileNo, "-", "")

        'remove up to two leading 0's of the mobile no
        'so 0400 -> 400, 00400-> 400
        If MobileNo.StartsWith("0") Then
            ' Mid is 1-based, so this drops only the first character; two checks remove at most
            ' two zeros, so "000400" becomes "0400".
            MobileNo = Mid(MobileNo, 2)

        End If
        If MobileNo.StartsWith("0") Then
            MobileNo = Mid(MobileNo, 2)

        End If

        'append the required Country prefix if not already provided
        If Not MobileNo.StartsWith(mSMSHelper.CountryID) Then
            MobileNo = mSMSHelper.CountryID + MobileNo
        End If


        Return MobileNo

    End Function
    ''' <summary>
    ''' Returns every mobile-typed phone with only spaces removed; the primary one is marked with a
    ''' trailing "*", for example "0400123456*".
    ''' </summary>
    Public Function GetMobilePhones(ByVal ClientGUID As Guid) As ArrayList
        Me.ClientGUID = ClientGUID
        Dim uow As New UnitOfWork(XpoDefault.DataLayer)

        Dim ClientPhoneList As XPCollection(Of Phone) = uow.GetObjectByKey(Of Client)(ClientGUID).Phones

        Using phoneTypes As New XPCollection(Of PhoneType)(uow)

            Dim Phones As New ArrayList

            For Each p As Phone In ClientPhoneList
                If IsNothing(p.PhoneType) Then
                    Continue For
                End If
                For Each pt As PhoneType In phoneTypes
                    If p.PhoneType.PhoneTypeGUID = pt.PhoneTypeGUID AndAlso pt.IsMobilePhoneType Then
                        Dim sPhoneNo As String = p.PhoneNo
                        'remove spaces from phone number
                        sPhoneNo = Replace(sPhoneNo, " ", "")
                        'now indicate if this is the primary phone
                        If p.PrimaryPhone Then
                            sPhoneNo += "*"
                        End If

                        Phones.Add(sPhoneNo)
                    End If
                Next
            Next

            Return Phones
        End Using

    End Function

    ''' <summary>
    ''' Returns the provider's SufficientBalance result rather than checking the connection itself.
    ''' </summary>
    Public Function CheckInternet() As Boolean Implements ISMS.CheckInternet


        Return SMS.SufficientBalance

    End Function
    ''' <summary>
    ''' smsFROM and MessageBody are set before sending because AddToContactHistory reads
    ''' MessageBody. The provider's reply is returned whether or not the send failed.
    ''' </summary>
    Public Function SendMessage(ByVal Message As String, ByVal MobileNumber As String, ByVal HeaderFrom As String, ByVal ClientGUID As Guid, ByVal AppointmentGUID As Guid, Optional ByVal TestMessage As Boolean = False, Optional ByVal ReplyOption As Integer = -1) As String Implements ISMS.SendMessage
        SMS.smsFROM = HeaderFrom
        MessageBody = Message

        MobileNumber = GetMobileNo(MobileNumber)
        MessageID = SMS.SendMsg(Message, MobileNumber, HeaderFrom, ReplyOption)

        'Don't add failed or test messages to contact history
        If Not MessageID.StartsWith("ERR") AndAlso Not TestMessage Then
            AddToContactHistory(ClientGUID, AppointmentGUID, MobileNumber, TestMessage)
        End If

        Return MessageID
    End Function
    ''' <summary>
    ''' The provider's raw status is parsed per provider; CInt throws on a non-numeric reply for
    ''' SMSCentral and MessageMedia.
    ''' </summary>
    Public Function GetMsgResult(ByVal SMSMsgID As String) As SMSResultCode Implements ISMS.GetMsgResult

        ' An unlisted provider leaves the code at 0.
        Dim SMSResult As String = SMS.QueryMsgResult(SMSMsgID)
        Dim SMSResultID As Integer

        Select Case SMSProvider
            Case ApplicationEnums.SMSProvider.SMSCentral
                'Result will be numeric e.g. 20
                SMSResultID = CInt(SMSResult)

            Case ApplicationEnums.SMSProvider.SMSGlobal
                ' SMSGlobal is read from its last three characters: a reply ending "ERR" gives 0,
                ' and one ending "020" gives 20.
                If Right(SMSResult, 3) = "ERR" Then
                    SMSResultID = 0
                Else
                    SMSResultID = CInt(Right(SMSResult, 3))
                End If

            Case ApplicationEnums.SMSProvider.MessageMedia
                'Result will be numeric e.g. 1
                SMSResultID = CInt(SMSResult)

        End Select

        ' Any integer is cast, including values with no named SMSResultCode member.
        Return CType(SMSResultID, SMSResultCode)
    End Function

#End Region

End Class
