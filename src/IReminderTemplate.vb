' Exposes an editable collection whose elements are Data.Templates records.
Imports DevExpress.Xpo

Public Interface IReminderTemplate

    Property ReminderTemplateList() As XPCollection(Of Data.Templates)
End Interface
