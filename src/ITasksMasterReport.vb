' Task report extending IReport: it takes tasks, clients, practitioners as Data.Users and task
' templates write-only, and exchanges the start and end dates that bound the report.
Imports DevExpress.Xpo
Imports System.Collections.Generic

Public Interface ITasksMasterReport
    Inherits IReport

    WriteOnly Property TaskList() As XPCollection(Of Data.Task)
    WriteOnly Property ClientList() As ICollection(Of Data.UserVisibleClientList)
    WriteOnly Property PractitionerList() As XPCollection(Of Data.Users)
    WriteOnly Property TaskTemplateList() As XPCollection(Of Data.TaskTemplate)
    Property StartDate() As Date
    Property EndDate() As Date

End Interface
