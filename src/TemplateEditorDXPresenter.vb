' Presents a letter-template editor: it fills an ITemplateEditorTX view with the lists and data
' needed to merge client letters, then records or emails the finished documents. The constructor
' calls Init, which loads the merge-field lists (built mostly from queries that return structure
' but no rows), the template files in the view's template folder, the clients and the snippet
' categories, and pushes each into the view. When a client, and optionally an appointment, is
' chosen, GetLetterData queries the appointment, practitioner, referral, history, address, email
' and phone data and hands each table or collection to the view. RecordLetterSent saves a file as
' a client Document through a ClientDocumentAddPresenter that is given this object as its
' IClientDocumentAdd, and the EMail methods send the view's attachment to the collected
' recipients. Most lookups open their own UnitOfWork on the default XPO data layer, while _uow is
' shared and is replaced by GetLetterData.
Imports DevExpress.Xpo
Imports DevExpress.Data.Filtering
Imports vellaLix.Data
Imports DevExpress.XtraEditors
Imports System.Configuration
Imports System.IO
Imports MPLicense

''' <summary>
''' Implements IClientDocumentAdd so the ClientDocumentAddPresenter created in Init, which is handed
''' Me, works against the Document, DocumentLogPath and ClientList members below.
''' </summary>
Public Class TemplateEditorDXPresenter
    Implements IClientDocumentAdd

#Region "Form Members"
    ''' <summary>
    ''' Shared unit of work, exposed as the uow property and read by GetClientPractitioner;
    ''' GetLetterData replaces it, after which the client history and client collections given to
    ''' the view belong to the new one.
    ''' </summary>
    Private _uow As UnitOfWork
    Private _snippetList As XPCollection(Of SnippetCategory)
    Private _view As ITemplateEditorTX
    ''' <summary>
    ''' Rebuilt by GetLetterTemplateList with columns ID, Report and ReportPath.
    ''' </summary>
    Private _letterTemplateList As DataTable
    Private _clientAppointmentList As XPDataView
    ''' <summary>
    ''' Does the actual document save; created once in Init with the view's user ID.
    ''' </summary>
    Private docPresenter As ClientDocumentAddPresenter
    ''' <summary>
    ''' {0} is an appointment GUID and {1} a practitioner user ID. Derived table X returns the
    ''' appointment with its location, postcode, suburb and state; when no appointment has GUID {0},
    ''' the second half of the UNION yields one placeholder row of nulls and empty strings instead.
    ''' Y returns the practitioner's details plus a provider number: the first active, non-empty
    ''' ProviderNumber for that user whose location is '&lt;All&gt;' or the appointment's location,
    ''' ordered by Location descending. X and Y are cross joined, so one X row and one Y row give
    ''' one merged row.
    ''' </summary>
    Private _strSQL_ApptBase As String = "SELECT X.*, Y.* " +
                                         "from (SELECT   TM1.AppointmentGUID, " +
                                         "TM1.AppointmentStartTime, " +
                                         "TM1.AppointmentDate, " +
                                         "DATEDIFF(mi, TM1.AppointmentStartTime, TM1.AppointmentEndTime) AS AppointmentDuration, " +
                                         "TM1.LabelID, " +
                                         "T6.Location, " +
                                         "T6.LocationAddressLine1, " +
                                         "T6.LocationAddressLine2, " +
                                         "T6.PostcodeGUID, " +
                                         "T7.Postcode AS LocationPostcode, " +
                                         "T6.LocationPhone, " +
                                         "T6.LocationEmail, " +
                                         "T6.LocationFax,  " +
                                         "T7.Suburb AS LocationSuburb, " +
                                         "TM1.ClientGUID, " +
                                         "T2.ClientLastUpdatedBy, " +
                                         "T8.StateRegion AS LocationState " +
                                         "FROM  StateRegion AS T8  " +
                                         "RIGHT OUTER JOIN Postcode AS T7 ON T8.StateID = T7.StateID  " +
                                         "RIGHT OUTER JOIN Appointments AS TM1  " +
                                         "INNER JOIN Client AS T2 ON T2.ClientGUID = TM1.ClientGUID  " +
                                         "INNER JOIN Locations AS T6 ON T6.LocationID = TM1.LabelID  " +
                                         "ON T7.PostcodeGUID = T6.PostcodeGUID  " +
                                         "WHERE TM1.AppointmentGUID = '{0}' " +
                                         "UNION SELECT null as AppointmentGUID, " +
                                         "null as AppointmentStartTime, " +
                                         "null as AppointmentDate, " +
                                         "null AS AppointmentDuration, " +
                                         "'' AS LabelID,  " +
                                         "'' AS Location, " +
                                         "'' AS LocationAddressLine1, " +
                                         "'' AS LocationAddressLine2, " +
                                         "null AS PostcodeGUID, " +
                                         "'' AS LocationPostcode, " +
                                         "'' AS LocationPhone, " +
                                         "'' AS LocationEmail, " +
                                         "'' AS LocationFax,   " +
                                         "'' AS LocationSuburb, " +
                                         "null AS ClientGUID, " +
                                         "'' AS ClientLastUpdatedBy, " +
                                         "'' AS LocationState  " +
                                         "WHERE NOT EXISTS " +
                                         "(SELECT 1 " +
                                         "FROM Appointments " +
                                         "WHERE AppointmentGUID = '{0}'))  " +
                                         "AS X,  " +
                                         "(SELECT T5.UserId AS PractitionerID, " +
                                         "T5.UserFirstName AS PractitionerFirstName, " +
                                         "T5.UserLastName AS PractitionerLastName,  " +
                                         "T5.UserFirstName + ' ' + T5.UserLastName AS PractitionerFullName, " +
                                         "T5.UserTitleGUID AS PractitionerTitleGUID, " +
                                         "T4.Title AS PractitionerTitle, " +
                                         "T5.UserEmailAddress AS PractitionerEmailAddress,  " +
                                         "T5.PractitionerQualifications1, " +
                                         "T5.PractitionerQualifications2, " +
                                         "T5.UserArgusEmailAddress AS ArgusEmail, " +
                                         "T5.UserABN AS PractitionerABN, " +
                                         "T5.UserBankBSB AS PractitionerBSB, " +
                                         "T5.UserBankBranch AS PractitionerBankBranch, " +
                                         "T5.UserBankAccountNumber as PractitionerAccountNumber, " +
                                         "T5.UserBankAccountName as PractitionerBankAccountName, " +
                                         "T5.UserMedicalObjectsID as MedicalObjectsID  " +
                                         ",PractitionerProviderNumber = (SELECT TOP 1 PD.ProviderNumber  from ProviderDetails AS PD INNER JOIN Locations ON PD.LocationID = Locations.LocationID LEFT OUTER JOIN Appointments ON Appointments.PractitionerID = PD.UserID WHERE UserID = '{1}' AND PD.Active = 1 AND PD.ProviderNumber != '' AND (Locations.Location = '<All>' OR PD.LocationID = Appointments.LabelID) AND Appointments.AppointmentGUID = '{0}' ORDER BY Locations.Location DESC)" +
                                         " FROM Users AS T5   " +
                                         "LEFT OUTER JOIN Titles AS T4 ON T5.UserTitleGUID = T4.TitleGUID   " +
                                         "WHERE T5.UserID = '{1}' ) AS Y"

    ''' <summary>
    ''' Set by GetClientList and by the write-only ClientList property.
    ''' </summary>
    Private _clientList As ICollection(Of UserVisibleClientList)
    ''' <summary>
    ''' Holds the answer of the last ClientHasEMailAddress call.
    ''' </summary>
    Private _clientHasEMailAddress As Boolean
    ''' <summary>
    ''' These three are assigned only by the private GetEMailSettings and are copied onto the uEmail
    ''' object by both EMail methods.
    ''' </summary>
    Private _smtpServer As String
    Private _smtpSendFromName As String
    Private _smtpSendFromAddress As String
    ''' <summary>
    ''' The document being recorded; RecordLetterSent builds a new one on each call, and
    ''' docPresenter can reach it through the Document property.
    ''' </summary>
    Private _document As Document
    ''' <summary>
    ''' Starts empty; within this class only the DocumentLogPath property changes it.
    ''' </summary>
    Private _documentLogPath As String = ""

#End Region

#Region "Properties"

    Property EditorView() As ITemplateEditorTX
        Get
            Return _view
        End Get
        Set(value As ITemplateEditorTX)
            _view = value
        End Set
    End Property
    ''' <summary>
    ''' Exposes the shared _uow. GetClientPractitioner queries through this property, so whichever
    ''' unit of work is set here is the one that loads ClientAccess and Users objects.
    ''' </summary>
    Property uow() As UnitOfWork
        Get
            Return _uow
        End Get
        Set(value As UnitOfWork)
            _uow = value
        End Set
    End Property

#End Region

#Region "Functions"

#Region "Initialisation"

    ''' <summary>
    ''' The view must be assigned before Init runs, because Init reads the view's user ID, template
    ''' location and layout file path and writes every list back into it.
    ''' </summary>
    Public Sub New(view As ITemplateEditorTX)
        _view = view
        _uow = New UnitOfWork(XpoDefault.DataLayer)
        Init()

    End Sub
    ''' <summary>
    ''' Builds docPresenter first, then loads field lists, templates, clients and snippets. Each
    ''' loader pushes its result into the view, so calling Init again refreshes all of them.
    ''' </summary>
    Public Sub Init()
        docPresenter = New ClientDocumentAddPresenter(Me, _view.UserID)
        GetFieldLists()
        GetLetterTemplateList()
        GetClientList()
        GetSnippetList()

    End Sub

#End Region

#Region "Client"
    ''' <summary>
    ''' Fetches the client list from PermissionsManager with all five flags False, keeps it in
    ''' _clientList and gives it to the view.
    ''' </summary>
    Public Sub GetClientList()
        _clientList = PermissionsManager.ClientList(False, False, False, False, False)

        _view.ClientList = _clientList
    End Sub

    ''' <summary>
    ''' Passes a WHERE clause on TM1.ClientGUID to vwClientAppointments.GetData, so the clause
    ''' relies on appointments being aliased TM1 in that query; results come newest first by start
    ''' time.
    ''' </summary>
    Public Sub GetClientAppointmentList(ClientGUID As Guid)

        Dim _criteria2 As String

        _criteria2 = " WHERE TM1.ClientGUID = '" + ClientGUID.ToString + "'"

        _clientAppointmentList = vwClientAppointments.GetData(_criteria2, " ORDER BY AppointmentStartTime DESC")
        _view.ClientAppointmentList = _clientAppointmentList


    End Sub

    ''' <summary>
    ''' Loads the client by key in a new UnitOfWork; the returned object stays tied to that unit of
    ''' work, and GetObjectByKey gives Nothing when no client has that GUID.
    ''' </summary>
    Public Function GetClientDetails(clientGUID As Guid) As Client
        Dim uow As New UnitOfWork(XpoDefault.DataLayer)
        Dim oClient As Client

        oClient = uow.GetObjectByKey(Of Client)(clientGUID)

        Return oClient
    End Function
    ''' <summary>
    ''' Returns an empty string when the client's FriendlyClientID is Nothing, otherwise its string
    ''' form.
    ''' </summary>
    Public Function GetFriendlyClientID(clientGUID As Guid) As String
        Dim uow As New UnitOfWork(XpoDefault.DataLayer)

        Dim myID = uow.FindObject(Of Client)(CriteriaOperator.Parse("ClientGUID = ?", clientGUID)).FriendlyClientID

        If myID Is Nothing Then
            Return String.Empty
        Else
            Return myID.ToString
        End If

    End Function

    ''' <summary>
    ''' Looks up the client whose GUID is ClientReferrer and returns its ClientFirstLastName as
    ''' text.
    ''' </summary>
    Public Function GetClientReferrerName(ClientReferrer As Guid) As String
        Dim uow As New UnitOfWork(XpoDefault.DataLayer)

        Dim _ClientReferrerName As String = uow.FindObject(Of Client)(CriteriaOperator.Parse("ClientGUID = ?", ClientReferrer)).ClientFirstLastName.ToString

        Return _ClientReferrerName
    End Function

    ''' <summary>
    ''' Returns the title text, or an empty string when no Titles row has that key.
    ''' </summary>
    Public Function GetTitle(TitleGUID As Guid) As String
        Dim uow As New UnitOfWork(XpoDefault.DataLayer)
        Dim oTitle As Titles

        oTitle = uow.GetObjectByKey(Of Titles)(TitleGUID)

        If Not IsNothing(oTitle) Then
            Return oTitle.Title
        Else
            Return String.Empty
        End If


    End Function
    ''' <summary>
    ''' This and the list methods below all query for the view's current ClientGUID, so they reflect
    ''' whichever client the view holds at the moment of the call.
    ''' </summary>
    Public Function GetClientMedicalConditions() As XPView
        Return vwClientMedicalConditions.GetList(_view.ClientGUID)
    End Function

    Public Function GetClientMedications() As XPView
        Return vwClientMedications.GetList(_view.ClientGUID)
    End Function

    ''' <summary>
    ''' Returns the benefit type as a single string rather than a view.
    ''' </summary>
    Public Function GetBenefitType() As String
        Return vwClientBenefitType.GetBT(_view.ClientGUID)
    End Function

    Public Function GetClientSupplements() As XPView
        Return vwClientSupplements.GetList(_view.ClientGUID)
    End Function

    Public Function GetClientMedicalConditionsCurrent() As XPView

        Return vwClientMedicalConditionsCurrent.GetList(_view.ClientGUID)
    End Function

    Public Function GetClientMedicationsCurrent() As XPView
        Return vwClientMedicationsCurrent.GetList(_view.ClientGUID)
    End Function

    ''' <summary>
    ''' Only stores the list; unlike GetClientList it does not pass it on to the view.
    ''' </summary>
    Public WriteOnly Property ClientList As ICollection(Of UserVisibleClientList) Implements IClientDocumentAdd.ClientList
        Set(value As ICollection(Of UserVisibleClientList))
            _clientList = value

        End Set
    End Property

#End Region

#Region "Letters"

    ''' <summary>
    ''' Rebuilds the template table from scratch on each call: ID, Report (file name without
    ''' extension) and ReportPath (full path).
    ''' </summary>
    Public Sub GetLetterTemplateList()

        _letterTemplateList = New DataTable

        Dim _idCol As New DataColumn("ID", Type.GetType("System.Int32"))
        Dim _reportCol As New DataColumn("Report", Type.GetType("System.String"))
        Dim _reportPath As New DataColumn("ReportPath", Type.GetType("System.String"))
        _letterTemplateList.Columns.Add(_idCol)
        _letterTemplateList.Columns.Add(_reportCol)
        _letterTemplateList.Columns.Add(_reportPath)

        Dim myPath = _view.TemplateLocation
        Dim myPathExists As Boolean

        ' With no template folder set, the user is told and the method returns before assigning
        ' anything, so the view keeps whatever template list it had.
        If myPath <> String.Empty Then
            myPathExists = My.Computer.FileSystem.DirectoryExists(myPath)
        Else
            myPathExists = False
            XtraMessageBox.Show("No Template Location set - Please set your Template Location via the Options window before opening the Letter Editor.", "No Template Location set", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim _current As Integer = 0
        ' A folder that is set but does not exist skips the scan, and the view then gets an empty
        ' table.
        If myPathExists Then


            Dim files As String()

            ' Only the top folder is scanned; subfolders are ignored.
            files = Directory.GetFiles(myPath, "*.*", SearchOption.TopDirectoryOnly)

            For Each myFile In files

                ' Extensions are matched case-insensitively against the end of the path. For
                ' example, a.docx, notes.txt and b.RTF give two rows, ID 0 for a and ID 1 for b,
                ' since IDs count only matching files, in the order GetFiles returns them.
                If myFile.EndsWith(".doc", StringComparison.OrdinalIgnoreCase) Or myFile.EndsWith(".docx", StringComparison.OrdinalIgnoreCase) Or myFile.EndsWith(".rtf", StringComparison.OrdinalIgnoreCase) Then
                    Dim _letterName As String = Path.GetFileNameWithoutExtension(myFile)
                    Dim _letterTemplateList_NewRow As DataRow = _letterTemplateList.NewRow
                    _letterTemplateList_NewRow(_idCol) = _current
                    _letterTemplateList_NewRow(_reportCol) = _letterName
                    _letterTemplateList_NewRow(_reportPath) = myFile
                    _letterTemplateList.Rows.Add(_letterTemplateList_NewRow)

                    _current += 1
                End If

            Next
        End If

        _view.LetterTemplateList = _letterTemplateList


    End Sub

#End Region

#Region "Snippets"

    ''' <summary>
    ''' Creates a new collection in its own UnitOfWork on each call, so a call after AddSnippet
    ''' commits shows the new data.
    ''' </summary>
    Public Sub GetSnippetList()

        _snippetList = Nothing

        _snippetList = New XPCollection(Of SnippetCategory)(New UnitOfWork(XpoDefault.DataLayer))
        Dim snippetSort As New SortingCollection
        snippetSort.Add(New SortProperty("SnippetCategoryDescription", DevExpress.Xpo.DB.SortingDirection.Ascending))
        _snippetList.Sorting = snippetSort

        _view.SnippetItems = _snippetList
    End Sub

#End Region

#Region "Field Lists/Tables"

    ''' <summary>
    ''' Delegates to LayoutProcessor.SplitCamelCase using a fresh processor.
    ''' </summary>
    Public Function SplitCamelCase(ByVal InputString As String) As String
        Dim myLayoutProcessor = New LayoutProcessor
        Return myLayoutProcessor.SplitCamelCase(InputString)

    End Function
    ''' <summary>
    ''' Fills the view's field lists from column structure. The appointment, referral, client, phone
    ''' and email sections are queried with keys or filters that match nothing (Guid.Empty,
    ''' practitioner ID 0, WHERE 0=1), so their columns reach LayoutProcessor without real data.
    ''' </summary>
    Public Sub GetFieldLists()

        Dim myLayoutProcessor = New LayoutProcessor
        Dim myDataTableBuilder = New DataTableBuilder

        'Appointments
        Dim _apptDetails As DataTable = myDataTableBuilder.GetDataTable(String.Format(_strSQL_ApptBase, Guid.Empty.ToString, "0"))
        ' Named Appointments, the same name GetLetterData gives the data table built from this
        ' query.
        _apptDetails.TableName = "Appointments"
        _view.AppointmentItems = myLayoutProcessor.GetFieldList(_apptDetails)

        ' Consultation, client history and client detail fields come from the layout file rather
        ' than from queries, with the same True flag on each call.
        Dim _layoutFilePath As String = _view.LayoutFilePath
        _view.ConsultationItems = myLayoutProcessor.GetFieldListFromLayoutFile(ApplicationEnums.ClientDetailsSection.Consultation, _layoutFilePath, True)

        'Referral
        _view.ReferrerItems = myLayoutProcessor.GetFieldList(myDataTableBuilder.GetDataTable("SELECT TM1.[ReferralGUID], TM1.[ClientGUID], TM1.[ReferrerGUID], TM1.[ReferralDetails], " _
                                                                + "TM1.[ReferralReasonGUID], TM1.[ReferralDate], TM1.[ReferralDurationMonths], TM1.[ReferralDurationNoOfVisits], TM1.[IsCurrentReferral], " _
                                                                + "T4.[Title] AS ReferrerTitleDescription, T3.[ReferrerFirstName], T3.[ReferrerLastName], T3.[ReferrerFirstName] + ' ' + T3.[ReferrerLastName] AS [ReferrerFullName], " _
                                                                + "T4.[Title] + ' ' + T3.[ReferrerFirstName] + ' ' + T3.[ReferrerLastName] AS [ReferrerFullNameAndTitle], T3.[ReferrerOrganisation], T3.[ReferrerCreated], " _
                                                                + "T3.[ReferrerPhone1], T3.[ReferrerPhone2], T3.[ReferrerFax], T3.[ReferrerAddressLine1], T3.[ReferrerAddressLine2], T3.[ReferrerPostcodeGUID] AS ReferrerPostcodeGUID, " _
                                                                + "T3.[ReferrerProviderID], T2.[ReferralReasonAbbreviation], T2.[ReferralReason], T5.[Suburb] AS ReferrerSuburb, T5.[StateID] AS ReferrerStateID, " _
                                                                + "T5.[Postcode] AS ReferrerPostcode, T6.[StateRegion] AS ReferrerStateRegion, T3.[ReferrerEmail], TM1.[EAPReferralNumber], TM1.[EAPReferralQtyUsed], " _
                                                                + "TM1.[ReferralDurationNoOfVisits] - TM1.[EAPReferralQtyUsed] AS [EAPReferralQtyRemaining], TM1.[ReferralATAPSNo], TM1.[ReferralOrderNo], T3.[ReferrerTitleGUID] AS ReferrerTitleGUID " _
                                                                + "FROM ((((([Referral] TM1 LEFT JOIN [ReferralReason] T2 ON T2.[ReferralReasonGUID] = TM1.[ReferralReasonGUID]) " _
                                                                + "LEFT JOIN [Referrers] T3 ON T3.[ReferrerGUID] = TM1.[ReferrerGUID]) LEFT JOIN [Titles] T4 ON T4.[TitleGUID] = T3.[ReferrerTitleGUID]) " _
                                                                + "LEFT JOIN [Postcode] T5 ON T5.[PostcodeGUID] = T3.[ReferrerPostcodeGUID]) LEFT JOIN [StateRegion] T6 ON T6.[StateID] = T5.[StateID]) " _
                                                                + "WHERE 0=1"))

        'Client
        _view.ClientHistoryItems = myLayoutProcessor.GetFieldListFromLayoutFile(ApplicationEnums.ClientDetailsSection.ClientHistory, _layoutFilePath, True)

        Dim myClientFields As DataTable
        myClientFields = myLayoutProcessor.GetFieldListFromLayoutFile(ApplicationEnums.ClientDetailsSection.ClientDetails, _layoutFilePath, True)
        ' Filtering on Guid.Empty loads no clients but still gives the Client class's members,
        ' which GetFieldList combines with the layout-file fields.
        Dim myClient = New XPCollection(New UnitOfWork(XpoDefault.DataLayer), GetType(Client), Client.Fields.ClientGUID = Guid.Empty)
        myClient.Load()
        _view.ClientItems = myLayoutProcessor.GetFieldList(myClient, myClientFields)

        'Client Address
        _view.ClientAddressItems = myLayoutProcessor.GetFieldList(myDataTableBuilder.GetDataTable("SELECT AddressType,  AddressLine1, AddressLine2, AddressNotes, Suburb, Postcode, StateRegion FROM [Address] LEFT OUTER JOIN Postcode ON Postcode.PostcodeGUID = [Address].PostcodeGUID LEFT OUTER JOIN AddressType ON AddressType.AddressTypeGUID = [Address].AddressTypeGUID LEFT OUTER JOIN StateRegion ON StateRegion.StateID = Postcode.StateID"))

        'ClientPhone
        Dim clientPhones As New XPCollection(New UnitOfWork(XpoDefault.DataLayer), GetType(Phone), Phone.Fields.Client = Guid.Empty)
        ' The phone and email collections use the same empty-key approach, with Nothing in place
        ' of layout fields.
        clientPhones.Load()
        _view.ClientPhoneItems = myLayoutProcessor.GetFieldList(clientPhones, Nothing)

        'ClientEmail
        Dim clientEmails As New XPCollection(New UnitOfWork(XpoDefault.DataLayer), GetType(Data.Email), Data.Email.Fields.Client = Guid.Empty)
        clientEmails.Load()
        _view.ClientEmailItems = myLayoutProcessor.GetFieldList(clientEmails, Nothing)

        'Client Tables (Medical Condtions/Medications etc)
        _view.ClientTables = myLayoutProcessor.GetFieldListOfTables()
    End Sub
#End Region

#Region "Fill Fields"

    ''' <summary>
    ''' Returns the earliest uncancelled appointment date of the view's client. MIN over no rows
    ''' yields one NULL, which the DBNull check turns into Nothing, and Nothing returned as a
    ''' DateTime is DateTime.MinValue.
    ''' </summary>
    Public Function GetFirstAppointmentDate() As DateTime


        ' Each query takes a command from Config.getDBCommand and opens and closes its connection
        ' only around ExecuteScalar.
        Dim oDbCommand As IDbCommand = Config.getDBCommand

        oDbCommand.CommandType = CommandType.Text
        oDbCommand.CommandText = String.Format("SELECT MIN(AppointmentDate) FROM Appointments WHERE AppointmentCancelled = 0 AND ClientGUID = '{0}'", _view.ClientGUID)

        oDbCommand.Connection.Open()
        Dim oNearestAppt = oDbCommand.ExecuteScalar()
        oDbCommand.Connection.Close()

        If IsNothing(oNearestAppt) OrElse IsDBNull(oNearestAppt) Then
            Return Nothing
        Else
            Return oNearestAppt
        End If

    End Function

    ''' <summary>
    ''' Returns the soonest uncancelled appointment dated after the database server's current time
    ''' (GETDATE). With no such row ExecuteScalar gives Nothing, which comes back as
    ''' DateTime.MinValue.
    ''' </summary>
    Public Function GetNextAppointmentDate() As DateTime
        Dim oDbCommand As IDbCommand = Config.getDBCommand

        oDbCommand.CommandType = CommandType.Text
        oDbCommand.CommandText = String.Format("SELECT TOP (1) (AppointmentDate) FROM Appointments WHERE AppointmentCancelled = 0 AND ClientGUID = '{0}' AND AppointmentDate > GETDATE() ORDER BY AppointmentDate", _view.ClientGUID)

        oDbCommand.Connection.Open()
        Dim oNearestAppt = oDbCommand.ExecuteScalar()
        oDbCommand.Connection.Close()

        If IsNothing(oNearestAppt) Then
            Return Nothing
        Else
            Return oNearestAppt
        End If
    End Function

#Region "Record Letter Sent"

    ''' <summary>
    ''' Records the file at its own path: the description is the file name without extension and
    ''' DocumentLocation is FilePath itself. The string returned by SaveDocument is passed back
    ''' after a confirmation box.
    ''' </summary>
    Public Function RecordLetterSent(ClientGUID As Guid, FilePath As String, DocumentTypeExt As String) As String

        _document = New Document

        Dim docFileName As String = Path.GetFileNameWithoutExtension(FilePath)
        With _document
            .ClientGUID = ClientGUID
            .DocumentDescription = docFileName
            .DocumentLocation = FilePath

        End With

        ' _document must be filled before this call, since docPresenter was given this object and
        ' the Document property returns _document.
        Dim result = docPresenter.SaveDocument
        XtraMessageBox.Show(docFileName & " saved to the Clients record.", "MelreLio - Document saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return result

    End Function

    ''' <summary>
    ''' Saves a timestamped temp copy instead of the file itself. For a FilePath ending in Referral
    ''' Letter.docx with DocType WordDocx, the description is "Referral Letter " plus the
    ''' yyyyMMdd_HHmmss stamp, and the copy goes to the temp folder as Referral_Letter_ followed by
    ''' the stamp and .docx.
    ''' </summary>
    Public Function RecordLetterSent(ClientGUID As Guid, FilePath As String, DocType As ApplicationEnums.DocumentType) As String
        _document = New Document

        Dim myTmpFile As String
        Dim docFileName As String = Path.GetFileNameWithoutExtension(FilePath)
        With _document
            .ClientGUID = ClientGUID
            .DocumentDescription = docFileName & " " & Format(Now, "yyyyMMdd_HHmmss")

            myTmpFile = Path.Combine(My.Computer.FileSystem.SpecialDirectories.Temp, .DocumentDescription.Replace(" ", "_"))

            ' The extension comes from DocType, not from FilePath; a DocType outside these four
            ' cases leaves the temp name without an extension.
            Select Case DocType
                Case Is = ApplicationEnums.DocumentType.PDF
                    myTmpFile &= ".pdf"
                Case Is = ApplicationEnums.DocumentType.WordDoc
                    myTmpFile &= ".doc"
                Case Is = ApplicationEnums.DocumentType.WordDocx
                    myTmpFile &= ".docx"
                Case Is = ApplicationEnums.DocumentType.RTF
                    myTmpFile &= ".rtf"
            End Select

            ' The stored location is the copy, not the original file.
            My.Computer.FileSystem.CopyFile(FilePath, myTmpFile)
            .DocumentLocation = myTmpFile
        End With

        Dim result = docPresenter.SaveDocument
        ' The temp copy is deleted as soon as SaveDocument returns, so any use of the file at
        ' DocumentLocation has to finish inside SaveDocument.
        My.Computer.FileSystem.DeleteFile(myTmpFile)

        XtraMessageBox.Show(docFileName & " saved to the Clients record.", "vellaLix - Document saved", MessageBoxButtons.OK, MessageBoxIcon.Information)
        Return result

    End Function

#End Region
#End Region


#Region "Mailing"

    ''' <summary>
    ''' Counts the client's Email records in a new UnitOfWork; the answer is also kept in
    ''' _clientHasEMailAddress.
    ''' </summary>
    Public Function ClientHasEMailAddress(_clientGUID As Guid) As Boolean
        Dim _clientEmails = New XPCollection(Of Data.Email)(New UnitOfWork(XpoDefault.DataLayer), Data.Email.Fields.Client = _clientGUID)
        _clientEmails.Load()


        If _clientEmails.Count > 0 Then

            _clientHasEMailAddress = True
        Else
            _clientHasEMailAddress = False
        End If

        Return _clientHasEMailAddress

    End Function

    ''' <summary>
    ''' Returns every address in the client's Emails collection, or Nothing (not an empty array)
    ''' when the client is missing or has no emails. The criteria value is the GUID's string form.
    ''' </summary>
    Public Function GetClientEmail(_clientGUID As Guid) As String()

        Dim _uow = New UnitOfWork(XpoDefault.DataLayer)
        Dim _client As Client = _uow.FindObject(Of Client)(CriteriaOperator.Parse("ClientGUID = ?", _clientGUID.ToString))
        Dim _clientEmail As New List(Of String)
        If _client IsNot Nothing AndAlso _client.Emails.Count >= 1 Then

            For Each clientEmailItem In _client.Emails
                _clientEmail.Add(clientEmailItem.EmailAddress)
            Next

            Return _clientEmail.ToArray()
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Sends the view's FileAttachment plus every FileName in AttachmentList to the view's
    ''' recipients, adding the client's own address when SendToClient is True. Unlike EMailDoco,
    ''' recipients from the view are added even when blank. Nothing is sent when
    ''' uEmail.GetEMailSettings returns False.
    ''' </summary>
    Public Sub EMailWithMultipleAttachments(MessageBody As String, AttachmentList As DataTable, SendToClient As Boolean, MPS As MPSettings)

        Dim eMail = New uEmail(MPS)


        Dim _recipients As New List(Of String)

        'Add To recipients to email
        For Each _recipient In _view.Recipients

            _recipients.Add(_recipient)
        Next

        If eMail.GetEMailSettings Then


            With eMail

                'Add ClientEmail to recipients to email
                If SendToClient Then
                    ' A null or empty address from GetEmailAddress just leaves the client off the
                    ' list.
                    Dim _ClientEmail As String = eMail.GetEmailAddress(_view.ClientGUID)
                    If Not String.IsNullOrEmpty(_ClientEmail) Then
                        _recipients.Add(_ClientEmail)
                    End If
                End If

                .ClientGUID = _view.ClientGUID
                .MessageBody = MessageBody

                ' Sender details come from this presenter's fields, which only its private
                ' GetEMailSettings assigns.
                .SMTPServer = _smtpServer
                .SMTPSendFromName = _smtpSendFromName
                .SMTPSendFromAddress = _smtpSendFromAddress

                .AdhocEmailSubjectLine = _view.EmailSubject

                Dim _attachments As New List(Of String)
                If Not String.IsNullOrEmpty(_view.FileAttachment) Then
                    _attachments.Add(_view.FileAttachment)
                End If

                'Add additional attachments 
                For i = 0 To AttachmentList.Rows.Count - 1

                    Dim filerow As DataRow
                    filerow = AttachmentList.Rows(i)

                    _attachments.Add(filerow("FileName").ToString)

                Next


                Try
                    ' Sends one Adhoc message to the collected recipients with the collected
                    ' attachment paths.
                    .SendEmailEx(_recipients, MessageBody, uEmail.EmailMessageType.Adhoc, _attachments, False, False, "")
                Catch ex As Exception
                    ' Any splash screen still showing is closed before the message box on both the
                    ' error and success paths; on error the method returns without the success
                    ' message.
                    If DevExpress.XtraSplashScreen.SplashScreenManager.Default IsNot Nothing AndAlso DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                        DevExpress.XtraSplashScreen.SplashScreenManager.CloseForm(True)
                    End If
                    XtraMessageBox.Show("Error sending email" + vbCrLf + ex.Message, "MelreLio", MessageBoxButtons.OK)

                    Exit Sub
                End Try

                If DevExpress.XtraSplashScreen.SplashScreenManager.Default IsNot Nothing AndAlso DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                    DevExpress.XtraSplashScreen.SplashScreenManager.CloseForm(True)
                End If

                XtraMessageBox.Show("Email successfully Sent", "MelreLio", MessageBoxButtons.OK)

            End With
        End If


    End Sub

    ''' <summary>
    ''' Follows the same flow as EMailWithMultipleAttachments but attaches only the view's
    ''' FileAttachment. Recipients are gathered inside the settings check, and blank entries from
    ''' the view are skipped.
    ''' </summary>
    Public Sub EMailDoco(MessageBody As String, SendToClient As Boolean, MPS As MPSettings)
        Dim eMail = New uEmail(MPS)

        Dim _recipients As New List(Of String)

        If eMail.GetEMailSettings Then

            With eMail
                'Add To recipients to email
                For Each _recipient In _view.Recipients

                    If _recipient <> "" Then
                        _recipients.Add(_recipient)
                    End If


                Next
                'Add ClientEmail to recipients to email
                If SendToClient Then
                    Dim _ClientEmail As String = .GetEmailAddress(_view.ClientGUID)
                    If Not String.IsNullOrEmpty(_ClientEmail) Then
                        _recipients.Add(_ClientEmail)
                    End If
                End If


                .ClientGUID = _view.ClientGUID
                .MessageBody = MessageBody


                .SMTPServer = _smtpServer
                .SMTPSendFromName = _smtpSendFromName
                .SMTPSendFromAddress = _smtpSendFromAddress

                .AdhocEmailSubjectLine = _view.EmailSubject

                Dim _attachments As New List(Of String)
                If Not String.IsNullOrEmpty(_view.FileAttachment) Then
                    _attachments.Add(_view.FileAttachment)
                End If

                Try
                    .SendEmailEx(_recipients, MessageBody, uEmail.EmailMessageType.Adhoc, _attachments, False, False, "")
                Catch ex As Exception
                    If DevExpress.XtraSplashScreen.SplashScreenManager.Default IsNot Nothing AndAlso DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                        DevExpress.XtraSplashScreen.SplashScreenManager.CloseForm(True)
                    End If
                    XtraMessageBox.Show("Error sending email" + vbCrLf + ex.Message, "MelreLio", MessageBoxButtons.OK)

                    Exit Sub
                End Try

                If DevExpress.XtraSplashScreen.SplashScreenManager.Default IsNot Nothing AndAlso DevExpress.XtraSplashScreen.SplashScreenManager.Default.IsSplashFormVisible Then
                    DevExpress.XtraSplashScreen.SplashScreenManager.CloseForm(True)
                End If

                XtraMessageBox.Show("Email successfully Sent", "MelreLio", MessageBoxButtons.OK)

            End With
        End If


    End Sub

    ''' <summary>
    ''' Reads SMTPServer, PracticeName and UserEmailAddress from the userSettings section of the
    ''' configuration file into the three SMTP fields, taking each value's XML inner text. Warns the
    ''' user and returns False when any of them is empty.
    ''' </summary>
    Private Function GetEMailSettings() As Boolean

        Dim _config = CType(ConfigurationManager.GetSection("userSettings/vellaLix.UI.My.MySettings"), ClientSettingsSection)
        Dim _settings = _config.Settings

        Dim _setting = _settings.Get("SMTPServer")
        _smtpServer = _setting.Value.ValueXml.InnerText
        _setting = _settings.Get("PracticeName")
        _smtpSendFromName = _setting.Value.ValueXml.InnerText
        _setting = _settings.Get("UserEmailAddress")
        _smtpSendFromAddress = _setting.Value.ValueXml.InnerText

        If _smtpServer = String.Empty OrElse _smtpSendFromName = String.Empty OrElse _smtpSendFromAddress = String.Empty Then
            XtraMessageBox.Show("Please ensure that your Email details - Outgoing Email server, 'Send from' email address and Practice Name are all filled in the Options screen before attempting to send an email.", "Email settings incomplete", MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Return False
        Else
            Return True
        End If

    End Function

#End Region


    ''' <summary>
    ''' Loads all merge data for the view's current client and appointment. With an appointment
    ''' chosen, that appointment's practitioner fills the practitioner columns and its referral GUID
    ''' picks the referral; without one, the client's primary practitioner is used (ID 0 if none)
    ''' and the base query's placeholder row stands in for the appointment.
    ''' </summary>
    Public Sub GetLetterData()

        ' Stays Nothing unless an appointment is chosen; it later decides whether referrals are
        ' narrowed by GUID or by IsCurrentReferral.
        Dim oReferral = Nothing
        Dim _apptGUID As Guid = _view.AppointmentGUID
        Dim myDataTableBuilder = New DataTableBuilder
        If Not _apptGUID = Guid.Empty Then

            'Get Practitioner first
            Dim oDbCommand2 As IDbCommand = Config.getDBCommand
            ' The practitioner is read first because it fills {1} of the base query.
            Dim _SQLPract As String = String.Format("SELECT PractitionerID FROM Appointments WHERE AppointmentGUID = '{0}'", _apptGUID.ToString)
            oDbCommand2.CommandText = _SQLPract

            oDbCommand2.Connection.Open()
            Dim currAppPractId = oDbCommand2.ExecuteScalar
            oDbCommand2.Connection.Close()

            Dim _strSQL As String = String.Empty
            _strSQL = String.Format(_strSQL_ApptBase, _apptGUID.ToString(), currAppPractId.ToString)
            'Get Appointment Data
            Dim _apptDetails As DataTable = myDataTableBuilder.GetDataTable(_strSQL)
            _apptDetails.TableName = "Appointments"


            _view.AppointmentData = _apptDetails
            ' Consultations linked to the appointment are turned into a DataTable for the view.
            Dim _consultations = New XPCollection(New UnitOfWork(XpoDefault.DataLayer), GetType(Consultation), Consultation.Fields.AppointmentGUID = _apptGUID)

            Dim oConsultationData As DataTable = myDataTableBuilder.GetDataTable(_consultations)
            _view.ConsultationData = oConsultationData

            'Get Appointment Referral ID here
            Dim oDbCommand3 As IDbCommand = Config.getDBCommand
            ' The appointment's referral GUID can be DBNull, which the referral block below treats
            ' like having no referral.
            Dim _SQLReferral As String = String.Format("SELECT AppointmentReferralGUID FROM Appointments WHERE AppointmentGUID = '{0}'", _apptGUID.ToString)
            oDbCommand3.CommandText = _SQLReferral

            oDbCommand3.Connection.Open()
            oReferral = oDbCommand3.ExecuteScalar
            oDbCommand3.Connection.Close()

        Else
            Dim _strSQL2 As String = String.Empty

            ' GetClientPractitioner reads through _uow, which here is still the unit of work from
            ' before this call; _uow is replaced only further down.
            Dim _currAppPractId = GetClientPractitioner(_view.ClientGUID)
            Dim _PractitionerID As Integer = 0
            If _currAppPractId IsNot Nothing Then
                _PractitionerID = _currAppPractId.UserID

            End If
            ' Guid.Empty makes X fall back to its placeholder row, so the view still gets the
            ' appointment columns alongside the practitioner's.
            _strSQL2 = String.Format(_strSQL_ApptBase, Guid.Empty.ToString(), _PractitionerID.ToString)
            Dim _apptDetails As DataTable = myDataTableBuilder.GetDataTable(_strSQL2)
            _apptDetails.TableName = "Appointments"
            _view.AppointmentData = _apptDetails

        End If

        '****************************************************************************************************REPORTS
        'Referrer
        Dim _referralFields As DataTable
        _referralFields = New DataTable
        ' For a Guid, Nothing is Guid.Empty, so both comparisons test the same value. With no
        ' client selected, _referralFields stays an empty table here.
        If _view.ClientGUID <> Nothing And _view.ClientGUID <> Guid.Empty Then
            ' Fetches every referral of the client; the block below narrows it to one referral or
            ' to the current ones.
            _referralFields = myDataTableBuilder.GetDataTable(String.Format("SELECT TM1.[ReferralGUID], TM1.[ClientGUID], TM1.[ReferrerGUID], TM1.[ReferralDetails], " _
                                                                + "TM1.[ReferralReasonGUID], TM1.[ReferralDate], TM1.[ReferralDurationMonths], TM1.[ReferralDurationNoOfVisits], TM1.[IsCurrentReferral], " _
                                                                + "T4.[Title] AS ReferrerTitleDescription, T3.[ReferrerFirstName], T3.[ReferrerLastName], T3.[ReferrerFirstName] + ' ' + T3.[ReferrerLastName] AS [ReferrerFullName], " _
                                                                + "T4.[Title] + ' ' + T3.[ReferrerFirstName] + ' ' + T3.[ReferrerLastName] AS [ReferrerFullNameAndTitle], T3.[ReferrerOrganisation], T3.[ReferrerCreated], " _
                                                                + "T3.[ReferrerPhone1], T3.[ReferrerPhone2], T3.[ReferrerFax], T3.[ReferrerAddressLine1], T3.[ReferrerAddressLine2], T3.[ReferrerPostcodeGUID] AS ReferrerPostcodeGUID, " _
                                                                + "T3.[ReferrerProviderID], T2.[ReferralReasonAbbreviation], T2.[ReferralReason], T5.[Suburb] AS ReferrerSuburb, T5.[StateID] AS ReferrerStateID, " _
                                                                + "T5.[Postcode] AS ReferrerPostcode, T6.[StateRegion] AS ReferrerStateRegion, T3.[ReferrerEmail], TM1.[EAPReferralNumber], TM1.[EAPReferralQtyUsed], " _
                                                                + "TM1.[ReferralDurationNoOfVisits] - TM1.[EAPReferralQtyUsed] AS [EAPReferralQtyRemaining], TM1.[ReferralATAPSNo], TM1.[ReferralOrderNo], T3.[ReferrerTitleGUID] AS ReferrerTitleGUID " _
                                                                + "FROM ((((([Referral] TM1 LEFT JOIN [ReferralReason] T2 ON T2.[ReferralReasonGUID] = TM1.[ReferralReasonGUID]) " _
                                                                + "LEFT JOIN [Referrers] T3 ON T3.[ReferrerGUID] = TM1.[ReferrerGUID]) LEFT JOIN [Titles] T4 ON T4.[TitleGUID] = T3.[ReferrerTitleGUID]) " _
                                                                + "LEFT JOIN [Postcode] T5 ON T5.[PostcodeGUID] = T3.[ReferrerPostcodeGUID]) LEFT JOIN [StateRegion] T6 ON T6.[StateID] = T5.[StateID]) " _
                                                                + "WHERE (TM1.[ClientGUID] = '{0}')", _view.ClientGUID))

        End If

        ' AppointmentData is read back from the view. When the appointment has a referral GUID,
        ' every row with another ReferralGUID is deleted; otherwise the rows whose
        ' IsCurrentReferral is False are deleted.
        If _view.AppointmentData IsNot Nothing Then

            If Not IsNothing(oReferral) AndAlso Not IsDBNull(oReferral) AndAlso Not IsNothing(_referralFields) Then

                ' Going from last to first keeps the indexes of rows not yet checked valid even if
                ' Delete removes a row outright.
                For i As Integer = _referralFields.Rows.Count To 1 Step -1

                    If Not _referralFields.Rows(i - 1)("ReferralGUID").Equals(oReferral) Then
                        _referralFields.Rows(i - 1).Delete()
                    End If
                Next
            Else
                _referralFields = GetCurrentReferral(_referralFields)
            End If

        Else
            _referralFields = GetCurrentReferral(_referralFields)
        End If


        ' AcceptChanges drops the rows marked deleted, so the view gets only the kept referrals.
        _referralFields.AcceptChanges()

        _view.ReferrerData = _referralFields

        'Set the Client History List
        Dim _ClientHistoryClientGUID = _view.ClientGUID
        ' A fresh unit of work is shared by the client history and client collections handed to
        ' the view, so both load through it.
        _uow = New UnitOfWork(XpoDefault.DataLayer)
        ' History is filtered through the ClientGUID of each record's Client reference.
        Dim _ClientHistoryList As XPCollection(Of ClientHistory) = New XPCollection(Of ClientHistory)(_uow, New BinaryOperator("Client.ClientGUID", _ClientHistoryClientGUID, BinaryOperatorType.Equal))
        _view.ClientHistory = _ClientHistoryList


        'Client

        Dim _client As New XPCollection(Of Client)(_uow, New BinaryOperator(Client.Fields.ClientGUID, _ClientHistoryClientGUID, BinaryOperatorType.Equal))

        _view.ClientData = _client


        'Client Address
        Dim _ClientAddress As DataTable = myDataTableBuilder.GetDataTable(String.Format("SELECT AddressType,  AddressLine1, AddressLine2, AddressNotes, Suburb, Postcode, StateRegion FROM [Address] LEFT OUTER JOIN Postcode ON Postcode.PostcodeGUID = [Address].PostcodeGUID LEFT OUTER JOIN AddressType ON AddressType.AddressTypeGUID = [Address].AddressTypeGUID LEFT OUTER JOIN StateRegion ON StateRegion.StateID = Postcode.StateID  WHERE ClientGUID = '{0}'", _ClientHistoryClientGUID))
        ' Address, email and phone data are fetched as plain tables keyed on the same client GUID.
        _view.ClientAddressData = _ClientAddress

        'Client Email
        Dim _ClientEmail As DataTable = myDataTableBuilder.GetDataTable(String.Format("SELECT * FROM Email WHERE ClientGUID = '{0}'", _ClientHistoryClientGUID))
        _view.ClientEmailData = _ClientEmail

        'Client Phone
        Dim _ClientPhone As DataTable = myDataTableBuilder.GetDataTable(String.Format("SELECT * FROM Phone WHERE ClientGUID = '{0}'", _ClientHistoryClientGUID))
        _view.ClientPhoneData = _ClientPhone

    End Sub

    ''' <summary>
    ''' Deletes rows whose IsCurrentReferral equals False, from last to first, and returns the same
    ''' table. Rows where the value is DBNull are kept, and the caller must call AcceptChanges to
    ''' drop the deleted rows.
    ''' </summary>
    Private Function GetCurrentReferral(_referralFields As DataTable) As DataTable

        For i As Integer = _referralFields.Rows.Count To 1 Step -1
            If _referralFields.Rows(i - 1)("IsCurrentReferral").Equals(False) Then
                _referralFields.Rows(i - 1).Delete()
            End If
        Next

        Return _referralFields
    End Function

#End Region
#Region "IClientDocumentAdd Implemtations"

    ''' <summary>
    ''' The document that docPresenter saves; RecordLetterSent replaces it on each call.
    ''' </summary>
    Property Document As Document Implements IClientDocumentAdd.Document
        Get
            Return _document
        End Get
        Set(value As Document)
            _document = value
        End Set
    End Property
    Property DocumentLogPath As String Implements IClientDocumentAdd.DocumentLogPath
        Get
            Return _documentLogPath
        End Get
        Set(value As String)
            _documentLogPath = value
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Adds a new Snippet into the DB
    ''' </summary>
    ''' <param name="snippetDesc">Snippet Description</param>
    ''' <param name="snippetCat">Snippet Category</param>
    ''' <param name="snippetTxt">Snippet Text</param>
    Public Sub AddSnippet(ByVal snippetDesc As String, ByVal snippetCat As Guid, ByVal snippetTxt As String, ByVal SnippetRichTxt As String)

        ' Creates the snippet in its own unit of work, commits it, then rebuilds the snippet list
        ' so the view shows it. When no category has key snippetCat, GetObjectByKey gives Nothing
        ' and the snippet is saved without a category.
        Dim oSnippetUoW As New UnitOfWork(XpoDefault.DataLayer)

        Dim oSnippet As New Snippets(oSnippetUoW)

        oSnippet.SnippetCategory = oSnippetUoW.GetObjectByKey(Of SnippetCategory)(snippetCat)
        oSnippet.SnippetDescription = snippetDesc
        oSnippet.SnippetText = snippetTxt
        oSnippet.SnippetRichText = SnippetRichTxt

        oSnippetUoW.CommitChanges()
        GetSnippetList()

    End Sub
    ''' <summary>
    ''' Finds ClientAccess rows for the client flagged as primary practitioner through the shared
    ''' uow and returns the Users object of the first one, or Nothing when there is none. With
    ''' several such rows, the one returned depends on the collection's load order.
    ''' </summary>
    Public Function GetClientPractitioner(clientGUID As Guid) As Users
        Dim clientAccs = New XPCollection(Of ClientAccess)(uow, CriteriaOperator.Parse("Client = ? AND PrimaryPractitioner = 1", clientGUID))
        If clientAccs.Count = 0 Then
            Return Nothing
        Else
            Return uow.GetObjectByKey(Of Users)(clientAccs(0).User.UserID)
        End If

    End Function


End Class
