' Holds editable task templates and checks, by GUID, whether a template record may be deleted.
Imports DevExpress.Xpo
Public Interface ITaskTemplate
    Function CanDeleteRecord(ByVal RecordID As Guid) As Boolean
    Property TaskTemplateList() As XPCollection(Of Data.TaskTemplate)
End Interface
