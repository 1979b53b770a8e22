Imports DevExpress.Xpo
Imports MessageMedia.Api
Imports System.Data.SqlClient
Imports vellaLix.Data
''' <summary>
''' Sends SMS through the MessageMedia SOAP service, tracks delivery reports, and derives the credit
''' balance from stored credit codes minus the messages already sent.
''' </summary>
Public Class SMSInfoMessageMedia : Implements ISMSInfo

#Region "Implementation of ISMS"

    Private _APIID As String

    Private _Password As String

    Private _smsFROM As String

    Private _UserInfo As String
    ''' <summary>
    ''' Replaced on every SendMsg call and passed to the service as the message uid that
    ''' QueryMsgResult matches reports against.
    ''' </summary>
    Private _MessageMediaId As Integer = 0
    Private _Username As String


#End Region


#Region "new"

    ''' <summary>
    ''' Copies only the password and username, and leaves APIID and smsFROM unset.
    ''' </summary>
    Public Sub New(SMS As ISMS)
        _Password = SMS.Password
        _Username = SMS.Username

    End Sub

    Public Sub New()

    End Sub

#End Region

#Region "Properties"

    Public Property APIID As String Implements ISMSInfo.APIID
        Get
            Return _APIID
        End Get

        Set(ByVal value As String)
            _APIID = value
        End Set

    End Property

    Public Property Password As String Implements ISMSInfo.Password
        Get
            Return _Password
        End Get

        Set(ByVal value As String)
            _Password = value
        End Set

    End Property

    Public Property smsFROM As String Implements ISMSInfo.smsFROM
        Get
            Return _smsFROM
        End Get

        Set(ByVal value As String)
            _smsFROM = value
        End Set

    End Property

    Public Property UserInfo As String Implements ISMSInfo.UserInfo
        Get
            Return _UserInfo
        End Get

        Set(ByVal value As String)
            _UserInfo = value
        End Set

    End Property

    Public Property MessageMediaId As Integer Implements ISMSInfo.MessageMediaId
        Get
            Return _MessageMediaId
        End Get
        Set(value As Integer)
            _MessageMediaId = value
        End Set
    End Property

    Public Property Username As String Implements ISMSInfo.Username
        Get
            Return _Username
        End Get
        Set(value As String)
            _Username = value
        End Set
    End Property


#End Region


#Region "Functions"

    ''' <summary>
    ''' Reads exactly the first six characters. Each character's position in the alphabet string
    ''' becomes one decimal digit, most significant first, giving a value from 0 to 999999. A
    ''' character not in the alphabet adds -1, and input shorter than six characters makes Substring
    ''' throw.
    ''' </summary>
    Private Function ConvertCharacterStringToInt(ByVal input As String) As Integer

        Dim retVal As Integer = 0
        For i As Integer = 0 To 5
            retVal = retVal * 10 + "AHCTMKXPQY".IndexOf(input.Substring(i, 1))
        Next

        Return retVal

    End Function

    ''' <summary>
    ''' Key fields sit at positions 0–5 (clinic), 7–12 (expires), 14–19 (credits) and 21–26 (user
    ''' id), so keys need at least 27 characters. If credits decodes to 200000 and the user id to
    ''' 1000, the result is 200000 − 1000 − 123456 = 75544.
    ''' </summary>
    Public Function GetCreditsFromSMSKey(ByVal serialKey As String) As Integer

        Dim UserIDString As String = serialKey.Substring(21, 6)
        Dim credits As String = serialKey.Substring(14, 6)

        Dim UserID As Integer = ConvertCharacterStringToInt(UserIDString)
        Dim credit As Integer = ConvertCharacterStringToInt(credits)

        Return credit - UserID - 123456

    End Function

    ''' <summary>
    ''' Uses the same scheme as the credit calculation but subtracts 111111 and returns the number
    ''' as a string.
    ''' </summary>
    Public Function GetClinicIdFromSMSKey(ByVal serialKey As String) As String

        Dim UserIDString As String = serialKey.Substring(21, 6)
        Dim clinicData As String = serialKey.Substring(0, 6)

        Dim UserID As Integer = ConvertCharacterStringToInt(UserIDString)
        Dim clinicId As Integer = ConvertCharacterStringToInt(clinicData)
        Return (clinicId - UserID - 111111).ToString

    End Function

    ''' <summary>
    ''' Valid when the expires field carries the same count as the credits field plus one more
    ''' 123456. With user id 1000 and credits 200000 (count 75544), expires must decode to 323456,
    ''' because 323456 − 123456 − 123456 − 1000 = 75544.
    ''' </summary>
    Public Function ValidateSMSKey(ByVal serialKey As String) As Boolean

        Dim UserIDString As String = serialKey.Substring(21, 6)
        Dim credits As String = serialKey.Substring(14, 6)
        Dim expires As String = serialKey.Substring(7, 6)

        Dim UserID As Integer = ConvertCharacterStringToInt(UserIDString)
        Dim credit As Integer = ConvertCharacterStringToInt(credits)
        Dim expire As Integer = ConvertCharacterStringToInt(expires)

        Dim credit1 As Integer = credit - UserID - 123456
        Dim credit2 As Integer = expire - 123456 - 123456 - UserID

        Return credit1 = credit2

    End Function
    ''' <summary>
    ''' function to save a new serial key as a credit code
    ''' </summary>
    ''' <param name="serialKey">full serial key 27 characters</param>
    ''' <returns>return false code already exists in list. retun true if creqdit code added</returns>
    ''' <remarks></remarks>
    Function SaveSMSCreditCode(serialKey As String) As Boolean

        Dim uow As New UnitOfWork(XpoDefault.DataLayer)

        Dim bCodeExists As Boolean = False
        ' Loads every stored code and compares only their first 27 characters with the new key, so
        ' a key shorter than 27 characters throws.
        For Each existingCode As SMSCreditCodes In New XPCollection(Of SMSCreditCodes)(uow, SMSCreditCodes.Fields.CreditCode.IsNotNull())

            If serialKey.Substring(0, 27) = existingCode.CreditCode.Substring(0, 27) Then bCodeExists = True

        Next

        If bCodeExists = True Then Return False

        Dim Credit As New SMSCreditCodes(uow)

        ' The new record is committed only when no duplicate was found.
        Credit.CreditCode = serialKey ' insert all 27 characters
        uow.CommitChanges()
        Return True

    End Function

    Function QueryBalance() As String Implements ISMSInfo.QueryBalance


        Dim TOTALSMS As String = "ERR"

        Dim uow As New UnitOfWork(XpoDefault.DataLayer)

        'Get total credits
        Dim TotalCredits As Integer = 0
        For Each Credit As SMSCreditCodes In New XPCollection(Of SMSCreditCodes)(uow, SMSCreditCodes.Fields.CreditCode.IsNotNull())

            ' Sums the credits of every stored code. For example, codes worth 500 and 300 with 120
            ' counted sends leave "680", and the result can be negative.
            TotalCredits = TotalCredits + GetCreditsFromSMSKey(Credit.CreditCode.Substring(0, 27))

        Next

        'Get Total Credits Used
        Dim TotalUsedCredits = CInt(uow.ExecuteScalar("select count(*) from contacts where smsprovider = 'MessageMedia' and smsresult <> 100"))

        TOTALSMS = (TotalCredits - TotalUsedCredits).ToString

        Return TOTALSMS

    End Function

    ''' <summary>
    ''' A balance of exactly 0 returns False, and so does any exception, such as a database error or
    ''' a balance that cannot be converted.
    ''' </summary>
    Function SufficientBalance() As Boolean Implements ISMSInfo.SufficientBalance
        Try
            If CDbl(Me.QueryBalance) > 0 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try

    End Function
    Function ShowCreditWarning(MPS As vellaLix.DallaNia.MPSettings) As Boolean

        ' When the balance is not below the threshold, the function falls through and returns the
        ' default False. It has no Try, so errors reach the caller.
        If CInt(Me.QueryBalance) < MPS.MessageMediaCreditWarningCredits Then Return True

    End Function

    Function SendMsg(message As String, mobileNumber As String, fromNumber As String, Optional replyOption As Integer = -1) As String Implements ISMSInfo.SendMsg

        ' A fresh GUID on each call gives the reference string returned on success and, through
        ' its hash, the numeric uid sent to the service.
        Dim NewGuid As Guid = Guid.NewGuid
        _UserInfo = NewGuid.ToString
        _MessageMediaId = Math.Abs(NewGuid.GetHashCode)

        ' Normalises the number. For "0412 345" with country code "61", the leading 0 is dropped,
        ' the prefix is added, and spaces are removed last, giving "61412345".
        mobileNumber = Replace(mobileNumber, "+", "")
        If mobileNumber.StartsWith("0") Then
            mobileNumber = Mid(mobileNumber, 2)
        End If

        Dim countrycode = MPLicense.Config.getDBOptionValue("CountryCode", "")

        If Not mobileNumber.StartsWith(countrycode) Then
            mobileNumber = countrycode & mobileNumber
        End If

        mobileNumber = Replace(mobileNumber, " ", "")
        mobileNumber = Replace(mobileNumber, "*", "")

        Dim _svc As MessageMedia.Api.MessageMediaSoapClient = New MessageMedia.Api.MessageMediaSoapClient(_Username, _Password)
        'Compose Message
        'Send It
        'Confirm Msg sent

        'Note- we can always confirm whether the SMS has been sent and the status by:
        ' 1 using the messageId which we will save in the Contacts object and 
        '2  the _UserInfo which we have to mark in our Contact object
        'using " _svc.CheckReports(...)


        Dim smsMsgId As MessageMedia.Api.SendMessagesResultType = _svc.SendMessage(fromNumber, mobileNumber, message, CUInt(_MessageMediaId))
        Dim errorString As String = ""

        ' Each service error is added as "code : content" on its own line. Any error makes the
        ' method return that text prefixed with "ERR ", which is how callers tell failure apart
        ' from a reference.
        If Not smsMsgId.errors Is Nothing Then

            For Each err As MessageErrorType In smsMsgId.errors

                errorString = errorString & err.code.ToString & " : " & err.content & Environment.NewLine

            Next

        End If
        If errorString = "" Then
            Return _UserInfo
        Else
            Return "ERR " & errorString
        End If

    End Function

    Function QueryMsgResult(smsMsgID As String) As String Implements ISMSInfo.QueryMsgResult

        Dim svc As MessageMedia.Api.MessageMediaSoapClient = New MessageMedia.Api.MessageMediaSoapClient(_Username, _Password)

        '"-1" any status
        '100 last 100 reports
        '2 receipt outstanding
        '1 recepipt confirmed

        Dim smsResult As String = "1"
        Dim messageMediaID As Integer = 0
        Dim uow As New UnitOfWork(XpoDefault.DataLayer)
        ' Gets the uid saved on the contact with this message id. If several contacts match, the
        ' last one wins, and if none match the uid stays 0.
        For Each contact As Contacts In New XPCollection(Of Contacts)(uow, Contacts.Fields.SMSMsgID = smsMsgID)
            messageMediaID = contact.MessageMediaId
        Next

        'check 
        Dim reportResults As CheckReportsResultType = svc.CheckReports(100)

        If Not reportResults.reports Is Nothing Then
            Dim receitsToConfirm As New List(Of UInt32)
            ' Scans up to 100 reports for the uid. Waiting, delivered and failed map to "2", "4"
            ' and "7", any other status maps to "0", and no matching report leaves "1".
            For Each reportItem As ReportType In reportResults.reports

                If reportItem.uid = CUInt(messageMediaID) Then

                    If reportItem.status = DeliveryStatusType.waiting Then
                        smsResult = "2" 'awaiting delivery
                        'confirm the report to make sure it only comes back once
                        receitsToConfirm.Add(reportItem.receiptId)
                    ElseIf reportItem.status = DeliveryStatusType.delivered Then
                        smsResult = "4" 'success
                        receitsToConfirm.Add(reportItem.receiptId)
                    ElseIf reportItem.status = DeliveryStatusType.failed Then
                        smsResult = "7" ' failed
                        receitsToConfirm.Add(reportItem.receiptId)
                    Else
                        smsResult = "0"
                    End If

                End If


            Next
            If receitsToConfirm.Count > 0 Then
                ' Confirms the matched receipts so that these reports are not returned again.
                svc.ConfirmReports(receitsToConfirm)

            End If

        End If

        Return smsResult

    End Function

    Function QuerySMSReplies() As String Implements ISMSInfo.QuerySMSReplies
        ' Always returns an empty string, because replies are not retrieved from this provider.
        Return ""
    End Function

#End Region


End Class
