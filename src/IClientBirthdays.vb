' Birthday report view with start and end dates and a write-only result DataTable.
Imports vellaLix

Public Interface IClientBirthdays
    Inherits IReport

    Property StartDate() As Date
    Property EndDate() As Date
    WriteOnly Property CLientBirthdaysList() As DataTable
End Interface
