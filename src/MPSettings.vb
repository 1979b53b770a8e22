' Holds one machine's application settings as properties and moves them between stored text and
' memory. LoadSettings fills the properties through the shared GetRegistryValue, which converts
' each stored string according to a type tag. SaveSettings writes them back as text through
' SetRegistryValue, and credentials pass through Decrypt on the way in and Encrypt on the way out.
' The same key constants name the entries in GetObjectData and in the serialization constructor,
' so the object can also be serialized and rebuilt. CountryCode, GSTRate and PracticeName fill
' themselves lazily from getDBOptionValue, and the two terminal ID properties read and write their
' own registry keys.
Imports System.ComponentModel
Imports System.Drawing
Imports System.IO
Imports System.Runtime.Serialization
Imports System.Windows.Forms
Imports MPLicense.Config

''' <summary>
''' Serializable together with ISerializable routes serialization through GetObjectData and the
''' (SerializationInfo, StreamingContext) constructor instead of copying fields, so those two must
''' agree on key names. Inheriting Component lets the class sit on a designer surface and be
''' disposed along with a container.
''' </summary>
<Serializable>
Public Class MPSettings
    Inherits Component
    Implements ISerializable

#Region " Component Designer generated code "

    ''' <summary>
    ''' Designer constructor. It runs the parameterless constructor first so InitializeComponent
    ''' creates the components container. It then registers this instance with the caller's
    ''' container so that disposing the container also disposes it. A Nothing container is accepted
    ''' and simply skipped.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        ' MyClass.New binds to this class's own parameterless constructor, so InitializeComponent
        ' runs before the registration below.
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            ' Adding to the container hands it disposal: when the container is disposed, it calls
            ' Dispose on this settings component.
            container.Add(Me)
        End If

    End Sub

    ''' <summary>
    ''' Releases the designer container only on explicit disposal (disposing True). Instances built
    ''' with New(Boolean) skip InitializeComponent and leave components as Nothing, so the Nothing
    ''' check is needed.
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCode()>
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        ' The Finally block makes the base Component cleanup run even when disposing the inner
        ' container throws.
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
    End Sub

#End Region

    ''' <summary>
    ''' Shared by all instances and by the shared GetRegistryValue. Once New(True) sets it, every
    ''' later load on any instance appends each requested key name to a text file on the desktop. It
    ''' stays on until another New(Boolean) call passes False.
    ''' </summary>
    Private Shared DebugMode As Boolean

    ''' <summary>
    ''' Type tags passed as the first argument of GetRegistryValue. They are compared as exact
    ''' strings in its Select Case, so a tag that matches none of them falls to Case Else, which
    ''' returns the raw stored text.
    ''' </summary>
    Const STR = "String"

    Const BOO = "Boolean"

    Const INT = "Integer"

    ''' <summary>
    ''' With COL, GetRegistryValue turns the stored text into a Color with Color.FromName. This is
    ''' the reverse of the ToKnownColor().ToString() text that SaveSettings writes.
    ''' </summary>
    Const COL = "Color"

    ''' <summary>
    ''' Key constants. Each string is the stored value name in LoadSettings and SaveSettings and the
    ''' entry name in GetObjectData and the serialization constructor. Changing the string, not just
    ''' the constant's name, hides values already stored under the old name, so LoadSettings falls
    ''' back to its defaults and older serialized data fails to deserialize.
    ''' </summary>
    Const STR_DailyDocSync = "DailyDocSync"

    ''' <summary>
    ''' The value under this key is a time of day as text, which DailyDocSyncTimeHour and
    ''' DailyDocSyncTimeMinute split on the colon.
    ''' </summary>
    Const STR_DailyDocSyncTime = "DailyDocSyncTime"

    Const STR_WebServiceEndPoint = "WebServiceEndPoint"

    Const STR_LocalDocumentFolder = "LocalDocumentFolder"

    Const STR_LocalDBName = "LocalDBName"

    Const STR_LocalSQLServer = "LocalSQLServer"

    Const STR_NetworkDBName = "NetworkDBName"

    Const STR_WorkHoursStart = "WorkHoursStart"

    Const STR_WorkHoursEnd = "WorkHoursEnd"

    Const STR_NetworkSQLServer = "NetworkSQLServer"

    ''' <summary>
    ''' The SyncU and SyncP values are kept encrypted in storage, decrypted by LoadSettings and
    ''' encrypted again by SaveSettings.
    ''' </summary>
    Const STR_SyncU = "SyncU"

    Const STR_SyncP = "SyncP"

    Const STR_SyncLog = "SyncLog"

    Const STR_ApptCheckFreq = "ApptCheckFreq"

    Const STR_Domain = "Domain"

    Const STR_UserFiles = "UserFiles"

    Const STR_UserEmailAddress = "UserEmailAddress"

    Const STR_UsePersonalClientLayout = "UsePersonalClientLayout"

    Const STR_TemplateLocation = "TemplateLocation"

    Const STR_StatusIDDefault = "StatusIDDefault"

    Const STR_SMTPServer = "SMTPServer"

    Const STR_SMSHeader = "SMSHeader"

    Const STR_SMSGlobalReplies = "SMSGlobalReplies"

    Const STR_SMSAUUsername = "SMSAUUsername"

    Const STR_SMSAUPassword = "SMSAUPassword"

    Const STR_RemoteDocumentPath = "RemoteDocumentPath"

    Const STR_ReferralNetActive = "ReferralNetActive"

    Const STR_ReferralNetID = "ReferralNetID"

    Const STR_ReferralNetPassword = "ReferralNetPassword"

    Const STR_PracticeType = "PracticeType"

    Const STR_OutlookCalendarPath = "OutlookCalendarPath"

    Const STR_NotificationSound = "NotificationSound"

    Const STR_MedicalObjectsDropFolder = "MedicalObjectsDropFolder"

    Const STR_MedicalObjectsActive = "MedicalObjectsActive"

    Const STR_IsNetworkServer = "IsNetworkServer"

    Const STR_InvoiceFile = "InvoiceFile"

    Const STR_InvoicesUseClientID = "InvoicesUseClientID"

    Const STR_InvoiceTemplateLocation = "InvoiceTemplateLocation"

    Const STR_InstallLocation = "InstallLocation"

    ''' <summary>
    ''' Parameterless constructor, used directly and by the designer constructor. It builds the
    ''' components container but loads nothing, so every property holds its type default (Nothing,
    ''' False, 0) until LoadSettings or deserialization fills it.
    ''' </summary>
    Sub New()
        MyBase.New()

        'This call is required by the Component.designer.vb Area Designer.
        'It can be modified using the area Designer.
        'Do not modify it using the code editor.
        InitializeComponent()


    End Sub

    ''' <summary>
    ''' Sets the shared DebugMode flag for the whole process. This overload does not call
    ''' InitializeComponent, so components stays Nothing, and no settings are loaded until
    ''' LoadSettings runs.
    ''' </summary>
    Sub New(ByVal Debug As Boolean)
        DebugMode = Debug
    End Sub

    ''' <summary>
    ''' Deserialization constructor that pulls each value by the key GetObjectData wrote. The typed
    ''' getters (GetString, GetBoolean, GetInt32) convert the stored object through the formatter's
    ''' converter. The result is converted again on assignment when the property type differs. A key
    ''' missing from the stream throws SerializationException, so a key added to or removed from
    ''' GetObjectData needs the same change here.
    ''' </summary>
    Public Sub New(info As SerializationInfo, ctxt As StreamingContext)
        With info

            Me.ABN = .GetString(STR_ABN)
            Me.AllowConflictingAppointments = .GetBoolean(STR_AllowConflictingAppointments)
            Me.AllowClientSearchResultInTwoRows = .GetBoolean(STR_AllowClientSearchResultInTwoRows)
            Me.AllowAppointmentChangeConfirmation = .GetBoolean(STR_AllowAppointmentChangeConfirmation)
            Me.AllowPostDatedAppointments = .GetBoolean(STR_AllowPostDatedAppointments)
            Me.AppointmentDefaultDuration = .GetInt32(STR_AppointmentDefaultDuration)
            ' GetValue with an explicit type returns an Object already of that type, and
            ' assignment unboxes it into the Integer property.
            Me.ApptCheckFreq = .GetValue(STR_ApptCheckFreq, GetType(Integer))
            Me.ArgusActive = .GetBoolean(STR_ArgusActive)
            Me.SecureMessageNotifications = .GetBoolean(STR_SecureMessageNotifications)
            Me.SecureMessagesIncomingFolder = .GetString(STR_SecureMessageIncomingFolder)
            Me.ArgusServerHostname = .GetString(STR_ArgusServerHostname)
            Me.ArgusServerPort = .GetString(STR_ArgusServerPort)
            Me.ArgusClientPassword = .GetString(STR_ArgusClientPassword)
            Me.ArgusClientUsername = .GetString(STR_ArgusClientUsername)
            Me.CalendarTimespanDefault = .GetInt32(STR_CalendarTimespanDefault)
            ' Color is a structure with no typed getter, so it is fetched as an object with
            ' GetValue and unboxed on assignment.
            Me.CancelledAppointmentColor = .GetValue(STR_CancelledAppointmentColor, GetType(System.Drawing.Color))
            Me.CheckForUpdatesOnStartup = .GetBoolean(STR_CheckForUpdatesOnStartup)
            Me.ClientNameLastFirst = .GetBoolean(STR_ClientNameLastFirst)
            Me.ClientNotesDateTimeInsertion = .GetString(STR_ClientNotesDateTimeInsertion)
            Me.ComputerSyncs = .GetBoolean(STR_ComputerSyncs)
            ' DailyDocSync is a Boolean property. GetString turns the stored Boolean into "True"
            ' or "False", and assignment converts that text back to the Boolean value.
            Me.DailyDocSync = .GetString(STR_DailyDocSync)
            Me.DailyDocSyncTime = .GetString(STR_DailyDocSyncTime)
            Me.DatabaseBackupLocation = .GetString(STR_DatabaseBackupLocation)
            Me.DefaultBodyChart = .GetString(STR_DefaultBodyChart)
            Me.DefaultFileSaveLocation = .GetString(STR_DefaultFileSaveLocation)
            Me.DefaultDateFormat = .GetString(STR_DefaultDateFormat)
            Me.DictionaryLocation = .GetString(STR_DictionaryLocation)
            Me.DisplayInvoiceWatermark = .GetBoolean(STR_DisplayInvoiceWatermark)
            Me.DisplayWorkHoursOnly = .GetBoolean(STR_DisplayWorkHoursOnly)
            Me.Domain = .GetString(STR_Domain)
            Me.DoNotPromptOnShutdown = .GetBoolean(STR_DoNotPromptOnShutdown)
            Me.EnableScannerLogging = .GetBoolean(STR_EnableScannerLogging)
            Me.FileUploadOnly = .GetBoolean(STR_FileUploadOnly)
            Me.IncludeInactiveClientsInClientList = .GetBoolean(STR_IncludeInactiveClientsInClientList)
            Me.IncludeOtherInTopN = .GetBoolean(STR_IncludeOtherInTopN)
            Me.InstallLocation = .GetString(STR_InstallLocation)
            Me.InvoiceFile = .GetString(STR_InvoiceFile)
            Me.InvoicesUseClientID = .GetBoolean(STR_InvoicesUseClientID)
            Me.InvoiceTemplateLocation = .GetString(STR_InvoiceTemplateLocation)
            Me.IsNetworkServer = .GetBoolean(STR_IsNetworkServer)
            Me.LastBackupDateTime = .GetString(STR_LastBackupDateTime)
            ' For a stored string, fetching through GetValue with the String type gives the same
            ' result as GetString.
            Me.LocalDBName = .GetValue(STR_LocalDBName, GetType(String))
            Me.LocalDBPassword = .GetString(STR_LocalDBPassword)
            Me.LocalDBUsername = .GetString(STR_LocalDBUsername)
            Me.LocalDocumentFolder = .GetValue(STR_LocalDocumentFolder, GetType(String))
            Me.LocalSQLServer = .GetValue(STR_LocalSQLServer, GetType(String))
            Me.MedicalObjectsActive = .GetBoolean(STR_MedicalObjectsActive)
            Me.MedicalObjectsDropFolder = .GetString(STR_MedicalObjectsDropFolder)
            Me.MYOBExportDateFormat = .GetString(STR_MYOBExportDateFormat)
            Me.NetworkDBName = .GetString(STR_NetworkDBName)
            Me.NetworkDBPassword = .GetString(STR_NetworkDBPassword)
            Me.NetworkDBUsername = .GetString(STR_NetworkDBUsername)
            Me.NetworkSQLServer = .GetValue(STR_NetworkSQLServer, GetType(String))
            Me.NotificationSound = .GetString(STR_NotificationSound)
            Me.OutlookCalendarPath = .GetString(STR_OutlookCalendarPath)
            ' These two Integer properties are read back as text and converted on assignment. For
            ' example, a stored 30 comes back as "30" and becomes 30 again.
            Me.OutlookSyncDaysBefore = .GetString(STR_OutlookSyncDaysBefore)
            Me.OutlookSyncDaysAfter = .GetString(STR_OutlookSyncDaysAfter)
            Me.PaymentTemplate = .GetString(STR_PaymentTemplate)
            Me.PlayNotificationSound = .GetBoolean(STR_PlayNotificationSound)
            Me.PKICertificateEmail = .GetString(STR_PKICertificateEmail)
            Me.PracticeLogoFile = .GetString(STR_PracticeLogoFile)
            Me.HolidayLocation = .GetString(STR_HolidayLocation)
            Me.HolidayFile = .GetString(STR_HolidayFile)
            ' Uses the BOO_ key, whose text ends in a space. It matches because GetObjectData
            ' writes under the same constant, and the text read is converted to the Boolean
            ' property on assignment.
            Me.ShowOutlookHolidaysInAppointmentBook = .GetString(BOO_ShowOutlookHolidaysInAppointmentBook)
            Me.PracticeHPIO = .GetString(STR_PracticeHPIO)
            Me.PracticeType = .GetInt32(STR_PracticeType)
            Me.PreferredDocType = .GetString(STR_PreferredDocType)
            Me.PreferredExcelSaveType = .GetString(STR_PreferredExcelSaveType)
            Me.PsychDietCalculations = .GetBoolean(STR_PsychDietCalculations)
            Me.ReferralNetActive = .GetBoolean(STR_ReferralNetActive)
            Me.ReferralNetID = .GetString(STR_ReferralNetID)
            Me.ReferralNetOutgoingFolder = .GetString(STR_ReferralNetOutgoingFolder)
            Me.ReferralNetPassword = .GetString(STR_ReferralNetPassword)
            Me.RemoteDocumentPath = .GetString(STR_RemoteDocumentPath)
            Me.RunStartupWizard = .GetBoolean(STR_RunStartupWizard)
            Me.ScannerName = .GetString(STR_ScannerName)
            Me.SendErrorReport = .GetBoolean(STR_SendErrorReport)
            Me.ShowAllDayAppointmentsInTimeCells = .GetBoolean(STR_ShowAllDayAppointmentsInTimeCells)
            Me.ShowAppointmentBookOnStartup = .GetBoolean(STR_ShowAppointmentBookOnStartup)
            Me.ShowApptNotesInApptBook = .GetBoolean(STR_ShowApptNotesInApptBook)
            Me.ShowAvailablePractitionersOnly = .GetBoolean(STR_ShowAvailablePractitionersOnly)
            Me.ShowBodyChart = .GetBoolean(STR_ShowBodyChart)
            Me.ShowClientDetailsOnStartup = .GetBoolean(STR_ShowClientDetailsOnStartup)
            Me.ShowClientImages = .GetBoolean(STR_ShowClientImages)
            Me.ShowClientPhonesInApptBook = .GetBoolean(STR_ShowClientPhonesInApptBook)
            Me.ShowImagesInApptBook = .GetBoolean(STR_ShowImagesInApptBook)
            Me.ShowLegendInStatsCharts = .GetBoolean(STR_ShowLegendInStatsCharts)
            Me.ShowOutstandingBalance = .GetBoolean(STR_ShowOutstandingBalance)
            Me.ShowReferralCount = .GetBoolean(STR_ShowReferralCount)
            Me.ShowTopN = .GetInt32(STR_ShowTopN)
            Me.Skin = .GetString(STR_Skin)
            Me.SMSAUPassword = .GetString(STR_SMSAUPassword)
            Me.SMSAUUsername = .GetString(STR_SMSAUUsername)
            Me.SMSBalanceThreshold = .GetInt32(STR_SMSBalanceThreshold)
            Me.SMSGlobalReplies = .GetInt32(STR_SMSGlobalReplies)
            Me.SMSHeader = .GetString(STR_SMSHeader)
            Me.SMTPServer = .GetString(STR_SMTPServer)
            Me.SMTPTimeout = .GetInt32(STR_SMTPTimeout)
            Me.SMTPPort = .GetInt32(STR_SMTPPort)
            Me.SMTPUseSSL = .GetBoolean(STR_SMTPUseSSL)
            Me.SMTPUsername = .GetString(STR_SMTPUsername)
            Me.SMTPPassword = .GetString(STR_SMTPPassword)
            Me.StatusIDDefault = .GetInt32(STR_StatusIDDefault)
            Me.SyncLog = .GetString(STR_SyncLog)
            Me.SyncP = .GetValue(STR_SyncP, GetType(String))
            Me.SyncU = .GetValue(STR_SyncU, GetType(String))
            Me.SyncTransport = .GetString(STR_SyncTransport)
            Me.TemplateLocation = .GetString(STR_TemplateLocation)
            Me.ThirdPartyInvoiceFile = .GetString(STR_ThirdPartyInvoiceFile)
            Me.TimeRulerScale = .GetInt32(STR_TimeRulerScale)
            ' TimeRulerScaleShowMinutes is Boolean. GetInt32 turns True into 1 and False into 0,
            ' and assignment turns any nonzero value back into True.
            Me.TimeRulerScaleShowMinutes = .GetInt32(STR_TimeRulerScaleShowMinutes)
            Me.UseConsultTypeColours = .GetBoolean(STR_UseConsultTypeColours)
            Me.UsePersonalClientLayout = .GetInt32(STR_UsePersonalClientLayout)
            Me.UserCurrentLocation = .GetInt32(STR_UserCurrentLocation)
            Me.UserEmailAddress = .GetString(STR_UserEmailAddress)
            Me.UserFiles = .GetString(STR_UserFiles)
            Me.VerboseLogging = .GetBoolean(STR_VerboseLogging)
            Me.WatermarkText = .GetString(STR_WatermarkText)
            Me.WebServiceEndPoint = .GetValue(STR_WebServiceEndPoint, GetType(String))
            ' WorkHoursEnd and WorkHoursStart come back as whole DateTime values, including
            ' whatever date part they carried when written.
            Me.WorkHoursEnd = .GetValue(STR_WorkHoursEnd, GetType(DateTime))
            Me.WorkHoursStart = .GetValue(STR_WorkHoursStart, GetType(DateTime))
            Me.WorkWeekIncSaturday = .GetBoolean(STR_WorkWeekIncSaturday)
            Me.WorkWeekIncSunday = .GetBoolean(STR_WorkWeekIncSunday)
            ' ClientSearchPreference is an Integer property fetched with GetInt16. A stored value
            ' outside -32768 to 32767 makes the converter throw OverflowException, and the whole
            ' deserialization fails.
            Me.ClientSearchPreference = .GetInt16(STR_ClientSearchPreference)
            Me.HIServiceCertificateThumbprint = .GetString(STR_HIServiceCertificateThumbprint)
            Me.MyHealthRecordServiceCertificateThumbprint = .GetString(STR_MyHealthRecordServiceCertificateThumbprint)
            Me.MedicareCertificateThumbprint = .GetString(STR_MedicareCertificateThumbPrint)
            ' HealthLinkActive is Boolean. GetString yields "True" or "False", and assignment
            ' converts it back.
            Me.HealthLinkActive = .GetString(STR_HealthLinkActive)
            Me.MedicalObjectsNameSpaceID = .GetString(STR_MedicalObjectsNameSpaceID)
            Me.MedicalObjectsUniversalID = .GetString(STR_MedicalObjectsUniversalID)
            Me.MedicalObjectsCertificateThumbprint = .GetString(STR_MedicalObjectsCertificateThumbPrint)
            Me.CapricornServerAddress = .GetString(STR_CapricornServerAddress)
            Me.CapricornHTTPPort = .GetString(STR_CapricornHTTPPort)
            Me.ClaimingAPIVersion = .GetString(STR_ClaimingAPIVersion)
            Me.BodyChartFolder = .GetString(STR_BodyChartFolder)
            Me.SMSProvider = .GetString(STR_SMSProvider)
            Me.SMSCentralPassword = .GetString(STR_SMSCentralPassword)
            Me.SMSCentralUsername = .GetString(STR_SMSCentralUsername)
            Me.ReferralNetCertificateThumbprint = .GetString(STR_ReferralNetCertificateThumbprint)
            Me.DisableAllReplies = .GetBoolean(STR_DisableAllReplies)
            Me.OnlineAppointmentSyncPeriod = .GetInt32(STR_OnlineAppointmentSyncPeriod)
            Me.OnlineBookingDatabase = .GetString(STR_OnlineBookingDatabase)
            Me.OnlineBookingPassword = .GetString(STR_OnlineBookingPassword)
            Me.OnlineBookingServer = .GetString(STR_OnlineBookingServer)
            Me.OnlineBookingUserName = .GetString(STR_OnlineBookingUserName)
            Me.OnlinePractitionerScheduleUpdate = .GetInt32(STR_OnlinePractitionerScheduleUpdate)
            Me.MYOBUsername = .GetString(STR_MYOBUsername)
            Me.MYOBPassword = .GetString(STR_MYOBPassword)
            Me.MYOBFileID = .GetString(STR_MYOBFileID)
            Me.MYOBFileName = .GetString(STR_MYOBFileName)
            Me.MYOBUri = .GetString(STR_MYOBUri)
            Me.MYOBCloud = .GetBoolean(STR_MYOBCloud)
            Me.ShowDeletedVoidedTransactions = .GetBoolean(STR_ShowDeletedVoidedTransactions)
            Me.StatementTemplate = .GetString(STR_StatementTemplate)
            Me.StatementLocationID = .GetInt32(STR_StatementLocationID)
            Me.TyroSiteReference = .GetString(STR_TyroSiteReference)
            Me.ShowCalendarButtons = .GetBoolean(STR_ShowCalendarButtons)
            Me.ShowCalendarNavigationTabs = .GetBoolean(STR_ShowCalendarNavigationTabs)
            Me.FTPSiteAddress = .GetString(STR_FTPSiteAddress)
            Me.FTPUsername = .GetString(STR_FTPUsername)
            Me.FTPPassword = .GetString(STR_FTPPassword)
            Me.LowGraphicsMode = .GetBoolean(STR_LowGraphicsMode)
            Me.MessageMediaUsername = .GetString(STR_MessageMediaUsername)
            Me.MessageMediaCheckReplies = .GetBoolean(STR_MessageMediaCheckReplies)
            Me.MessageMediaCreditWarning = .GetBoolean(STR_MessageMediaCreditWarning)
            Me.MessageMediaCreditWarningCredits = .GetInt32(STR_MessageMediaCreditWarningCredits)
            Me.MessageMediaAppointmentBookCreditWarning = .GetBoolean(STR_MessageMediaAppointmentBookCreditWarning)
            ' Properties that this constructor does not read, such as APDLogo and
            ' IncludeEmailInErrorReports, keep their type defaults in a deserialized copy.
            ' CountryCode, GSTRate and PracticeName load lazily on first read.
            Me.QuoteTemplate = .GetString(STR_QuoteTemplate)
        End With
    End Sub
    ''' <summary>
    ''' Each Description attribute supplies the help text a PropertyGrid shows for that setting. The
    ''' attributes have no effect on loading, saving or serialization.
    ''' </summary>
    <Description("Business ABN.")>
    Public Property ABN As String
    <Description("Allow multiple Appointments or overlapping Appointments to be added to a calendar.")>
    Public Property AllowConflictingAppointments As Boolean
    <Description("Allow a Confirmation Dialog Window to be shown whenever an appointment is changed from the Appointment Book View.")>
    Public Property AllowClientSearchResultInTwoRows As Boolean
    <Description("Allows results in the Client Search window to be displayed in 2 rows. This prevents some columns from being hidden at the right-most area of the results view.")>
    Public Property AllowAppointmentChangeConfirmation As Boolean
    <Description("Allow Appointments to be added or edited that occured prior to the current date and time.")>
    Public Property AllowPostDatedAppointments As Boolean
    <Description("Display the Accredited Practising Dietitian logo on the Invoice Template")>
    Public Property APDLogo As Boolean
    ''' <summary>
    ''' LoadSettings falls back to 30 when no AppointmentDefaultDuration is stored.
    ''' </summary>
    <Description("Default duration for newly created appointments. This is used if no Duration has been specified in Products and Services.")>
    Public Property AppointmentDefaultDuration As Integer
    ''' <summary>
    ''' LoadSettings falls back to 30 when no ApptCheckFreq is stored.
    ''' </summary>
    <Description("Network version - vellaLix will check the Server database for new appointments every ""x"" seconds.")>
    Public Property ApptCheckFreq As Integer
    <Description("Argus integration is Active - allows users to select to send messages from the Letter Editor via Argus")>
    Public Property ArgusActive As Boolean
    <Description("Show notification message when a new Incoming document is detected")>
    Public Property SecureMessageNotifications As Boolean
    <Description("Where Incoming documents are picked up")>
    Public Property SecureMessagesIncomingFolder As String
    <Description("The Computer Name that hosts the Argus Database (default:localhost)")>
    Public Property ArgusServerHostname As String
    <Description("The Network port on the Argus Host (default:60000)")>
    Public Property ArgusServerPort As String
    <Description("The Password used to access the Argus Client")>
    Public Property ArgusClientPassword As String
    <Description("The Username used to access the Argus Client")>
    Public Property ArgusClientUsername As String
    ''' <summary>
    ''' The LoadSettings default is the string "1", which becomes the Integer 1 on assignment.
    ''' </summary>
    <Description("Day = 0, Week=1, Work Week=3, Month=2 Calendar Views.")>
    Public Property CalendarTimespanDefault As Integer
    ''' <summary>
    ''' Stored as a known colour name, with Color.Red as the LoadSettings default.
    ''' </summary>
    <Description("The Colour used to define Cancelled Appointments in the Calendar")>
    Public Property CancelledAppointmentColor As Color
    <Description("Check the vellaLix website for any updates when the program starts - If an update is found a notification message is shown in the system tray")>
    Public Property CheckForUpdatesOnStartup As Boolean
    <Description("Show the Clients in 'Last Name', 'First Name' order")>
    Public Property ClientNameLastFirst As Boolean
    <Description("Right click in any Consultation text box and this string will be entered. the '{0}' will be replaced with the Current Date and Time")>
    Public Property ClientNotesDateTimeInsertion As String
    ''' <summary>
    ''' ComputerSyncs defaults to False in LoadSettings.
    ''' </summary>
    <Description("This Computer Syncs with a Server - this can be a vellaLix Live server or any other Remote computer that acts as a Server for the Practice Note - Sync Transport and the appropriate Network Database connection options must also be set")>
    Public Property ComputerSyncs As Boolean

    ''' <summary>
    ''' Backing field for CountryCode. The value 0 doubles as "not yet loaded", so the getter cannot
    ''' cache a real value of 0.
    ''' </summary>
    Private _countryCode As Integer
    ''' <summary>
    ''' The first read while the field is 0 calls getDBOptionValue with the CountryCode key and "61"
    ''' as the fallback, then converts and caches the result. Example: a fresh instance with no
    ''' stored option reads 61, and later reads return the cached 61 without another lookup. Setting
    ''' 0 clears the cache, so the next read looks the value up again. SaveSettings and
    ''' GetObjectData do not write this property.
    ''' </summary>
    <Description("Country Code - 2 digit ISO code")>
    Public Property CountryCode As Integer
        Get
            If _countryCode = 0 Then
                ' The result is converted to Integer on assignment. If getDBOptionValue returns
                ' non-numeric text, this line throws on every read because the field stays 0.
                _countryCode = getDBOptionValue(STR_CountryCode, "61")
            End If
            Return _countryCode
        End Get
        Set(value As Integer)
            _countryCode = value
        End Set
    End Property
    ''' <summary>
    ''' DailyDocSync defaults to True in LoadSettings.
    ''' </summary>
    <Description("Network Version Only - a full check of all documents will be carried out between the Client and Server at the designated time.")>
    Public Property DailyDocSync As Boolean
    ''' <summary>
    ''' SaveSettings normalises this text to 24-hour "HH:mm", and LoadSettings defaults it to
    ''' "14:10".
    ''' </summary>
    <Description("Network Version Only - a full check of all documents will be carried out between the Client and Server at the selected time, and any missing documents will be synchronised.")>
    Public Property DailyDocSyncTime As String
    <Description("Database Backup Location - Network or Local location for database and document backups.")>
    Public Property DatabaseBackupLocation As String
    <Description("Body Chart Image to be loaded in the editor for each new consultation.")>
    Public Property DefaultBodyChart As String
    <Description("By default files are saved from the letter editor to this selected location")>
    Public Property DefaultFileSaveLocation As String
    <Description("By default, this date format will be used when merging letters")>
    Public Property DefaultDateFormat As String
    <Description("Dictionary File Location - can be a Local or Network location.  All users must have read/write access to the location")>
    Public Property DictionaryLocation As String
    <Description("Show the Watermark Text on the Invoice background")>
    Public Property DisplayInvoiceWatermark As Boolean
    <Description("Display the selected work hours and not the full 24hr day in the Appointment Book")>
    Public Property DisplayWorkHoursOnly As Boolean
    <Description("Network Domain for MPLive customers - Default - VELLALIXLIVE")>
    Public Property Domain As String
    <Description("Don't prompt the user to backup when shutting down")>
    Public Property DoNotPromptOnShutdown As Boolean
    <Description("Log all scanner events - Default - False")>
    Public Property EnableScannerLogging As Boolean
    ''' <summary>
    ''' FileUploadOnly defaults to True in LoadSettings.
    ''' </summary>
    <Description("Upload new documents to the server when created. Default - True. If 'False' all documents from the Server will be synchronised down to the client.")>
    Public Property FileUploadOnly As Boolean

    ''' <summary>
    ''' Backing field for GSTRate. The value 0 means not yet loaded.
    ''' </summary>
    Private _gSTRate As Double
    ''' <summary>
    ''' The rate loads lazily from getDBOptionValue with "10" as the fallback, so a fresh instance
    ''' with nothing stored reads 10.0. A Double is a value type, so IsNothing on it is False and
    ''' the comparison with 0 is what triggers the lookup. Setting the rate to 0 makes the next read
    ''' fetch it again. SaveSettings and GetObjectData do not write this property.
    ''' </summary>
    <Description("GST Rate to be applied to designated Products and Services")>
    Public Property GSTRate As Double
        Get
            If IsNothing(_gSTRate) OrElse _gSTRate.Equals(0) Then _gSTRate = getDBOptionValue(STR_GSTRate, "10")
            Return _gSTRate
        End Get
        Set(value As Double)
            _gSTRate = value
        End Set
    End Property
    <Description("Include the Users email address in any Error Reports sent to vellaLix")>
    Public Property IncludeEmailInErrorReports As Boolean
    <Description("Show Inactive/deceased clients in the Client dropdown lists")>
    Public Property IncludeInactiveClientsInClientList As Boolean
    <Description("Include 'other' values in any Analysis Chart. eg. show Top 4 values, then group all 'Others' together")>
    Public Property IncludeOtherInTopN As Boolean
    <Description("The location where vellaLix.exe resides for this installation")>
    Public Property InstallLocation As String
    <Description("The default Invoice Template")>
    Public Property InvoiceFile As String
    <Description("Use the ClientID in the Invoice Item list instead of the Client Name")>
    Public Property InvoicesUseClientID As Boolean
    <Description("The location of the Invoice Templates")>
    Public Property InvoiceTemplateLocation As String
    <Description("This computer is the vellaLix Network Server for the Practice")>
    Public Property IsNetworkServer As Boolean
    <Description("Date and Time that the system on this computer was last backed up.")>
    Public Property LastBackupDateTime As String
    <Description("SQL Database Name for the database on this computer:  Default - vellaLix")>
    Public Property LocalDBName As String
    ''' <summary>
    ''' Stored encrypted. When nothing is stored, LoadSettings substitutes a fixed default password,
    ''' which SaveSettings then encrypts and stores on the next save.
    ''' </summary>
    <Description("SQL Database Password for the database on this computer")>
    Public Property LocalDBPassword As String
    <Description("SQL Database Username for the database on this computer")>
    Public Property LocalDBUsername As String
    <Description("Location where Documents are saved on this Computer")>
    Public Property LocalDocumentFolder As String
    <Description("The SQL Server Instance name for the Database Server on this computer. Default .\MP")>
    Public Property LocalSQLServer As String
    <Description("Medical Objects integration is active")>
    Public Property MedicalObjectsActive As Boolean
    <Description("The folder where documents are dropped for sending via Medical Objects")>
    Public Property MedicalObjectsDropFolder As String
    <Description("SQL Database Name for the database on the Network Server:  Default - vellaLix")>
    Public Property NetworkDBName As String
    ''' <summary>
    ''' Follows the same rules as LocalDBPassword: encrypted at rest, with a fixed default when
    ''' nothing is stored.
    ''' </summary>
    <Description("SQL Database Password for the database on the Network Server")>
    Public Property NetworkDBPassword As String
    <Description("SQL Database Username for the database on the Network Server")>
    Public Property NetworkDBUsername As String
    <Description("The SQL Server Instance name for the Database Server on the Network Server computer. Default <SERVERNAME>\MP (replace <SERVERNAME> with your servers name or IP Address)")>
    Public Property NetworkSQLServer As String
    <Description("The notification sound played when a popup message is delivered")>
    Public Property NotificationSound As String
    <Description("The Outlook Calendar that is exported to outlook when the Export button is pressed")>
    Public Property OutlookCalendarPath As String
    ''' <summary>
    ''' LoadSettings defaults OutlookSyncDaysBefore to 7 and OutlookSyncDaysAfter to 30.
    ''' </summary>
    <Description("Number of days in the past to retrieve when exporting to Outlook")>
    Public Property OutlookSyncDaysBefore As Integer
    <Description("Number of days in the future to retrieve when exporting to Outlook")>
    Public Property OutlookSyncDaysAfter As Integer
    <Description("Default Payment Template file")>
    Public Property PaymentTemplate As String
    <Description("Email address used to verify the PKI Certificate for Medicare/Secure Messaging")>
    Public Property PKICertificateEmail As String
    <Description("Play the Notification Sound when a popup is shown")>
    Public Property PlayNotificationSound As Boolean
    <Description("The full file path to the Practice Logo used if merging it into an Invoice Template")>
    Public Property PracticeLogoFile As String

    ''' <summary>
    ''' Backing field for PracticeName. Nothing or an empty string means not yet loaded.
    ''' </summary>
    Private _practiceName As String
    ''' <summary>
    ''' The first read calls getDBOptionValue with "Not Set" as the fallback. That fallback is
    ''' non-empty, so the result is cached even when no option is stored. Setting Nothing or ""
    ''' makes the next read look the value up again. SaveSettings and GetObjectData do not write
    ''' this property.
    ''' </summary>
    <Description("The Practice Name - used when merging Invoice Templates, Letters, Reminders")>
    Public Property PracticeName As String
        Get
            If String.IsNullOrEmpty(_practiceName) Then _practiceName = getDBOptionValue(STR_PracticeName, "Not Set")
            Return _practiceName
        End Get
        Set(value As String)
            _practiceName = value
        End Set
    End Property
    <Description("Holiday Location - used to filter locations on holidays imported from Outlook")>
    Public Property HolidayLocation As String
    <Description("Holiday File Path - used to locate the path/file of Ourlook's holiday data")>
    Public Property HolidayFile As String
    ''' <summary>
    ''' Stored under the BOO_ key, whose name ends in a space.
    ''' </summary>
    <Description("Show Outlook Holidays - If true, vellaLix will display the holidays from Outlook")>
    Public Property ShowOutlookHolidaysInAppointmentBook As Boolean
    <Description("The Health Provider Identifier for the practice (HPI-O) - required for HI and PCEHR service integration")>
    Public Property PracticeHPIO As String
    ''' <summary>
    ''' LoadSettings reads this with the STR tag and converts the text to Integer on assignment,
    ''' defaulting to "5".
    ''' </summary>
    <Description("Numeric Practice Type 1 Dietitian 2 Diabetes 3 Exercise 4 Physiotherapist 5 Psychologist 6 Cosmetic 7 Massage 8 Speech 9 Chiro 10 Other 11 Oral Surgeon12 Psychologist - ATAPS")>
    Public Property PracticeType As Integer
    <Description("Preferred Document Type used when saving a document to the Client Record or file system")>
    Public Property PreferredDocType As String
    <Description("Preferred Excel Format Type used when saving an Excel document to the Client Record or file system")>
    Public Property PreferredExcelSaveType As String
    <Description("Dietary Calculations like BMI are included in the Psychologist layout")>
    Public Property PsychDietCalculations As Boolean
    <Description("ReferralNet integration is Active - allows users to select to send messages from the Letter Editor via ReferralNet")>
    Public Property ReferralNetActive As Boolean
    <Description("The ReferralNet ID used to send messages - excluding the 'urnrefnet:' at the start")>
    Public Property ReferralNetID As String
    <Description("The ReferralNet password used to access the ReferralNet network")>
    Public Property ReferralNetPassword As String
    <Description("The location where ReferralNet documents are saved prior to being sent")>
    Public Property ReferralNetOutgoingFolder As String
    <Description("The full path to the Network Document location eg: \\server\share\vellaLixDocuments")>
    Public Property RemoteDocumentPath As String
    <Description("Show the startup wizard intro when starting the program")>
    Public Property RunStartupWizard As Boolean
    <Description("Selected Scanner used when adding documents to a Client File")>
    Public Property ScannerName As String
    <Description("Send an Error Report to vellaLix HQ if an error occurs. Default = True")>
    Public Property SendErrorReport As Boolean
    <Description("Show any All Day appointments in the Time Cells (instead of the Day Header). Default = False")>
    Public Property ShowAllDayAppointmentsInTimeCells As Boolean
    <Description("Load the Appointment Book when starting the program. Default = True")>
    Public Property ShowAppointmentBookOnStartup As Boolean
    <Description("Show the Notes entered in the Appointment Details, in the Appointment Book screen")>
    Public Property ShowApptNotesInApptBook As Boolean
    <Description("Filters the Practitioners shown in the Appointment book based on the availability of each Practitioner on the selected day.  Only works in 'Day View'")>
    Public Property ShowAvailablePractitionersOnly As Boolean
    <Description("Hide or show the Body Chart tab in Client Details")>
    Public Property ShowBodyChart As Boolean
    <Description("Load the Client Details screen when starting the program. Default = False")>
    Public Property ShowClientDetailsOnStartup As Boolean
    <Description("Show the Clients picture (if available) in both the Client Details screen and the Tooltip when hovering over an Appointment.")>
    Public Property ShowClientImages As Boolean
    <Description("Retrieve and load the Client Phone Numbers into the Appointment Book.")>
    Public Property ShowClientPhonesInApptBook As Boolean
    <Description("Display icons that designate what reminders are required/sent, whether the CLient has arrived etc.")>
    Public Property ShowImagesInApptBook As Boolean
    <Description("Display the Chart legend in the Client Analysis charts.")>
    Public Property ShowLegendInStatsCharts As Boolean
    <Description("Shows the Outstanding Balance in the Appointment Details (will slow load time)")>
    Public Property ShowOutstandingBalance As Boolean
    <Description("Shows the Referrals used/available eg 1/6 (will slow load time)")>
    Public Property ShowReferralCount As Boolean
    ''' <summary>
    ''' LoadSettings defaults ShowTopN to 1.
    ''' </summary>
    <Description("")>
    Public Property ShowTopN As Integer
    <Description("Visual skin (colour) of the application")>
    Public Property Skin As String
    <Description("SMSGlobal Password")>
    Public Property SMSAUPassword As String
    <Description("SMSGlobal Username")>
    Public Property SMSAUUsername As String
    ''' <summary>
    ''' LoadSettings defaults SMSBalanceThreshold to 10.
    ''' </summary>
    <Description("Threshold where the SMS Balance shown on the Main screen will turn from green to red.")>
    Public Property SMSBalanceThreshold As Integer
    ''' <summary>
    ''' LoadSettings defaults SMSGlobalReplies to 0.
    ''' </summary>
    <Description("Allow replies to SMS Messages - 0 = No replies, 1 = Reply to registered email address, 2 = Reply to designated number.")>
    Public Property SMSGlobalReplies As Integer
    <Description("Header or Reply number to be shown to Client when SMS message is received.")>
    Public Property SMSHeader As String
    ''' <summary>
    ''' LoadSettings falls back to 15 when no timeout is stored.
    ''' </summary>
    <Description("Timeout value when sending email (seconds). Default = 10")>
    Public Property SMTPTimeout As Integer
    ''' <summary>
    ''' LoadSettings falls back to 25, the standard SMTP port.
    ''' </summary>
    <Description("SMTP Port to be used when sending email.  Default = 25 Note that some ISPs block port 25 eg Bigpond.")>
    Public Property SMTPPort As Integer
    <Description("Use Secure Sockets Layer - Default = False.  Is required if sending out via Google.")>
    Public Property SMTPUseSSL As Boolean
    <Description("Username to be used if the SMTP service requires authentication. Default = '' ")>
    Public Property SMTPUsername As String
    <Description("Password to be used if the SMTP service requires authentication. Default = '' ")>
    Public Property SMTPPassword As String
    <Description("The SMTP server to be used to send reminders.")>
    Public Property SMTPServer As String
    ''' <summary>
    ''' LoadSettings falls back to 2 when nothing is stored.
    ''' </summary>
    <Description("Default Appointment Status for new Appointments.")>
    Public Property StatusIDDefault As Integer
    ''' <summary>
    ''' LoadSettings creates this folder if it is missing. If that fails, it switches SyncLog to a
    ''' folder under the user's application data, and that path is what SaveSettings stores next.
    ''' </summary>
    <Description("Path the folder where the sync logs are stored")>
    Public Property SyncLog As String
    <Description("MPLive Web Sync only - Network Password")>
    Public Property SyncP As String
    <Description("MPLive Web Sync only - Network Username")>
    Public Property SyncU As String
    <Description("Sync via LAN (internally or Hamachi), or WEB (http or vellaLix Live")>
    Public Property SyncTransport As String
    <Description("Folder where letter templates are kept.")>
    Public Property TemplateLocation As String
    <Description("Invoice Template for Third Party billers - Full path to file.")>
    Public Property ThirdPartyInvoiceFile As String
    ''' <summary>
    ''' LoadSettings reads this as text and converts it to Decimal on assignment, with 15 as the
    ''' default.
    ''' </summary>
    <Description("The divisions between the hours on the Time Ruler")>
    Public Property TimeRulerScale As Decimal
    <Description("Show the minutes (numerals) in the Time Ruler")>
    Public Property TimeRulerScaleShowMinutes As Boolean
    <Description("Use the colours defined in Products and Services to highlight the different Consultation 'Types'")>
    Public Property UseConsultTypeColours As Boolean
    ''' <summary>
    ''' LoadSettings defaults UsePersonalClientLayout to 1.
    ''' </summary>
    <Description("Use a personal layout (clientdetailslayout.xml) or the Practice layout stored in the Network Documents folder (PracticeClientDetailsLayout.xml) and cached in the Users folder (tmpPracticeLayout.xml)")>
    Public Property UsePersonalClientLayout As Integer
    <Description("The number of the Location the User has selected on the Main screen - used when creating new appointments and in Secure Messaging to define the Location the message is being sent from, and also in Invoicing.")>
    Public Property UserCurrentLocation As Integer
    <Description("The SMTP reply email address.")>
    Public Property UserEmailAddress As String
    <Description("The default location where the User Files are kept. This is usually the vellaLix folder in Public\Shared Documents and is where the numbered user folders are found.")>
    Public Property UserFiles As String
    <Description("Sync Process - Verbose Logging = True will emit a large qty of information.")>
    Public Property VerboseLogging As Boolean
    <Description("The Invoice Watermark Text - ignored if DisplayInvoiceWatermark is False.")>
    Public Property WatermarkText As String
    <Description("Sync Process - WEB Transport - location of the Web Service.")>
    Public Property WebServiceEndPoint As String
    ''' <summary>
    ''' LoadSettings converts the "18:00" and "08:00" text defaults to DateTime on assignment.
    ''' SaveSettings writes the values back with CStr.
    ''' </summary>
    <Description("Default work hours end - used when 'Display Work Hours Only' is selected in the Appointment Book")>
    Public Property WorkHoursEnd As DateTime
    <Description("Default work hours start - used when 'Display Work Hours Only' is selected in the Appointment Book")>
    Public Property WorkHoursStart As DateTime
    <Description("When True, the Work Week View in the Appointment Book will include Sunday")>
    Public Property WorkWeekIncSunday As Boolean
    <Description("When True, the Work Week View in the Appointment Book will include Saturday")>
    Public Property WorkWeekIncSaturday As Boolean
    ''' <summary>
    ''' LoadSettings defaults ClientSearchPreference to 0. Serialization reads it back with
    ''' GetInt16.
    ''' </summary>
    <Description("The default column field to apply filter when searching for a client record in the Client Search form. (Last Name, First Name, Phone)")>
    Public Property ClientSearchPreference As Integer
    <Description("The default format applied to dates in MYOB export files")>
    Public Property MYOBExportDateFormat As String
    <Description("The installed certificate thumbprint for the HI Service")>
    Public Property HIServiceCertificateThumbprint As String
    <Description("The installed certificate thumbprint for the PCEHR Service")>
    Public Property MyHealthRecordServiceCertificateThumbprint As String
    <Description("The installed certificate thumbprint for the claiming.com Medicare Online Service")>
    Public Property MedicareCertificateThumbprint As String
    <Description("The installed certificate thumbprint for Medical Objects Secure Messaging")>
    Public Property MedicalObjectsCertificateThumbprint As String
    <Description("Health Link integration is active")>
    Public Property HealthLinkActive As Boolean
    <Description("MO NameSpaceID is found in the Capricorn Configuration Editor > Practice Identifiers")>
    Public Property MedicalObjectsNameSpaceID As String
    <Description("MO UniversalID is found in the Capricorn Configuration Editor > Practice Identifiers")>
    Public Property MedicalObjectsUniversalID As String
    <Description("This is the Computer Name or IP Address of the Computer running Medical Objects for the Practice")>
    Public Property CapricornServerAddress As String
    <Description("This is the HTTP port that Capricorn is listening on. Default is 2511. It can be found in the Capricorn Window in the title bar eg SV:63 HTTP:2511 PS 11636")>
    Public Property CapricornHTTPPort As String
    <Description("This is the version of the claiming.com.au API in use. dev for testing, v1 for a live system")>
    Public Property ClaimingAPIVersion As String
    ''' <summary>
    ''' Not read from storage. LoadSettings derives this folder from DefaultBodyChart on each load,
    ''' and SaveSettings does not store it.
    ''' </summary>
    <Description("This is the folder where Body Chart images are stored")>
    Public Property BodyChartFolder As String
    <Description("SMSCentral or SMSGlobal or MessageMedia")>
    Public Property SMSProvider As String
    <Description("SMS Central Password")>
    Public Property SMSCentralPassword As String
    <Description("SMS Central Username or Email address used to sign in")>
    Public Property SMSCentralUsername As String
    <Description("The installed certificate thumbprint for ReferralNet")>
    Public Property ReferralNetCertificateThumbprint As String
    <Description("SMS Central - Disable all Replies prevents replies to vellaLix or to the Number provided in the Header")>
    Public Property DisableAllReplies As Boolean
    ''' <summary>
    ''' Properties without a Description attribute show no help text in a PropertyGrid but load,
    ''' save and serialize like the others.
    ''' </summary>
    Public Property OnlineAppointmentSyncPeriod As Integer
    Public Property OnlineBookingDatabase As String
    Public Property OnlineBookingPassword As String
    Public Property OnlineBookingServer As String
    Public Property OnlineBookingUserName As String
    Public Property OnlinePractitionerScheduleUpdate As Integer
    Public Property MYOBUsername As String
    Public Property MYOBPassword As String
    Public Property MYOBFileID As String
    Public Property MYOBFileName As String
    Public Property MYOBUri As String
    Public Property MYOBCloud As Boolean
    <Description("Shows the Deleted and Voided Transactions in the Invoice/Payments transaction list")>
    Public Property ShowDeletedVoidedTransactions As Boolean
    <Description("Invoicing: Statement Template Location on the users computer")>
    Public Property StatementTemplate As String
    <Description("The Location ID: The address of this location is used when merging a Statement Template")>
    Public Property StatementLocationID As Integer
    <Description("The Site Reference given to the Practice by Tyro to identify them on their system")>
    Public Property TyroSiteReference As String
    <Description("Shows/Hides the quick nav buttons at the bottom of the Appointment Book")>
    Public Property ShowCalendarButtons As Boolean
    <Description("Shows/Hides the navigation tabs in the Appointment Book")>
    Public Property ShowCalendarNavigationTabs As Boolean
    <Description("FTP Site for MBS and DVA Updates")>
    Public Property FTPSiteAddress As String
    <Description("FTP Username for MBS and DVA Updates")>
    Public Property FTPUsername As String
    <Description("FTP Password for MBS and DVA Updates")>
    Public Property FTPPassword As String
    <Description("Disable Skins - Useful for RDP connections")>
    Public Property LowGraphicsMode As Boolean
    Public Property MessageMediaUsername As String
    Public Property MessageMediaCheckReplies As Boolean
    Public Property MessageMediaCreditWarning As Boolean
    Public Property MessageMediaCreditWarningCredits As Integer
    Public Property MessageMediaAppointmentBookCreditWarning As Boolean
    <Description("Default Quote Template file")>
    Public Property QuoteTemplate As String

    ''' <summary>
    ''' Cache for the merchant ID. Nothing or an empty string means it has not been read yet.
    ''' </summary>
    Private _tyroMerchantID As String
    ''' <summary>
    ''' This value lives outside the settings store. The getter reads the default (unnamed) value of
    ''' a fixed HKEY_CURRENT_USER key the first time it is needed, and the setter writes straight to
    ''' that key, so no SaveSettings call is involved. Registry.GetValue returns Nothing when the
    ''' key does not exist, which leaves the cache empty and makes later reads query again. When the
    ''' key exists without that value, the 0 fallback becomes the string "0" and is cached.
    ''' </summary>
    Public Property TyroMerchantID As String
        Get
            If String.IsNullOrEmpty(_tyroMerchantID) Then
                _tyroMerchantID = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Tyro\Pos.MerchantID", "", 0)
            End If
            Return _tyroMerchantID
        End Get
        Set(value As String)
            _tyroMerchantID = value
            ' SetValue creates the key if needed and stores the text as the key's default string
            ' value.
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Tyro\Pos.MerchantID", "", _tyroMerchantID)
        End Set
    End Property

    Private _tyroTerminalID As String
    ''' <summary>
    ''' The terminal ID follows the same pattern as the merchant ID, against a second fixed
    ''' HKEY_CURRENT_USER key.
    ''' </summary>
    Public Property TyroTerminalID As String
        Get
            If String.IsNullOrEmpty(_tyroTerminalID) Then
                _tyroTerminalID = My.Computer.Registry.GetValue("HKEY_CURRENT_USER\Software\Tyro\Terminal.ID", "", 0)
            End If
            Return _tyroTerminalID
        End Get
        Set(value As String)
            _tyroTerminalID = value
            My.Computer.Registry.SetValue("HKEY_CURRENT_USER\Software\Tyro\Terminal.ID", "", _tyroTerminalID)
        End Set
    End Property

    ''' <summary>
    ''' Writes each setting under its key constant. SerializationInfo ignores order, but the set of
    ''' keys must match what the serialization constructor reads. AddValue throws
    ''' SerializationException when the same key is added twice, so each constant may appear only
    ''' once. CountryCode, GSTRate and PracticeName are left out, so a deserialized copy reloads
    ''' them lazily on first read.
    ''' </summary>
    Public Sub GetObjectData(info As SerializationInfo, context As StreamingContext) Implements ISerializable.GetObjectData
        info.AddValue(STR_ABN, Me.ABN)
        info.AddValue(STR_AllowConflictingAppointments, Me.AllowConflictingAppointments)
        info.AddValue(STR_AllowClientSearchResultInTwoRows, Me.AllowClientSearchResultInTwoRows)
        info.AddValue(STR_AllowAppointmentChangeConfirmation, Me.AllowAppointmentChangeConfirmation)
        info.AddValue(STR_AllowPostDatedAppointments, Me.AllowPostDatedAppointments)
        info.AddValue(STR_AppointmentDefaultDuration, Me.AppointmentDefaultDuration)
        info.AddValue(STR_ApptCheckFreq, Me.ApptCheckFreq)
        info.AddValue(STR_ArgusActive, Me.ArgusActive)
        info.AddValue(STR_SecureMessageNotifications, Me.SecureMessageNotifications)
        info.AddValue(STR_SecureMessageIncomingFolder, Me.SecureMessagesIncomingFolder)
        info.AddValue(STR_ArgusServerHostname, Me.ArgusServerHostname)
        info.AddValue(STR_ArgusServerPort, Me.ArgusServerPort)
        info.AddValue(STR_ArgusClientPassword, Me.ArgusClientPassword)
        info.AddValue(STR_ArgusClientUsername, Me.ArgusClientUsername)
        info.AddValue(STR_CalendarTimespanDefault, Me.CalendarTimespanDefault)
        ' The Color structure is stored boxed as an object, which the constructor unboxes through
        ' GetValue.
        info.AddValue(STR_CancelledAppointmentColor, Me.CancelledAppointmentColor)
        info.AddValue(STR_CheckForUpdatesOnStartup, Me.CheckForUpdatesOnStartup)
        info.AddValue(STR_ClientNameLastFirst, Me.ClientNameLastFirst)
        info.AddValue(STR_ClientNotesDateTimeInsertion, Me.ClientNotesDateTimeInsertion)
        info.AddValue(STR_ComputerSyncs, Me.ComputerSyncs)
        info.AddValue(STR_DailyDocSync, Me.DailyDocSync)
        info.AddValue(STR_DailyDocSyncTime, Me.DailyDocSyncTime)
        info.AddValue(STR_DatabaseBackupLocation, Me.DatabaseBackupLocation)
        info.AddValue(STR_DefaultBodyChart, Me.DefaultBodyChart)
        info.AddValue(STR_DefaultFileSaveLocation, Me.DefaultFileSaveLocation)
        info.AddValue(STR_DefaultDateFormat, Me.DefaultDateFormat)
        info.AddValue(STR_DictionaryLocation, Me.DictionaryLocation)
        info.AddValue(STR_DisplayInvoiceWatermark, Me.DisplayInvoiceWatermark)
        info.AddValue(STR_DisplayWorkHoursOnly, Me.DisplayWorkHoursOnly)
        info.AddValue(STR_Domain, Me.Domain)
        info.AddValue(STR_DoNotPromptOnShutdown, Me.DoNotPromptOnShutdown)
        info.AddValue(STR_EnableScannerLogging, Me.EnableScannerLogging)
        info.AddValue(STR_FileUploadOnly, Me.FileUploadOnly)
        info.AddValue(STR_IncludeInactiveClientsInClientList, Me.IncludeInactiveClientsInClientList)
        info.AddValue(STR_IncludeOtherInTopN, Me.IncludeOtherInTopN)
        info.AddValue(STR_InstallLocation, Me.InstallLocation)
        info.AddValue(STR_InvoiceFile, Me.InvoiceFile)
        info.AddValue(STR_InvoicesUseClientID, Me.InvoicesUseClientID)
        info.AddValue(STR_InvoiceTemplateLocation, Me.InvoiceTemplateLocation)
        info.AddValue(STR_IsNetworkServer, Me.IsNetworkServer)
        info.AddValue(STR_LastBackupDateTime, Me.LastBackupDateTime)
        info.AddValue(STR_LocalDBName, Me.LocalDBName)
        info.AddValue(STR_LocalDBPassword, Me.LocalDBPassword)
        info.AddValue(STR_LocalDBUsername, Me.LocalDBUsername)
        info.AddValue(STR_LocalDocumentFolder, Me.LocalDocumentFolder)
        info.AddValue(STR_LocalSQLServer, Me.LocalSQLServer)
        info.AddValue(STR_MedicalObjectsActive, Me.MedicalObjectsActive)
        info.AddValue(STR_MedicalObjectsDropFolder, Me.MedicalObjectsDropFolder)
        info.AddValue(STR_MYOBExportDateFormat, Me.MYOBExportDateFormat)
        info.AddValue(STR_NetworkDBName, Me.NetworkDBName)
        info.AddValue(STR_NetworkDBPassword, Me.NetworkDBPassword)
        info.AddValue(STR_NetworkDBUsername, Me.NetworkDBUsername)
        info.AddValue(STR_NetworkSQLServer, Me.NetworkSQLServer)
        info.AddValue(STR_NotificationSound, Me.NotificationSound)
        info.AddValue(STR_OutlookCalendarPath, Me.OutlookCalendarPath)
        info.AddValue(STR_OutlookSyncDaysAfter, Me.OutlookSyncDaysAfter)
        info.AddValue(STR_OutlookSyncDaysBefore, Me.OutlookSyncDaysBefore)
        info.AddValue(STR_PaymentTemplate, Me.PaymentTemplate)
        info.AddValue(STR_PKICertificateEmail, Me.PKICertificateEmail)
        info.AddValue(STR_PlayNotificationSound, Me.PlayNotificationSound)
        info.AddValue(STR_PreferredDocType, Me.PreferredDocType)
        info.AddValue(STR_PreferredExcelSaveType, Me.PreferredExcelSaveType)
        info.AddValue(STR_PracticeLogoFile, Me.PracticeLogoFile)
        info.AddValue(STR_HolidayLocation, Me.HolidayLocation)
        info.AddValue(STR_HolidayFile, Me.HolidayFile)
        ' The trailing-space key must stay identical to the one the constructor reads.
        info.AddValue(BOO_ShowOutlookHolidaysInAppointmentBook, Me.ShowOutlookHolidaysInAppointmentBook)
        info.AddValue(STR_PracticeHPIO, Me.PracticeHPIO)
        info.AddValue(STR_PracticeType, Me.PracticeType)
        info.AddValue(STR_PsychDietCalculations, Me.PsychDietCalculations)
        info.AddValue(STR_ReferralNetActive, Me.ReferralNetActive)
        info.AddValue(STR_ReferralNetID, Me.ReferralNetID)
        info.AddValue(STR_ReferralNetOutgoingFolder, Me.ReferralNetOutgoingFolder)
        info.AddValue(STR_ReferralNetPassword, Me.ReferralNetPassword)
        info.AddValue(STR_RemoteDocumentPath, Me.RemoteDocumentPath)
        info.AddValue(STR_RunStartupWizard, Me.RunStartupWizard)
        info.AddValue(STR_ScannerName, Me.ScannerName)
        info.AddValue(STR_SendErrorReport, Me.SendErrorReport)
        info.AddValue(STR_ShowAllDayAppointmentsInTimeCells, Me.ShowAllDayAppointmentsInTimeCells)
        info.AddValue(STR_ShowAppointmentBookOnStartup, Me.ShowAppointmentBookOnStartup)
        info.AddValue(STR_ShowApptNotesInApptBook, Me.ShowApptNotesInApptBook)
        info.AddValue(STR_ShowBodyChart, Me.ShowBodyChart)
        info.AddValue(STR_ShowAvailablePractitionersOnly, Me.ShowAvailablePractitionersOnly)
        info.AddValue(STR_ShowClientDetailsOnStartup, Me.ShowClientDetailsOnStartup)
        info.AddValue(STR_ShowClientImages, Me.ShowClientImages)
        info.AddValue(STR_ShowClientPhonesInApptBook, Me.ShowClientPhonesInApptBook)
        info.AddValue(STR_ShowImagesInApptBook, Me.ShowImagesInApptBook)
        info.AddValue(STR_ShowLegendInStatsCharts, Me.ShowLegendInStatsCharts)
        info.AddValue(STR_ShowOutstandingBalance, Me.ShowOutstandingBalance)
        info.AddValue(STR_ShowReferralCount, Me.ShowReferralCount)
        info.AddValue(STR_ShowTopN, Me.ShowTopN)
        info.AddValue(STR_Skin, Me.Skin)
        info.AddValue(STR_SMSAUPassword, Me.SMSAUPassword)
        info.AddValue(STR_SMSAUUsername, Me.SMSAUUsername)
        info.AddValue(STR_SMSBalanceThreshold, Me.SMSBalanceThreshold)
        info.AddValue(STR_SMSGlobalReplies, Me.SMSGlobalReplies)
        info.AddValue(STR_SMSHeader, Me.SMSHeader)
        info.AddValue(STR_SMTPTimeout, Me.SMTPTimeout)
        info.AddValue(STR_SMTPPort, Me.SMTPPort)
        info.AddValue(STR_SMTPUseSSL, Me.SMTPUseSSL)
        info.AddValue(STR_SMTPUsername, Me.SMTPUsername)
        info.AddValue(STR_SMTPPassword, Me.SMTPPassword)
        info.AddValue(STR_SMTPServer, Me.SMTPServer)
        info.AddValue(STR_StatusIDDefault, Me.StatusIDDefault)
        info.AddValue(STR_SyncLog, Me.SyncLog)
        info.AddValue(STR_SyncP, Me.SyncP)
        info.AddValue(STR_SyncTransport, Me.SyncTransport)
        info.AddValue(STR_SyncU, Me.SyncU)
        info.AddValue(STR_TemplateLocation, Me.TemplateLocation)
        info.AddValue(STR_ThirdPartyInvoiceFile, Me.ThirdPartyInvoiceFile)
        info.AddValue(STR_TimeRulerScale, Me.TimeRulerScale)
        info.AddValue(STR_TimeRulerScaleShowMinutes, Me.TimeRulerScaleShowMinutes)
        info.AddValue(STR_UseConsultTypeColours, Me.UseConsultTypeColours)
        info.AddValue(STR_UsePersonalClientLayout, Me.UsePersonalClientLayout)
        info.AddValue(STR_UserCurrentLocation, Me.UserCurrentLocation)
        info.AddValue(STR_UserEmailAddress, Me.UserEmailAddress)
        info.AddValue(STR_UserFiles, Me.UserFiles)
        info.AddValue(STR_VerboseLogging, Me.VerboseLogging)
        info.AddValue(STR_WatermarkText, Me.WatermarkText)
        info.AddValue(STR_WebServiceEndPoint, Me.WebServiceEndPoint)
        ' DateTime values are stored whole, date part included.
        info.AddValue(STR_WorkHoursEnd, Me.WorkHoursEnd)
        info.AddValue(STR_WorkHoursStart, Me.WorkHoursStart)
        info.AddValue(STR_WorkWeekIncSaturday, Me.WorkWeekIncSaturday)
        info.AddValue(STR_WorkWeekIncSunday, Me.WorkWeekIncSunday)
        info.AddValue(STR_ClientSearchPreference, Me.ClientSearchPreference)
        info.AddValue(STR_HIServiceCertificateThumbprint, Me.HIServiceCertificateThumbprint)
        info.AddValue(STR_MyHealthRecordServiceCertificateThumbprint, Me.MyHealthRecordServiceCertificateThumbprint)
        info.AddValue(STR_MedicareCertificateThumbPrint, Me.MedicareCertificateThumbprint)
        info.AddValue(STR_MedicalObjectsCertificateThumbPrint, Me.MedicalObjectsCertificateThumbprint)
        info.AddValue(STR_HealthLinkActive, Me.HealthLinkActive)
        info.AddValue(STR_MedicalObjectsNameSpaceID, Me.MedicalObjectsNameSpaceID)
        info.AddValue(STR_MedicalObjectsUniversalID, Me.MedicalObjectsUniversalID)
        info.AddValue(STR_CapricornServerAddress, Me.CapricornServerAddress)
        info.AddValue(STR_CapricornHTTPPort, Me.CapricornHTTPPort)
        info.AddValue(STR_ClaimingAPIVersion, Me.ClaimingAPIVersion)
        info.AddValue(STR_BodyChartFolder, Me.BodyChartFolder)
        info.AddValue(STR_SMSProvider, Me.SMSProvider)
        info.AddValue(STR_SMSCentralPassword, Me.SMSCentralPassword)
        info.AddValue(STR_SMSCentralUsername, Me.SMSCentralUsername)
        info.AddValue(STR_ReferralNetCertificateThumbprint, Me.ReferralNetCertificateThumbprint)
        info.AddValue(STR_DisableAllReplies, Me.DisableAllReplies)
        info.AddValue(STR_OnlineAppointmentSyncPeriod, Me.OnlineAppointmentSyncPeriod)
        info.AddValue(STR_OnlineBookingDatabase, Me.OnlineBookingDatabase)
        info.AddValue(STR_OnlineBookingPassword, Me.OnlineBookingPassword)
        info.AddValue(STR_OnlineBookingServer, Me.OnlineBookingServer)
        info.AddValue(STR_OnlineBookingUserName, Me.OnlineBookingUserName)
        info.AddValue(STR_OnlinePractitionerScheduleUpdate, Me.OnlinePractitionerScheduleUpdate)
        info.AddValue(STR_MYOBUsername, Me.MYOBUsername)
        info.AddValue(STR_MYOBPassword, Me.MYOBPassword)
        info.AddValue(STR_MYOBFileID, Me.MYOBFileID)
        info.AddValue(STR_MYOBFileName, Me.MYOBFileName)
        info.AddValue(STR_MYOBUri, Me.MYOBUri)
        info.AddValue(STR_MYOBCloud, Me.MYOBCloud)
        info.AddValue(STR_ShowDeletedVoidedTransactions, Me.ShowDeletedVoidedTransactions)
        info.AddValue(STR_StatementTemplate, Me.StatementTemplate)
        info.AddValue(STR_StatementLocationID, Me.StatementLocationID)
        info.AddValue(STR_TyroSiteReference, Me.TyroSiteReference)
        info.AddValue(STR_ShowCalendarButtons, Me.ShowCalendarButtons)
        info.AddValue(STR_ShowCalendarNavigationTabs, Me.ShowCalendarNavigationTabs)
        info.AddValue(STR_FTPSiteAddress, Me.FTPSiteAddress)
        info.AddValue(STR_FTPUsername, Me.FTPUsername)
        info.AddValue(STR_FTPPassword, Me.FTPPassword)
        info.AddValue(STR_LowGraphicsMode, Me.LowGraphicsMode)
        info.AddValue(STR_MessageMediaUsername, Me.MessageMediaUsername)
        info.AddValue(STR_MessageMediaCheckReplies, Me.MessageMediaCheckReplies)
        info.AddValue(STR_MessageMediaCreditWarning, Me.MessageMediaCreditWarning)
        info.AddValue(STR_MessageMediaCreditWarningCredits, Me.MessageMediaCreditWarningCredits)
        info.AddValue(STR_MessageMediaAppointmentBookCreditWarning, Me.MessageMediaAppointmentBookCreditWarning)
        info.AddValue(STR_QuoteTemplate, Me.QuoteTemplate)
    End Sub

    ''' <summary>
    ''' The constants below continue the key list, and their strings are the stored names.
    ''' </summary>
    Const STR_ABN = "ABN"

    Const STR_AllowConflictingAppointments = "AllowConflictingAppointments"

    Const STR_AllowClientSearchResultInTwoRows = "AllowClientSearchResultInTwoRows"

    Const STR_AllowAppointmentChangeConfirmation = "AllowAppointmentChangeConfirmation"

    Const STR_AllowPostDatedAppointments = "AllowPostDatedAppointments"

    Const STR_AppointmentDefaultDuration = "AppointmentDefaultDuration"

    Const STR_ArgusActive = "ArgusActive"

    Const STR_SecureMessageNotifications = "SecureMessageNotifications"

    ''' <summary>
    ''' The stored name differs from both the constant's name and the property's name. The string is
    ''' what LoadSettings, SaveSettings and serialization look up, so renaming the constant is
    ''' harmless but changing the text is not.
    ''' </summary>
    Const STR_SecureMessageIncomingFolder = "ArgusIncomingFolder"

    Const STR_ArgusServerHostname = "ArgusServerHostname"

    Const STR_ArgusServerPort = "ArgusServerPort"

    Const STR_ArgusClientPassword = "ArgusClientPassword"

    Const STR_ArgusClientUsername = "ArgusClientUsername"

    Const STR_CancelledAppointmentColor = "CancelledAppointmentColor"

    ''' <summary>
    ''' Used here only as the lookup key passed to getDBOptionValue. It is not written to the
    ''' registry or serialized.
    ''' </summary>
    Const STR_CountryCode = "CountryCode"

    Const STR_DatabaseBackupLocation = "DatabaseBackupLocation"

    Const STR_DictionaryLocation = "DictionaryLocation"

    Const STR_FileUploadOnly = "FileUploadOnly"

    Const STR_VerboseLogging = "VerboseLogging"

    Const STR_DisplayWorkHoursOnly = "DisplayWorkHoursOnly"

    Const STR_ShowAppointmentBookOnStartup = "ShowAppointmentBookOnStartup"

    Const STR_ShowApptNotesInApptBook = "ShowApptNotesInApptBook"

    Const STR_ShowClientPhonesInApptBook = "ShowClientPhonesInApptBook"

    Const STR_TimeRulerScale = "TimeRulerScale"

    Const STR_TimeRulerScaleShowMinutes = "TimeRulerScaleShowMinutes"

    Const STR_UseConsultTypeColours = "UseConsultTypeColours"

    Const STR_ClientNameLastFirst = "ClientNameLastFirst"

    Const STR_ClientNotesDateTimeInsertion = "ClientNotesDateTimeInsertion"

    Const STR_IncludeInactiveClientsInClientList = "IncludeInactiveClientsInClientList"

    Const STR_ShowClientDetailsOnStartup = "ShowClientDetailsOnStartup"

    Const STR_ShowClientImages = "ShowClientImages"

    Const STR_PreferredDocType = "PreferredDocType"

    Const STR_PreferredExcelSaveType = "PreferredExcelSaveType"

    Const STR_SendErrorReport = "SendErrorReport"

    Const STR_CheckForUpdatesOnStartup = "CheckForUpdatesOnStartup"

    Const STR_ThirdPartyInvoiceFile = "ThirdPartyInvoiceFile"

    Const STR_PracticeLogoFile = "PracticeLogoFile"

    Const STR_PaymentTemplate = "PaymentTemplate"

    Const STR_DisplayInvoiceWatermark = "DisplayInvoiceWatermark"

    Const STR_WatermarkText = "WatermarkText"

    ''' <summary>
    ''' Used only as the getDBOptionValue key for PracticeName.
    ''' </summary>
    Const STR_PracticeName = "PracticeName"

    Const STR_PracticeHPIO = "PracticeHPIO"

    Const STR_HolidayLocation = "HolidayLocation"

    Const STR_HolidayFile = "HolidayFile"

    ''' <summary>
    ''' The value ends with a space, and that space is part of the stored name. Removing it would
    ''' point every reader and writer at a different entry, and values stored under the current name
    ''' would no longer be found.
    ''' </summary>
    Const BOO_ShowOutlookHolidaysInAppointmentBook = "ShowOutlookHolidaysInAppointmentBook "

    ''' <summary>
    ''' Used only as the getDBOptionValue key for GSTRate.
    ''' </summary>
    Const STR_GSTRate = "GSTRate"

    Const STR_ShowLegendInStatsCharts = "ShowLegendInStatsCharts"

    Const STR_IncludeOtherInTopN = "IncludeOtherInTopN"

    Const STR_ShowOutstandingBalance = "ShowOutstandingBalance"

    Const STR_DoNotPromptOnShutdown = "DoNotPromptOnShutdown"

    Const STR_ReferralNetOutgoingFolder = "ReferralNetOutgoingFolder"

    Const STR_SMSBalanceThreshold = "SMSBalanceThreshold"

    Const STR_SMTPTimeout = "SMTPTimeout"

    Const STR_SMTPPort = "SMTPPort"

    Const STR_SMTPUseSSL = "SMTPUseSSL"

    Const STR_SMTPUsername = "SMTPUsername"

    Const STR_SMTPPassword = "SMTPPassword"

    Const STR_UserCurrentLocation = "UserCurrentLocation"

    Const STR_WorkWeekIncSaturday = "WorkWeekIncSaturday"

    Const STR_WorkWeekIncSunday = "WorkWeekIncSunday"

    Const STR_ShowTopN = "ShowTopN"

    Const STR_LastBackupDateTime = "LastBackupDateTime"

    Const STR_PKICertificateEmail = "PKICertificateEmail"

    Const STR_CalendarTimespanDefault = "CalendarTimespanDefault"

    Const STR_ShowAvailablePractitionersOnly = "ShowAvailablePractitionersOnly"

    Const STR_EnableScannerLogging = "EnableScannerLogging"

    Const STR_PlayNotificationSound = "PlayNotificationSound"

    Const STR_PsychDietCalculations = "PsychDietCalculations"

    Const STR_ScannerName = "ScannerName"

    Const STR_Skin = "Skin"

    Const STR_RunStartupWizard = "RunStartupWizard"

    Const STR_LocalDBPassword = "LocalDBPassword"

    Const STR_LocalDBUsername = "LocalDBUsername"

    Const STR_NetworkDBPassword = "NetworkDBPassword"

    Const STR_NetworkDBUsername = "NetworkDBUsername"

    Const STR_SyncTransport = "SyncTransport"

    Const STR_ShowImagesInApptBook = "ShowImagesInApptBook"

    Const STR_ShowReferralCount = "ShowReferralCount"

    Const STR_DefaultFileSaveLocation = "DefaultFileSaveLocation"

    Const STR_DefaultDateFormat = "DefaultDateFormat"

    Const STR_OutlookSyncDaysBefore = "OutlookSyncDaysBefore"

    Const STR_OutlookSyncDaysAfter = "OutlookSyncDaysAfter"

    Const STR_ComputerSyncs = "ComputerSyncs"

    Const STR_ClientSearchPreference = "ClientSearchPreference"

    Const STR_ShowAllDayAppointmentsInTimeCells = "ShowAllDayAppointmentsInTimeCells"

    Const STR_MYOBExportDateFormat = "MYOBExportDateFormat"

    Const STR_DefaultBodyChart = "DefaultBodyChart"

    Const STR_ShowBodyChart = "ShowBodyChart"

    Const STR_HIServiceCertificateThumbprint = "HIServiceCertificateThumbprint"

    Const STR_MyHealthRecordServiceCertificateThumbprint = "MyHealthRecordServiceCertificateThumbprint"

    Const STR_MedicareCertificateThumbPrint = "MedicareCertificateThumbPrint"

    Const STR_HealthLinkActive = "HealthLinkActive"

    Const STR_MedicalObjectsNameSpaceID = "MedicalObjectsNameSpaceID"

    Const STR_MedicalObjectsUniversalID = "MedicalObjectsUniversalID"

    Const STR_CapricornServerAddress = "CapricornServerAddress"

    Const STR_CapricornHTTPPort = "CapricornHTTPPort"

    Const STR_ClaimingAPIVersion = "ClaimingAPIVersion"

    Const STR_BodyChartFolder = "BodyChartFolder"

    Const STR_SMSProvider = "SMSProvider"

    Const STR_SMSCentralUsername = "SMSCentralUsername"

    Const STR_SMSCentralPassword = "SMSCentralPassword"

    Const STR_ReferralNetCertificateThumbprint = "ReferralNetCertificateThumbprint"

    Const STR_DisableAllReplies = "DisableAllReplies"

    Const STR_OnlineAppointmentSyncPeriod = "OnlineAppointmentSyncPeriod"

    Const STR_OnlineBookingDatabase = "OnlineBookingDatabase"

    Const STR_OnlineBookingPassword = "OnlineBookingPassword"

    Const STR_OnlineBookingServer = "OnlineBookingServer"

    Const STR_OnlineBookingUserName = "OnlineBookingUserName"

    Const STR_OnlinePractitionerScheduleUpdate = "OnlinePractitionerScheduleUpdate"

    Const STR_MYOBUsername = "MYOBUsername"

    Const STR_MYOBPassword = "MYOBPassword"

    Const STR_MYOBFileID = "MYOBFileID"

    Const STR_MYOBFileName = "MYOBFileName"

    Const STR_MYOBUri = "MYOBUri"

    Const STR_MYOBCloud = "MYOBCloud"

    Const STR_ShowDeletedVoidedTransactions = "ShowDeletedVoidedTransactions"

    ''' <summary>
    ''' These two store under names that differ from their properties: StatementTemplate uses
    ''' "StatementLocation" and StatementLocationID uses "StatementLocationAddress". Values already
    ''' stored depend on these exact strings.
    ''' </summary>
    Const STR_StatementTemplate = "StatementLocation"

    Const STR_StatementLocationID = "StatementLocationAddress"

    Const STR_TyroSiteReference = "TyroSiteReference"

    Const STR_ShowCalendarButtons = "ShowCalendarButtons"

    Const STR_ShowCalendarNavigationTabs = "ShowCalendarNavigationTabs"

    Const STR_FTPSiteAddress = "FTPSiteAddress"

    Const STR_FTPUsername = "FTPUsername"

    Const STR_FTPPassword = "FTPPassword"

    Const STR_LowGraphicsMode = "LowGraphicsMode"

    Const STR_MessageMediaUsername = "MessageMediaUsername"

    Const STR_MessageMediaCheckReplies = "MessageMediaCheckReplies"

    Const STR_MessageMediaCreditWarning = "MessageMediaCreditWarning"

    Const STR_MessageMediaCreditWarningCredits = "MessageMediaCreditWarningCredits"

    Const STR_MessageMediaAppointmentBookCreditWarning = "MessageMediaAppointmentBookCreditWarning"

    Const STR_MedicalObjectsCertificateThumbPrint = "MedicalObjectsCertificateThumbprint"

    Const STR_QuoteTemplate = "QuoteTemplate"

    ''' <summary>
    ''' Splits DailyDocSyncTime on ':' and converts the first piece to Integer, so "14:10" gives 14.
    ''' DailyDocSyncTime must be set first: Nothing throws NullReferenceException, and non-numeric
    ''' text throws InvalidCastException.
    ''' </summary>
    Public ReadOnly Property DailyDocSyncTimeHour As Integer
        Get
            Return DailyDocSyncTime.Split(":")(0)
        End Get
    End Property

    ''' <summary>
    ''' Takes the second piece, so "14:10" gives 10. Text with no colon throws
    ''' IndexOutOfRangeException. Values written by SaveSettings have the "HH:mm" form and always
    ''' split into two pieces.
    ''' </summary>
    Public ReadOnly Property DailyDocSyncTimeMinute As Integer
        Get
            Return DailyDocSyncTime.Split(":")(1)
        End Get
    End Property

    ''' <summary>
    ''' Shared, so every instance sees the same value.
    ''' </summary>
    Shared Property SaveTarget As String

    ''' <summary>
    ''' Fills the properties in a fixed order from stored values, using the given defaults when a
    ''' value is absent or empty, and returns True on success. Any exception stops the load at that
    ''' point and returns False. Properties assigned before the failure keep their new values, and
    ''' the rest keep what they held. Order matters twice: LocalDocumentFolder must load before
    ''' SyncLog, whose default is built from it, and DefaultBodyChart before BodyChartFolder.
    ''' </summary>
    Public Function LoadSettings() As Boolean
        LoadSettings = False
        Try

            ABN = GetRegistryValue(STR, STR_ABN, "")

            ' The BOO tag maps stored words such as "True", "yes" or "1" and their false forms to
            ' a Boolean. An unrecognised word yields String.Empty, which cannot convert to
            ' Boolean, so the load ends with False.
            AllowConflictingAppointments = GetRegistryValue(BOO, STR_AllowConflictingAppointments, True)
            AllowClientSearchResultInTwoRows = GetRegistryValue(BOO, STR_AllowClientSearchResultInTwoRows, True)
            AllowAppointmentChangeConfirmation = GetRegistryValue(BOO, STR_AllowAppointmentChangeConfirmation, True)
            AllowPostDatedAppointments = GetRegistryValue(BOO, STR_AllowPostDatedAppointments, True)
            AppointmentDefaultDuration = GetRegistryValue(INT, STR_AppointmentDefaultDuration, 30)
            ApptCheckFreq = GetRegistryValue(INT, STR_ApptCheckFreq, 30)
            ArgusActive = GetRegistryValue(BOO, STR_ArgusActive, False)
            SecureMessageNotifications = GetRegistryValue(BOO, STR_SecureMessageNotifications, True)
            SecureMessagesIncomingFolder = GetRegistryValue(STR, STR_SecureMessageIncomingFolder, "")
            ArgusServerHostname = GetRegistryValue(STR, STR_ArgusServerHostname, "localhost")
            ArgusServerPort = GetRegistryValue(STR, STR_ArgusServerPort, "60000")
            ArgusClientUsername = GetRegistryValue(STR, STR_ArgusClientUsername, "argus")
            ' Pattern for encrypted settings. An empty stored value gives "" without calling
            ' Decrypt. Otherwise the stored text is fetched again and decrypted with the True
            ' flag, the same flag SaveSettings passes to Encrypt. A value that fails to decrypt
            ' throws and ends the load.
            If GetRegistryValue(STR, STR_ArgusClientPassword, "").Equals(String.Empty) Then
                ArgusClientPassword = ""
            Else
                ArgusClientPassword = Decrypt(GetRegistryValue(STR, STR_ArgusClientPassword, ""), True)
            End If
            ' With nothing stored, GetRegistryValue returns the string default unchanged, and
            ' assignment converts "1" to the Integer 1.
            CalendarTimespanDefault = GetRegistryValue(INT, STR_CalendarTimespanDefault, "1")
            ' With the COL tag, a stored name such as "Red" becomes Color.FromName("Red"). With
            ' nothing stored, the Color.Red default comes back directly.
            CancelledAppointmentColor = GetRegistryValue(COL, STR_CancelledAppointmentColor, Color.Red)
            CheckForUpdatesOnStartup = GetRegistryValue(BOO, STR_CheckForUpdatesOnStartup, True)
            ClientNameLastFirst = GetRegistryValue(BOO, STR_ClientNameLastFirst, False)
            ClientNotesDateTimeInsertion = GetRegistryValue(STR, STR_ClientNotesDateTimeInsertion, "********** {0} **********")
            ComputerSyncs = GetRegistryValue(BOO, STR_ComputerSyncs, False)
            DailyDocSync = GetRegistryValue(BOO, STR_DailyDocSync, True)
            ' With nothing saved, DailyDocSyncTimeHour reads 14 and DailyDocSyncTimeMinute reads
            ' 10.
            DailyDocSyncTime = GetRegistryValue(STR, STR_DailyDocSyncTime, "14:10")
            DatabaseBackupLocation = GetRegistryValue(STR, STR_DatabaseBackupLocation, "")
            DefaultBodyChart = GetRegistryValue(STR, STR_DefaultBodyChart, "")
            DefaultFileSaveLocation = GetRegistryValue(STR, STR_DefaultFileSaveLocation, "")
            DefaultDateFormat = GetRegistryValue(STR, STR_DefaultDateFormat, "dd/MM/yyyy")
            DictionaryLocation = GetRegistryValue(STR, STR_DictionaryLocation, "")
            DisplayInvoiceWatermark = GetRegistryValue(BOO, STR_DisplayInvoiceWatermark, False)
            DisplayWorkHoursOnly = GetRegistryValue(BOO, STR_DisplayWorkHoursOnly, True)
            Domain = GetRegistryValue(STR, STR_Domain, "VELLALIXLIVE")
            DoNotPromptOnShutdown = GetRegistryValue(BOO, STR_DoNotPromptOnShutdown, False)
            EnableScannerLogging = GetRegistryValue(BOO, STR_EnableScannerLogging, False)
            FileUploadOnly = GetRegistryValue(BOO, STR_FileUploadOnly, True)
            IncludeInactiveClientsInClientList = GetRegistryValue(BOO, STR_IncludeInactiveClientsInClientList, False)
            IncludeOtherInTopN = GetRegistryValue(BOO, STR_IncludeOtherInTopN, True)
            InstallLocation = GetRegistryValue(STR, STR_InstallLocation, "")
            InvoiceFile = GetRegistryValue(STR, STR_InvoiceFile, "")
            InvoicesUseClientID = GetRegistryValue(BOO, STR_InvoicesUseClientID, False)
            InvoiceTemplateLocation = GetRegistryValue(STR, STR_InvoiceTemplateLocation, "")
            IsNetworkServer = GetRegistryValue(BOO, STR_IsNetworkServer, False)
            LastBackupDateTime = GetRegistryValue(STR, STR_LastBackupDateTime, "2010-01-01")
            LocalDBName = GetRegistryValue(STR, STR_LocalDBName, "vellaLix")
            ' An empty stored database password yields a fixed default password here rather than
            ' "". This test uses IsNullOrEmpty, so a Nothing result is handled the same way.
            If String.IsNullOrEmpty(GetRegistryValue(STR, STR_LocalDBPassword, "")) Then
                LocalDBPassword = "DB_PASSWORD_PLACEHOLDER"
            Else
                LocalDBPassword = Decrypt(GetRegistryValue(STR, STR_LocalDBPassword, ""), True)
            End If

            ' An empty stored user name is likewise replaced by a fixed default name. Otherwise
            ' the stored value is used as is, with no decryption.
            If String.IsNullOrEmpty(GetRegistryValue(STR, STR_LocalDBUsername, "")) Then
                LocalDBUsername = "vellaLixApp"
            Else
                LocalDBUsername = GetRegistryValue(STR, STR_LocalDBUsername, "")
            End If

            LocalDocumentFolder = GetRegistryValue(STR, STR_LocalDocumentFolder, "")
            LocalSQLServer = GetRegistryValue(STR, STR_LocalSQLServer, ".\MP")
            ' SyncLog defaults to a "SyncLog" folder inside LocalDocumentFolder, which is why
            ' LocalDocumentFolder is loaded first. Example: "D:\Docs" gives "D:\Docs\SyncLog", and
            ' an empty LocalDocumentFolder gives the relative path "SyncLog".
            SyncLog = GetRegistryValue(STR, STR_SyncLog, Path.Combine(LocalDocumentFolder, STR_SyncLog))

            ' Makes sure the log folder exists. If it cannot be checked or created, the Catch
            ' switches SyncLog to a "SyncLog" folder under the current user's application data and
            ' creates that instead. A failure there escapes to the outer Catch, and LoadSettings
            ' returns False.
            Try

                If Not My.Computer.FileSystem.DirectoryExists(SyncLog) Then My.Computer.FileSystem.CreateDirectory(SyncLog)

            Catch ex As Exception

                SyncLog = Path.Combine(My.Computer.FileSystem.SpecialDirectories.CurrentUserApplicationData, STR_SyncLog)
                If Not My.Computer.FileSystem.DirectoryExists(SyncLog) Then My.Computer.FileSystem.CreateDirectory(SyncLog)
            End Try

            MedicalObjectsActive = GetRegistryValue(BOO, STR_MedicalObjectsActive, False)
            MedicalObjectsDropFolder = GetRegistryValue(STR, STR_MedicalObjectsDropFolder, "")
            MedicalObjectsCertificateThumbprint = GetRegistryValue(STR, STR_MedicalObjectsCertificateThumbPrint, "")
            MYOBExportDateFormat = GetRegistryValue(STR, STR_MYOBExportDateFormat, "dd/MM/yyyy")
            NetworkDBName = GetRegistryValue(STR, STR_NetworkDBName, "vellaLix")

            ' Network credentials follow the same rules as the local ones. The Equals test works
            ' because, with an STR tag and a "" default, GetRegistryValue returns a string in both
            ' branches.
            If GetRegistryValue(STR, STR_NetworkDBPassword, "").Equals(String.Empty) Then
                NetworkDBPassword = "DB_PASSWORD_PLACEHOLDER"
            Else
                NetworkDBPassword = Decrypt(GetRegistryValue(STR, STR_NetworkDBPassword, ""), True)
            End If

            If GetRegistryValue(STR, STR_NetworkDBUsername, "").Equals(String.Empty) Then
                NetworkDBUsername = "vellaLixApp"
            Else
                NetworkDBUsername = GetRegistryValue(STR, STR_NetworkDBUsername, "")
            End If

            ' With nothing stored, NetworkSQLServer falls back to the same instance name as
            ' LocalSQLServer.
            NetworkSQLServer = GetRegistryValue(STR, STR_NetworkSQLServer, ".\MP")
            NotificationSound = GetRegistryValue(STR, STR_NotificationSound, "")
            OutlookCalendarPath = GetRegistryValue(STR, STR_OutlookCalendarPath, "")
            ' The day windows default to 30 days after and 7 days before.
            OutlookSyncDaysAfter = GetRegistryValue(INT, STR_OutlookSyncDaysAfter, 30)
            OutlookSyncDaysBefore = GetRegistryValue(INT, STR_OutlookSyncDaysBefore, 7)
            PaymentTemplate = GetRegistryValue(STR, STR_PaymentTemplate, "")
            PlayNotificationSound = GetRegistryValue(BOO, STR_PlayNotificationSound, True)
            PKICertificateEmail = GetRegistryValue(STR, STR_PKICertificateEmail, "")
            PracticeLogoFile = GetRegistryValue(STR, STR_PracticeLogoFile, "")
            HolidayLocation = GetRegistryValue(STR, STR_HolidayLocation, "")
            HolidayFile = GetRegistryValue(STR, STR_HolidayFile, "")
            ' Read under the key whose name ends in a space, the same constant SaveSettings
            ' writes.
            ShowOutlookHolidaysInAppointmentBook = GetRegistryValue(BOO, BOO_ShowOutlookHolidaysInAppointmentBook, False)
            PracticeHPIO = GetRegistryValue(STR, STR_PracticeHPIO, "")
            ' The STR tag returns the stored text as is, and assignment converts it to Integer, so
            ' the default "5" becomes 5. Non-numeric stored text throws and ends the load.
            PracticeType = GetRegistryValue(STR, STR_PracticeType, "5")
            PreferredDocType = GetRegistryValue(STR, STR_PreferredDocType, "docx")
            PreferredExcelSaveType = GetRegistryValue(STR, STR_PreferredExcelSaveType, "xlsx")
            PsychDietCalculations = GetRegistryValue(BOO, STR_PsychDietCalculations, False)
            ReferralNetActive = GetRegistryValue(BOO, STR_ReferralNetActive, False)
            ReferralNetID = GetRegistryValue(STR, STR_ReferralNetID, "")
            ReferralNetOutgoingFolder = GetRegistryValue(STR, STR_ReferralNetOutgoingFolder, "")
            If GetRegistryValue(STR, STR_ReferralNetPassword, "").Equals(String.Empty) Then
                ReferralNetPassword = ""
            Else
                ReferralNetPassword = Decrypt(GetRegistryValue(STR, STR_ReferralNetPassword, ""), True)
            End If

            RemoteDocumentPath = GetRegistryValue(STR, STR_RemoteDocumentPath, "")
            RunStartupWizard = GetRegistryValue(BOO, STR_RunStartupWizard, True)
            ScannerName = GetRegistryValue(STR, STR_ScannerName, "")
            ' Read with the STR tag, so the stored "True" or "False" text is converted to Boolean
            ' on assignment rather than through the word table. The default is the Boolean True.
            SendErrorReport = GetRegistryValue(STR, STR_SendErrorReport, True)
            ShowAllDayAppointmentsInTimeCells = GetRegistryValue(BOO, STR_ShowAllDayAppointmentsInTimeCells, False)
            ShowAppointmentBookOnStartup = GetRegistryValue(BOO, STR_ShowAppointmentBookOnStartup, True)
            ShowApptNotesInApptBook = GetRegistryValue(BOO, STR_ShowApptNotesInApptBook, False)
            ShowAvailablePractitionersOnly = GetRegistryValue(BOO, STR_ShowAvailablePractitionersOnly, False)
            ShowBodyChart = GetRegistryValue(BOO, STR_ShowBodyChart, False)
            ShowClientDetailsOnStartup = GetRegistryValue(BOO, STR_ShowClientDetailsOnStartup, False)
            ShowClientImages = GetRegistryValue(BOO, STR_ShowClientImages, False)
            ShowClientPhonesInApptBook = GetRegistryValue(BOO, STR_ShowClientPhonesInApptBook, False)
            ShowImagesInApptBook = GetRegistryValue(BOO, STR_ShowImagesInApptBook, True)
            ShowLegendInStatsCharts = GetRegistryValue(BOO, STR_ShowLegendInStatsCharts, True)
            ShowOutstandingBalance = GetRegistryValue(BOO, STR_ShowOutstandingBalance, False)
            ShowReferralCount = GetRegistryValue(BOO, STR_ShowReferralCount, True)
            ShowTopN = GetRegistryValue(INT, STR_ShowTopN, 1)
            Skin = GetRegistryValue(STR, STR_Skin, "Blue")
            If GetRegistryValue(STR, STR_SMSAUPassword, "").Equals(String.Empty) Then
                SMSAUPassword = ""
            Else
                SMSAUPassword = Decrypt(GetRegistryValue(STR, STR_SMSAUPassword, ""), True)
            End If
            ' The SMS user name is also encrypted at rest, unlike the SMTP user name below, which
            ' is stored as plain text.
            If GetRegistryValue(STR, STR_SMSAUUsername, "").Equals(String.Empty) Then
                SMSAUUsername = ""
            Else
                SMSAUUsername = Decrypt(GetRegistryValue(STR, STR_SMSAUUsername, ""), True)
            End If
            SMSBalanceThreshold = GetRegistryValue(INT, STR_SMSBalanceThreshold, 10)
            SMSGlobalReplies = GetRegistryValue(INT, STR_SMSGlobalReplies, 0)
            SMSHeader = GetRegistryValue(STR, STR_SMSHeader, "vellaLix")
            If GetRegistryValue(STR, STR_SMTPPassword, "").Equals(String.Empty) Then
                SMTPPassword = ""
            Else
                SMTPPassword = Decrypt(GetRegistryValue(STR, STR_SMTPPassword, ""), True)
            End If
            SMTPUsername = GetRegistryValue(STR, STR_SMTPUsername, "")
            ' SMTP defaults are port 25, no SSL, a 15-second timeout and no server.
            SMTPPort = GetRegistryValue(INT, STR_SMTPPort, 25)
            SMTPUseSSL = GetRegistryValue(BOO, STR_SMTPUseSSL, False)
            SMTPTimeout = GetRegistryValue(INT, STR_SMTPTimeout, 15)
            SMTPServer = GetRegistryValue(STR, STR_SMTPServer, "")
            StatusIDDefault = GetRegistryValue(INT, STR_StatusIDDefault, 2)
            ' The sync password and the sync user name are both encrypted at rest.
            If GetRegistryValue(STR, STR_SyncP, "").Equals(String.Empty) Then
                SyncP = ""
            Else
                SyncP = Decrypt(GetRegistryValue(STR, STR_SyncP, ""), True)
            End If

            If GetRegistryValue(STR, STR_SyncU, "").Equals(String.Empty) Then
                SyncU = ""
            Else
                SyncU = Decrypt(GetRegistryValue(STR, STR_SyncU, ""), True)
            End If
            SyncTransport = GetRegistryValue(STR, STR_SyncTransport, "")
            TemplateLocation = GetRegistryValue(STR, STR_TemplateLocation, "")
            ThirdPartyInvoiceFile = GetRegistryValue(STR, STR_ThirdPartyInvoiceFile, "")
            ' Read with the STR tag and converted to Decimal on assignment. The Integer default 15
            ' is converted the same way.
            TimeRulerScale = GetRegistryValue(STR, STR_TimeRulerScale, 15)
            TimeRulerScaleShowMinutes = GetRegistryValue(BOO, STR_TimeRulerScaleShowMinutes, False)
            UseConsultTypeColours = GetRegistryValue(BOO, STR_UseConsultTypeColours, True)
            UsePersonalClientLayout = GetRegistryValue(INT, STR_UsePersonalClientLayout, 1)
            UserCurrentLocation = GetRegistryValue(INT, STR_UserCurrentLocation, 0)
            UserEmailAddress = GetRegistryValue(STR, STR_UserEmailAddress, "")
            UserFiles = GetRegistryValue(STR, STR_UserFiles, "")
            VerboseLogging = GetRegistryValue(BOO, STR_VerboseLogging, False)
            WatermarkText = GetRegistryValue(STR, STR_WatermarkText, "Invoice")
            WebServiceEndPoint = GetRegistryValue(STR, STR_WebServiceEndPoint, "https://sync.example/SyncService/MPWebSyncContract.svc")
            ' Work hours are stored as text and converted to DateTime on assignment. "08:00"
            ' becomes a DateTime whose time is 08:00 and whose date part is the minimum date.
            ' SaveSettings writes the values back with CStr.
            WorkHoursStart = GetRegistryValue(STR, STR_WorkHoursStart, "08:00")
            WorkHoursEnd = GetRegistryValue(STR, STR_WorkHoursEnd, "18:00")
            WorkWeekIncSaturday = GetRegistryValue(BOO, STR_WorkWeekIncSaturday, False)
            WorkWeekIncSunday = GetRegistryValue(BOO, STR_WorkWeekIncSunday, False)
            ClientSearchPreference = GetRegistryValue(INT, STR_ClientSearchPreference, 0)
            HIServiceCertificateThumbprint = GetRegistryValue(STR, STR_HIServiceCertificateThumbprint, "")
            MyHealthRecordServiceCertificateThumbprint = GetRegistryValue(STR, STR_MyHealthRecordServiceCertificateThumbprint, "")
            MedicareCertificateThumbprint = GetRegistryValue(STR, STR_MedicareCertificateThumbPrint, "")
            HealthLinkActive = GetRegistryValue(BOO, STR_HealthLinkActive, False)
            MedicalObjectsNameSpaceID = GetRegistryValue(STR, STR_MedicalObjectsNameSpaceID, "")
            MedicalObjectsUniversalID = GetRegistryValue(STR, STR_MedicalObjectsUniversalID, "")
            CapricornServerAddress = GetRegistryValue(STR, STR_CapricornServerAddress, "")
            CapricornHTTPPort = GetRegistryValue(STR, STR_CapricornHTTPPort, "2511")
            ClaimingAPIVersion = GetRegistryValue(STR, STR_ClaimingAPIVersion, "v1")
            ' BodyChartFolder is derived, not stored. With no default chart it is the
            ' application's startup folder; otherwise it is the folder of the chart file, so
            ' "C:\Charts\front.png" gives "C:\Charts". GetFileInfo does not need the file to
            ' exist, but a malformed path throws and ends the load.
            If DefaultBodyChart.Equals(String.Empty) Then
                BodyChartFolder = Application.StartupPath
            Else
                BodyChartFolder = My.Computer.FileSystem.GetFileInfo(DefaultBodyChart).DirectoryName
            End If
            SMSProvider = GetRegistryValue(STR, STR_SMSProvider, "MessageMedia")
            If GetRegistryValue(STR, STR_SMSCentralPassword, "").Equals(String.Empty) Then
                SMSCentralPassword = ""
            Else
                SMSCentralPassword = Decrypt(GetRegistryValue(STR, STR_SMSCentralPassword, ""), True)
            End If
            SMSCentralUsername = GetRegistryValue(STR, STR_SMSCentralUsername, "")
            ReferralNetCertificateThumbprint = GetRegistryValue(STR, STR_ReferralNetCertificateThumbprint, "")
            DisableAllReplies = GetRegistryValue(BOO, STR_DisableAllReplies, False)
            OnlineAppointmentSyncPeriod = GetRegistryValue(INT, STR_OnlineAppointmentSyncPeriod, 10)
            OnlineBookingDatabase = GetRegistryValue(STR, STR_OnlineBookingDatabase, "")
            ' This password is read without Decrypt, and SaveSettings writes it without Encrypt,
            ' so the two methods must change together if that ever changes.
            OnlineBookingPassword = GetRegistryValue(STR, STR_OnlineBookingPassword, "")
            OnlineBookingServer = GetRegistryValue(STR, STR_OnlineBookingServer, "")
            OnlineBookingUserName = GetRegistryValue(STR, STR_OnlineBookingUserName, "")
            OnlinePractitionerScheduleUpdate = GetRegistryValue(INT, STR_OnlinePractitionerScheduleUpdate, 6)
            ' The two credentials here are encrypted at rest and decrypted with the same True flag
            ' as the others.
            If GetRegistryValue(STR, STR_MYOBUsername, "").Equals(String.Empty) Then
                MYOBUsername = ""
            Else
                MYOBUsername = Decrypt(GetRegistryValue(STR, STR_MYOBUsername, ""), True)
            End If
            If GetRegistryValue(STR, STR_MYOBPassword, "").Equals(String.Empty) Then
                MYOBPassword = ""
            Else
                MYOBPassword = Decrypt(GetRegistryValue(STR, STR_MYOBPassword, ""), True)
            End If
            MYOBFileID = GetRegistryValue(STR, STR_MYOBFileID, "")
            MYOBFileName = GetRegistryValue(STR, STR_MYOBFileName, "")
            MYOBUri = GetRegistryValue(STR, STR_MYOBUri, "")
            MYOBCloud = GetRegistryValue(BOO, STR_MYOBCloud, False)
            ShowDeletedVoidedTransactions = GetRegistryValue(BOO, STR_ShowDeletedVoidedTransactions, False)
            ' Read under the stored names "StatementLocation" and "StatementLocationAddress".
            StatementTemplate = GetRegistryValue(STR, STR_StatementTemplate, "")
            StatementLocationID = GetRegistryValue(INT, STR_StatementLocationID, 0)
            TyroSiteReference = GetRegistryValue(STR, STR_TyroSiteReference, "")
            ShowCalendarButtons = GetRegistryValue(BOO, STR_ShowCalendarButtons, True)
            ShowCalendarNavigationTabs = GetRegistryValue(BOO, STR_ShowCalendarNavigationTabs, False)
            ' The update site address and user name have fixed defaults when nothing is stored.
            FTPSiteAddress = GetRegistryValue(STR, STR_FTPSiteAddress, "ftp://updates.example")
            FTPUsername = GetRegistryValue(STR, STR_FTPUsername, "mbs")
            ' An empty stored FTP password gives a fixed default instead of "". SaveSettings
            ' encrypts and stores that default on the next save.
            If GetRegistryValue(STR, STR_FTPPassword, "").Equals(String.Empty) Then
                FTPPassword = "FTP_PASSWORD_PLACEHOLDER"
            Else
                FTPPassword = Decrypt(GetRegistryValue(STR, STR_FTPPassword, ""), True)
            End If
            LowGraphicsMode = GetRegistryValue(BOO, STR_LowGraphicsMode, False)
            MessageMediaUsername = GetRegistryValue(STR, STR_MessageMediaUsername, "")
            MessageMediaCheckReplies = GetRegistryValue(BOO, STR_MessageMediaCheckReplies, False)
            MessageMediaCreditWarning = GetRegistryValue(BOO, STR_MessageMediaCreditWarning, False)
            ' The credit warning threshold defaults to 100 credits, and the warning flags default
            ' to off.
            MessageMediaCreditWarningCredits = GetRegistryValue(INT, STR_MessageMediaCreditWarningCredits, 100)
            MessageMediaAppointmentBookCreditWarning = GetRegistryValue(BOO, STR_MessageMediaAppointmentBookCreditWarning, False)
            QuoteTemplate = GetRegistryValue(STR, STR_QuoteTemplate, "")

            ' In debug mode, appends "Load Complete" to the desktop log so the log shows that the
            ' load reached the end. No line break is added after it.
            If DebugMode Then My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "\MPSettingsLog.txt", "Load Complete", True)
            ' Set only after every assignment above has succeeded.
            LoadSettings = True
        Catch ex As Exception
            ' Any failure lands here, whether from a bad conversion, a failed decrypt or the
            ' folder fallback. The exception is dropped, and the caller sees only False.
            LoadSettings = False
        End Try
    End Function

    ''' <summary>
    ''' Fetches the stored text for a key through MPLicense.Config.GetRegistryValue and converts it
    ''' according to the SystemType tag. Nothing or "" returns DefaultValue untouched, so the
    ''' default's own type reaches the caller, for example the string "1" or Color.Red. STR and
    ''' unknown tags return the text, BOO maps yes/no words, INT uses CInt, "Decimal" uses CDec and
    ''' COL uses Color.FromName. CInt or CDec on non-numeric text throws InvalidCastException to the
    ''' caller.
    ''' </summary>
    Public Shared Function GetRegistryValue(SystemType As String, KeyToRetrieve As String, DefaultValue As Object) As Object
        Dim x As String = MPLicense.Config.GetRegistryValue(KeyToRetrieve)
        ' The key name is logged before conversion, so when a conversion fails, the last logged
        ' key is the one that failed.
        If DebugMode Then My.Computer.FileSystem.WriteAllText(My.Computer.FileSystem.SpecialDirectories.Desktop & "\MPSettingsLog.txt", KeyToRetrieve & vbCrLf, True)

        If Not String.IsNullOrEmpty(x) Then
            Select Case SystemType
                Case STR
                    Return x
                Case BOO
                    ' Matching is case-insensitive through ToLower: "TRUE", "Yes" and "1" give
                    ' True, and "False", "NO" and "0" give False.
                    Select Case x.ToLower
                        Case "true", "yes", "1"
                            Return True
                        Case "false", "no", "0"
                            Return False
                        Case Else
                            ' Any other word returns String.Empty instead of the default.
                            ' Assigning that to a Boolean property throws, so a stray stored value
                            ' makes LoadSettings return False.
                            Return String.Empty
                    End Select
                Case INT

                    ' CInt rounds fractional text to the nearest even integer, so "2.5" gives 2
                    ' and "3.5" gives 4. Text such as "abc" throws.
                    Return CInt(x)
                Case "Decimal"
                    Return CDec(x)
                Case COL
                    ' Color.FromName accepts known colour names such as "Red". An unknown name
                    ' still returns a Color that carries the name, with all ARGB components 0.
                    Return Color.FromName(x)
                Case Else
                    Return x
            End Select
        Else
            ' The default is returned as given, without conversion by the tag.
            Return DefaultValue
        End If
    End Function

    ''' <summary>
    ''' Forwards the key and text to MPLicense.Config.SetRegistryValue. Callers that pass Boolean or
    ''' Integer values rely on implicit conversion to String, which gives the same "True"/"False" or
    ''' digit text as ToString.
    ''' </summary>
    Public Shared Sub SetRegistryValue(KeyToSet As String, ValueToSet As String)
        MPLicense.Config.SetRegistryValue(KeyToSet, ValueToSet)
    End Sub

    ''' <summary>
    ''' Writes the settings back as text one key at a time, encrypting credentials with Encrypt(...,
    ''' True). Returns 0 on success, or -1 at the first exception after showing its message. Keys
    ''' written before a failure stay written, so storage can hold a mix of old and new values.
    ''' CountryCode, GSTRate, PracticeName, BodyChartFolder and the terminal IDs are not written
    ''' here.
    ''' </summary>
    Public Function SaveSettings() As Integer
        Try

            SetRegistryValue(STR_ABN, ABN)

            SetRegistryValue(STR_AllowConflictingAppointments, AllowConflictingAppointments.ToString)
            SetRegistryValue(STR_AllowClientSearchResultInTwoRows, AllowClientSearchResultInTwoRows.ToString)
            SetRegistryValue(STR_AllowAppointmentChangeConfirmation, AllowAppointmentChangeConfirmation.ToString)
            SetRegistryValue(STR_AllowPostDatedAppointments, AllowPostDatedAppointments.ToString)
            SetRegistryValue(STR_AppointmentDefaultDuration, AppointmentDefaultDuration.ToString)
            SetRegistryValue(STR_ApptCheckFreq, ApptCheckFreq.ToString)
            SetRegistryValue(STR_ArgusActive, ArgusActive.ToString)
            SetRegistryValue(STR_SecureMessageNotifications, SecureMessageNotifications.ToString)
            SetRegistryValue(STR_SecureMessageIncomingFolder, SecureMessagesIncomingFolder)
            SetRegistryValue(STR_ArgusServerHostname, ArgusServerHostname)
            SetRegistryValue(STR_ArgusServerPort, ArgusServerPort)
            SetRegistryValue(STR_ArgusClientUsername, ArgusClientUsername)
            ' An empty password is stored as "", which LoadSettings maps back to "" without
            ' calling Decrypt.
            If Not String.IsNullOrEmpty(ArgusClientPassword) Then SetRegistryValue(STR_ArgusClientPassword, Encrypt(ArgusClientPassword, True)) Else SetRegistryValue(STR_ArgusClientPassword, "")
            SetRegistryValue(STR_CalendarTimespanDefault, CalendarTimespanDefault.ToString)
            ' ToKnownColor().ToString() stores the colour's known name, so Color.Red becomes
            ' "Red", which GetRegistryValue turns back into a Color with Color.FromName.
            SetRegistryValue(STR_CancelledAppointmentColor, CancelledAppointmentColor.ToKnownColor.ToString)
            SetRegistryValue(STR_CheckForUpdatesOnStartup, CheckForUpdatesOnStartup.ToString)
            SetRegistryValue(STR_ClientNameLastFirst, ClientNameLastFirst.ToString)
            SetRegistryValue(STR_ClientNotesDateTimeInsertion, ClientNotesDateTimeInsertion)
            SetRegistryValue(STR_ComputerSyncs, ComputerSyncs.ToString)
            SetRegistryValue(STR_DailyDocSync, DailyDocSync.ToString)
            ' Normalises the time text: CDate parses it and Format writes 24-hour hours and
            ' minutes, so "2:10 PM" is stored as "14:10". Unparseable text throws here, and
            ' SaveSettings returns -1.
            SetRegistryValue(STR_DailyDocSyncTime, Format(CDate(DailyDocSyncTime), "HH:mm"))
            SetRegistryValue(STR_DatabaseBackupLocation, DatabaseBackupLocation)
            SetRegistryValue(STR_DefaultBodyChart, DefaultBodyChart)
            SetRegistryValue(STR_DefaultFileSaveLocation, DefaultFileSaveLocation)
            SetRegistryValue(STR_DefaultDateFormat, DefaultDateFormat)
            SetRegistryValue(STR_DictionaryLocation, DictionaryLocation)
            SetRegistryValue(STR_DisplayInvoiceWatermark, DisplayInvoiceWatermark.ToString)
            SetRegistryValue(STR_DisplayWorkHoursOnly, DisplayWorkHoursOnly.ToString)
            SetRegistryValue(STR_Domain, Domain)
            SetRegistryValue(STR_DoNotPromptOnShutdown, DoNotPromptOnShutdown.ToString)
            SetRegistryValue(STR_EnableScannerLogging, EnableScannerLogging.ToString)
            SetRegistryValue(STR_FileUploadOnly, FileUploadOnly.ToString)

            SetRegistryValue(STR_IncludeInactiveClientsInClientList, IncludeInactiveClientsInClientList.ToString)
            SetRegistryValue(STR_IncludeOtherInTopN, IncludeOtherInTopN.ToString)
            SetRegistryValue(STR_InstallLocation, InstallLocation)
            SetRegistryValue(STR_InvoiceFile, InvoiceFile)
            ' A Boolean passed without ToString. Implicit conversion produces the same
            ' "True"/"False" text.
            SetRegistryValue(STR_InvoicesUseClientID, InvoicesUseClientID)
            SetRegistryValue(STR_InvoiceTemplateLocation, InvoiceTemplateLocation)
            SetRegistryValue(STR_IsNetworkServer, IsNetworkServer.ToString)
            SetRegistryValue(STR_LastBackupDateTime, LastBackupDateTime)
            SetRegistryValue(STR_LocalDBName, LocalDBName)
            ' Encrypted before storing. An empty password is stored as "", which LoadSettings then
            ' replaces with its fixed default.
            If Not String.IsNullOrEmpty(LocalDBPassword) Then
                Dim x As String = Encrypt(LocalDBPassword, True)
                SetRegistryValue(STR_LocalDBPassword, x)
            Else
                SetRegistryValue(STR_LocalDBPassword, "")
            End If
            SetRegistryValue(STR_LocalDBUsername, LocalDBUsername)
            SetRegistryValue(STR_LocalDocumentFolder, LocalDocumentFolder)
            SetRegistryValue(STR_LocalSQLServer, LocalSQLServer)
            SetRegistryValue(STR_MedicalObjectsActive, MedicalObjectsActive.ToString)
            SetRegistryValue(STR_MedicalObjectsDropFolder, MedicalObjectsDropFolder)
            SetRegistryValue(STR_MYOBExportDateFormat, MYOBExportDateFormat)
            SetRegistryValue(STR_NetworkDBName, NetworkDBName)
            If Not String.IsNullOrEmpty(NetworkDBPassword) Then
                Dim x As String = Encrypt(NetworkDBPassword, True)
                SetRegistryValue(STR_NetworkDBPassword, x)
            Else
                SetRegistryValue(STR_NetworkDBPassword, "")
            End If
            SetRegistryValue(STR_NetworkDBUsername, NetworkDBUsername)
            SetRegistryValue(STR_NetworkSQLServer, NetworkSQLServer)
            SetRegistryValue(STR_NotificationSound, NotificationSound)
            SetRegistryValue(STR_OutlookCalendarPath, OutlookCalendarPath)
            ' Integer values are converted implicitly to their digit text.
            SetRegistryValue(STR_OutlookSyncDaysAfter, OutlookSyncDaysAfter)
            SetRegistryValue(STR_OutlookSyncDaysBefore, OutlookSyncDaysBefore)
            SetRegistryValue(STR_PaymentTemplate, PaymentTemplate)
            SetRegistryValue(STR_PKICertificateEmail, PKICertificateEmail)
            SetRegistryValue(STR_PlayNotificationSound, PlayNotificationSound)
            SetRegistryValue(STR_PracticeLogoFile, PracticeLogoFile)
            SetRegistryValue(STR_HolidayLocation, HolidayLocation)
            SetRegistryValue(STR_HolidayFile, HolidayFile)
            ' Written under the key whose name ends in a space.
            SetRegistryValue(BOO_ShowOutlookHolidaysInAppointmentBook, ShowOutlookHolidaysInAppointmentBook)
            SetRegistryValue(STR_PracticeHPIO, PracticeHPIO)

            SetRegistryValue(STR_PracticeType, PracticeType.ToString)
            SetRegistryValue(STR_PreferredDocType, PreferredDocType)
            SetRegistryValue(STR_PreferredExcelSaveType, PreferredExcelSaveType)
            SetRegistryValue(STR_PsychDietCalculations, PsychDietCalculations.ToString)
            SetRegistryValue(STR_ReferralNetActive, ReferralNetActive.ToString)
            SetRegistryValue(STR_ReferralNetID, ReferralNetID)
            SetRegistryValue(STR_ReferralNetOutgoingFolder, ReferralNetOutgoingFolder)
            If Not String.IsNullOrEmpty(ReferralNetPassword) Then
                Dim x As String = Encrypt(ReferralNetPassword, True)
                SetRegistryValue(STR_ReferralNetPassword, x)
            Else
                SetRegistryValue(STR_ReferralNetPassword, "")
            End If
            SetRegistryValue(STR_RemoteDocumentPath, RemoteDocumentPath)
            SetRegistryValue(STR_RunStartupWizard, RunStartupWizard)
            SetRegistryValue(STR_ScannerName, ScannerName)
            SetRegistryValue(STR_SendErrorReport, SendErrorReport.ToString)
            SetRegistryValue(STR_ShowAllDayAppointmentsInTimeCells, ShowAllDayAppointmentsInTimeCells.ToString)
            SetRegistryValue(STR_ShowAppointmentBookOnStartup, ShowAppointmentBookOnStartup.ToString)
            SetRegistryValue(STR_ShowApptNotesInApptBook, ShowApptNotesInApptBook.ToString)
            SetRegistryValue(STR_ShowAvailablePractitionersOnly, ShowAvailablePractitionersOnly.ToString)
            SetRegistryValue(STR_ShowClientDetailsOnStartup, ShowClientDetailsOnStartup.ToString)
            SetRegistryValue(STR_ShowClientImages, ShowClientImages.ToString)
            SetRegistryValue(STR_ShowClientPhonesInApptBook, ShowClientPhonesInApptBook.ToString)
            SetRegistryValue(STR_ShowBodyChart, ShowBodyChart.ToString)
            SetRegistryValue(STR_ShowImagesInApptBook, ShowImagesInApptBook.ToString)
            SetRegistryValue(STR_ShowLegendInStatsCharts, ShowLegendInStatsCharts.ToString)
            SetRegistryValue(STR_ShowOutstandingBalance, ShowOutstandingBalance.ToString)
            SetRegistryValue(STR_ShowReferralCount, ShowReferralCount.ToString)
            SetRegistryValue(STR_ShowTopN, ShowTopN.ToString)
            SetRegistryValue(STR_Skin, Skin)
            If Not String.IsNullOrEmpty(SMSAUPassword) Then
                Dim x As String = Encrypt(SMSAUPassword, True)
                SetRegistryValue(STR_SMSAUPassword, x)
            Else
                SetRegistryValue(STR_SMSAUPassword, "")
            End If
            ' This check reads Length, so SMSAUUsername must not be Nothing here. A Nothing value
            ' throws, and SaveSettings shows the error and returns -1 at this point.
            If SMSAUUsername.Length > 0 Then
                Dim x As String = Encrypt(SMSAUUsername, True)
                SetRegistryValue(STR_SMSAUUsername, x)
            Else
                SetRegistryValue(STR_SMSAUUsername, "")
            End If
            SetRegistryValue(STR_SMSBalanceThreshold, SMSBalanceThreshold.ToString)
            SetRegistryValue(STR_SMSGlobalReplies, SMSGlobalReplies.ToString)
            SetRegistryValue(STR_SMSHeader, SMSHeader)
            If Not String.IsNullOrEmpty(SMTPPassword) Then
                Dim x As String = Encrypt(SMTPPassword, True)
                SetRegistryValue(STR_SMTPPassword, x)
            Else
                SetRegistryValue(STR_SMTPPassword, "")
            End If
            SetRegistryValue(STR_SMTPPort, SMTPPort.ToString)
            SetRegistryValue(STR_SMTPServer, SMTPServer)
            SetRegistryValue(STR_SMTPTimeout, SMTPTimeout.ToString)
            SetRegistryValue(STR_SMTPUsername, SMTPUsername)
            SetRegistryValue(STR_SMTPUseSSL, SMTPUseSSL.ToString)
            SetRegistryValue(STR_StatusIDDefault, StatusIDDefault.ToString)
            ' Stores the folder LoadSettings settled on, including the application-data fallback.
            SetRegistryValue(STR_SyncLog, SyncLog)
            If Not String.IsNullOrEmpty(SyncP) Then
                Dim x As String = Encrypt(SyncP, True)
                SetRegistryValue(STR_SyncP, x)
            Else
                SetRegistryValue(STR_SyncP, "")
            End If
            SetRegistryValue(STR_SyncTransport, SyncTransport)
            If Not String.IsNullOrEmpty(SyncU) Then
                Dim x As String = Encrypt(SyncU, True)
                SetRegistryValue(STR_SyncU, x)
            Else
                SetRegistryValue(STR_SyncU, "")
            End If
            SetRegistryValue(STR_TemplateLocation, TemplateLocation)
            SetRegistryValue(STR_ThirdPartyInvoiceFile, ThirdPartyInvoiceFile)
            SetRegistryValue(STR_TimeRulerScale, TimeRulerScale.ToString)
            SetRegistryValue(STR_TimeRulerScaleShowMinutes, TimeRulerScaleShowMinutes.ToString)
            SetRegistryValue(STR_UseConsultTypeColours, UseConsultTypeColours.ToString)
            SetRegistryValue(STR_UsePersonalClientLayout, UsePersonalClientLayout.ToString)
            SetRegistryValue(STR_UserCurrentLocation, UserCurrentLocation.ToString)
            SetRegistryValue(STR_UserEmailAddress, UserEmailAddress)
            SetRegistryValue(STR_UserFiles, UserFiles)
            SetRegistryValue(STR_VerboseLogging, VerboseLogging.ToString)
            SetRegistryValue(STR_WatermarkText, WatermarkText)
            SetRegistryValue(STR_WebServiceEndPoint, WebServiceEndPoint)
            ' CStr on a DateTime whose date part is the minimum date gives only the time text,
            ' which LoadSettings converts back to DateTime on the next load.
            SetRegistryValue(STR_WorkHoursStart, CStr(WorkHoursStart))
            SetRegistryValue(STR_WorkHoursEnd, CStr(WorkHoursEnd))
            SetRegistryValue(STR_WorkWeekIncSaturday, WorkWeekIncSaturday.ToString)
            SetRegistryValue(STR_WorkWeekIncSunday, WorkWeekIncSunday.ToString)
            SetRegistryValue(STR_ClientSearchPreference, ClientSearchPreference.ToString)
            SetRegistryValue(STR_HIServiceCertificateThumbprint, HIServiceCertificateThumbprint)
            SetRegistryValue(STR_MyHealthRecordServiceCertificateThumbprint, MyHealthRecordServiceCertificateThumbprint)
            SetRegistryValue(STR_MedicareCertificateThumbPrint, MedicareCertificateThumbprint)
            SetRegistryValue(STR_MedicalObjectsCertificateThumbPrint, MedicalObjectsCertificateThumbprint)
            SetRegistryValue(STR_HealthLinkActive, HealthLinkActive.ToString)
            SetRegistryValue(STR_MedicalObjectsNameSpaceID, MedicalObjectsNameSpaceID)
            SetRegistryValue(STR_MedicalObjectsUniversalID, MedicalObjectsUniversalID)
            SetRegistryValue(STR_CapricornServerAddress, CapricornServerAddress)
            SetRegistryValue(STR_CapricornHTTPPort, CapricornHTTPPort)
            SetRegistryValue(STR_ClaimingAPIVersion, ClaimingAPIVersion)
            SetRegistryValue(STR_SMSProvider, SMSProvider)
            SetRegistryValue(STR_SMSCentralUsername, SMSCentralUsername)
            If Not String.IsNullOrEmpty(SMSCentralPassword) Then
                Dim x As String = Encrypt(SMSCentralPassword, True)
                SetRegistryValue(STR_SMSCentralPassword, x)
            Else
                SetRegistryValue(STR_SMSCentralPassword, "")
            End If
            SetRegistryValue(STR_ReferralNetCertificateThumbprint, ReferralNetCertificateThumbprint)
            ' A Boolean passed directly and converted implicitly to "True" or "False".
            SetRegistryValue(STR_DisableAllReplies, DisableAllReplies)
            SetRegistryValue(STR_OnlineAppointmentSyncPeriod, OnlineAppointmentSyncPeriod.ToString)
            SetRegistryValue(STR_OnlineBookingDatabase, OnlineBookingDatabase)
            ' Stored as plain text, matching the plain read in LoadSettings.
            SetRegistryValue(STR_OnlineBookingPassword, OnlineBookingPassword)
            SetRegistryValue(STR_OnlineBookingServer, OnlineBookingServer)
            SetRegistryValue(STR_OnlineBookingUserName, OnlineBookingUserName)
            SetRegistryValue(STR_OnlinePractitionerScheduleUpdate, OnlinePractitionerScheduleUpdate.ToString)
            If Not String.IsNullOrEmpty(MYOBUsername) Then
                Dim x As String = Encrypt(MYOBUsername, True)
                SetRegistryValue(STR_MYOBUsername, x)
            Else
                SetRegistryValue(STR_MYOBUsername, "")
            End If
            If Not String.IsNullOrEmpty(MYOBPassword) Then
                Dim x As String = Encrypt(MYOBPassword, True)
                SetRegistryValue(STR_MYOBPassword, x)
            Else
                SetRegistryValue(STR_MYOBPassword, "")
            End If
            SetRegistryValue(STR_MYOBFileID, MYOBFileID)
            SetRegistryValue(STR_MYOBFileName, MYOBFileName)
            SetRegistryValue(STR_MYOBUri, MYOBUri)
            SetRegistryValue(STR_MYOBCloud, MYOBCloud)
            SetRegistryValue(STR_ShowDeletedVoidedTransactions, ShowDeletedVoidedTransactions)
            ' Written under "StatementLocation" and "StatementLocationAddress", the same names
            ' LoadSettings reads.
            SetRegistryValue(STR_StatementTemplate, StatementTemplate)
            SetRegistryValue(STR_StatementLocationID, StatementLocationID)
            SetRegistryValue(STR_TyroSiteReference, TyroSiteReference)
            SetRegistryValue(STR_ShowCalendarButtons, ShowCalendarButtons.ToString)
            SetRegistryValue(STR_ShowCalendarNavigationTabs, ShowCalendarNavigationTabs.ToString)
            SetRegistryValue(STR_FTPSiteAddress, FTPSiteAddress)
            SetRegistryValue(STR_FTPUsername, FTPUsername)
            If Not String.IsNullOrEmpty(FTPPassword) Then
                Dim x As String = Encrypt(FTPPassword, True)
                SetRegistryValue(STR_FTPPassword, x)
            Else
                SetRegistryValue(STR_FTPPassword, "")
            End If
            SetRegistryValue(STR_LowGraphicsMode, LowGraphicsMode)
            SetRegistryValue(STR_MessageMediaUsername, MessageMediaUsername)
            SetRegistryValue(STR_MessageMediaCheckReplies, MessageMediaCheckReplies)
            SetRegistryValue(STR_MessageMediaCreditWarning, MessageMediaCreditWarning)
            SetRegistryValue(STR_MessageMediaCreditWarningCredits, MessageMediaCreditWarningCredits)
            SetRegistryValue(STR_MessageMediaAppointmentBookCreditWarning, MessageMediaAppointmentBookCreditWarning)
            SetRegistryValue(STR_QuoteTemplate, QuoteTemplate)

        Catch ex As Exception
            ' Shows the exception text in a message box and waits until it is dismissed before
            ' returning -1.
            MsgBox(ex.Message(), , "Error saving Settings")
            SaveSettings = -1
            Exit Function
        End Try
        ' Reached only when the Try block finishes without an exception.
        SaveSettings = 0
    End Function

End Class
