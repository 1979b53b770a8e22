' Shared contract for maintenance screens. It covers the grid's auto-filter row, resetting the
' layout, and showing records related to a row, either before deleting it or on request.
Imports vellaLix

Public Interface IBaseMaintenance
    Property ShowAutoFilterRow() As Boolean
    Sub ResetLayout()
    ''' <summary>
    ''' Each of the two Show methods is overloaded for Guid and Integer record keys, so tables with
    ''' either key type use the same call.
    ''' </summary>
    Sub ShowDeletionRelatedRecords(ByVal Table As ApplicationEnums.MaintenanceTables, ByVal RecordID As Guid, _
                              ByVal RecordName As String, Optional ByVal SecondTableToCheck As Boolean = False)
    Sub ShowDeletionRelatedRecords(ByVal Table As ApplicationEnums.MaintenanceTables, ByVal RecordID As Integer, _
                             ByVal RecordName As String, Optional ByVal SecondTableToCheck As Boolean = False)
    ''' <summary>
    ''' Uses the same parameters as ShowDeletionRelatedRecords, as a separate call that is not made
    ''' for a deletion.
    ''' </summary>
    Sub ShowRelatedRecords(ByVal Table As ApplicationEnums.MaintenanceTables, ByVal RecordID As Integer, _
                              ByVal RecordName As String, Optional ByVal SecondTableToCheck As Boolean = False)
    Sub ShowRelatedRecords(ByVal Table As ApplicationEnums.MaintenanceTables, ByVal RecordID As Guid, _
                              ByVal RecordName As String, Optional ByVal SecondTableToCheck As Boolean = False)
End Interface
