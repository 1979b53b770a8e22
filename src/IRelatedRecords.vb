' Related-records contract: it names the maintenance table, a record ID as a Guid or an Integer, a
' second-table flag, and results as a DataTable or an XPCollection.
Imports DevExpress.Xpo
Imports System.Collections.Generic

Public Interface IRelatedRecords

    Property SecondTableToCheck() As Boolean
    Property TableToProcess() As ApplicationEnums.MaintenanceTables
    Property RecordID() As Guid
    Property IntRecordID() As Integer
    Property RelatedRecords() As DataTable
    Property RelatedRecordsXPO() As XPCollection
    WriteOnly Property ClientList() As ICollection(Of Data.UserVisibleClientList)

End Interface
