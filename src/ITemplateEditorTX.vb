' Declares the properties an implementing class exposes for composing letters and emails: client,
' appointment, consultation, referrer, history, address, email and phone data, plus template,
' subject, recipient, attachment and user settings. The data comes as ADO.NET DataTables, XPO
' collections or plain values. Every property is read-write except LayoutFilePath, which callers
' can only read.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface ITemplateEditorTX
    ReadOnly Property LayoutFilePath() As String
    ''' <summary>
    ''' Typed as ICollection rather than XPCollection, so any collection of UserVisibleClientList
    ''' can be assigned here.
    ''' </summary>
    Property ClientList() As ICollection(Of UserVisibleClientList)
    Property ClientAppointmentList() As XPDataView
    Property LetterDataSource() As String
    Property LetterTemplateList() As DataTable
    Property EmailSubject() As String
    Property Recipients() As String()
    Property ClientGUID() As Guid
    Property AppointmentGUID() As Guid
    Property SelectedTemplate() As String
    Property FileAttachment() As String
    Property TemplateLocation() As String
    Property ConsultationItems() As DataTable
    Property ReferrerItems() As DataTable
    Property ClientHistoryItems() As DataTable
    Property AppointmentItems() As DataTable
    Property ClientItems() As DataTable
    Property ClientAddressItems() As DataTable
    ''' <summary>
    ''' Snippets come as an XPO collection of SnippetCategory, not a DataTable like most item lists.
    ''' </summary>
    Property SnippetItems() As XPCollection(Of SnippetCategory)
    Property ClientTables() As DataTable
    Property ClientEmailItems() As DataTable
    Property ClientPhoneItems() As DataTable
    Property AppointmentData() As DataTable
    Property ConsultationData() As DataTable
    Property ClientHistory() As XPCollection(Of ClientHistory)
    Property ClientData() As XPCollection(Of Client)
    Property ReferrerData() As DataTable
    Property ClientAddressData() As DataTable
    Property ClientEmailData() As DataTable
    Property ClientPhoneData() As DataTable
    Property UserID() As Integer
End Interface
