' Declares template properties; ContactTypeList is write-only, so callers can set it but never
' read it back.
Imports DevExpress.Xpo
Imports vellaLix.Data

Public Interface ITemplates
    Property MessageType() As ApplicationEnums.ReminderType
    Property TemplateList() As XPCollection(Of Templates)
    WriteOnly Property ContactTypeList() As XPCollection(Of ContactTypes)
    Property Template() As Templates
End Interface
