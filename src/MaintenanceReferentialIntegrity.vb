' Decides whether a maintenance lookup record may be deleted by using DevExpress XPO to query for
' rows in other tables that still reference its ID. Three OKToDelete overloads choose the check
' from an ApplicationEnums.MaintenanceTables value or a string: one for Integer keys, one for Guid
' keys, and one for a string name and key. The Integer and Guid overloads open their own
' UnitOfWork on XpoDefault.DataLayer. Their answer therefore comes from what that fresh session
' reads, not from unsaved objects in a caller's session. True means no referencing rows were
' found, and the class keeps no state between calls.
Imports DevExpress.Data.Filtering
Imports DevExpress.Xpo
Imports vellaLix
Imports vellaLix.Data

Public Class MaintenanceReferentialIntegrity

    ''' <summary>
    ''' Integer-keyed check. Only StateRegion and AppointmentStatus have branches. Any other Table
    ''' value leaves the Select without a Return, so the function ends and Visual Basic yields the
    ''' Boolean default, False.
    ''' </summary>
    Public Function OKToDelete(ByVal Table As ApplicationEnums.MaintenanceTables, ByVal ID As Integer) As Boolean
        ' The collections below are bound to this session and read through it.
        Dim session As UnitOfWork = New UnitOfWork(XpoDefault.DataLayer)
        Select Case Table
            Case ApplicationEnums.MaintenanceTables.StateRegion
                ' A state or region is deletable only if no Postcode refers to it. The criterion
                ' follows each Postcode's StateRegion reference to its StateID, so for ID 3 any
                ' postcode whose region has StateID 3 blocks the delete.
                Return New XPCollection(Of Postcode)(session, CriteriaOperator.Parse("StateRegion.StateID = ?", ID)).Count = 0
            Case ApplicationEnums.MaintenanceTables.AppointmentStatus
                ' The criterion text joins the generated field name with "= ?", and ID fills the
                ' positional parameter. The count is therefore of appointments whose StatusID
                ' equals ID.
                Return New XPCollection(Of Appointments)(session, CriteriaOperator.Parse(Appointments.Fields.StatusID.PropertyName & "= ?", ID)).Count = 0
        End Select
    End Function

    ''' <summary>
    ''' Guid-keyed check covering most maintenance tables. Each handled branch, except Holiday and
    ''' Snippets, counts dependent rows matching ID, and zero means the record can be deleted.
    ''' Values with no branch reach Case Else and get False, so a table added to the enum is refused
    ''' until a branch is written for it.
    ''' </summary>
    Public Function OKToDelete(ByVal Table As ApplicationEnums.MaintenanceTables, ByVal ID As Guid) As Boolean
        Dim session As UnitOfWork = New UnitOfWork(XpoDefault.DataLayer)
        Select Case Table
            Case ApplicationEnums.MaintenanceTables.Task
                ' The criterion is parsed from text, with the Guid formatted by ToString and
                ' wrapped in quotes, and is compared with Task's TaskTemplate property.
                Dim collection As XPCollection(Of Task) = New XPCollection(Of Task)(session, CriteriaOperator.Parse("TaskTemplate = '" & ID.ToString & "'"))
                ' Load fetches the matching objects before Count is read.
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.CategoryExpense
                ' The same quoted-Guid text criterion, applied here to the CategoryExpenseGUID
                ' property of Expenses.
                Dim collection As XPCollection(Of Expenses) = New XPCollection(Of Expenses)(session, CriteriaOperator.Parse("CategoryExpenseGUID = '" & ID.ToString & "'"))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.MeetingType
                ' BinaryOperator builds the equality criterion from the field operand and the Guid
                ' value without any criteria text. Here it matches on the ClientGUID reached
                ' through the appointment's Client reference.
                Dim collection As XPCollection(Of Appointments) = New XPCollection(Of Appointments)(session, New BinaryOperator(Appointments.Fields.Client.ClientGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.ThirdPartyBiller
                ' The criterion comes from applying = directly to the generated field operand
                ' instead of constructing a BinaryOperator. It compares GeneralLedger's Client
                ' with ID.
                Dim collection As XPCollection(Of GeneralLedger) = New XPCollection(Of GeneralLedger)(session, GeneralLedger.Fields.Client = ID)
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.Account
                Dim collection As XPCollection(Of Items) = New XPCollection(Of Items)(session, New BinaryOperator(Items.Fields.AccountGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.CancellationReason
                Dim collection As XPCollection(Of Appointments) = New XPCollection(Of Appointments)(session, New BinaryOperator(Appointments.Fields.CancellationReasonGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.Ethnicity
                Dim collection As XPCollection(Of Client) = New XPCollection(Of Client)(session, New BinaryOperator(Client.Fields.EthnicityGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.HealthFund
                Dim collection As XPCollection(Of Client) = New XPCollection(Of Client)(session, New BinaryOperator(Client.Fields.HealthFundGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            ' An item is deletable only when neither appointments nor invoice lines refer to it.
            Case ApplicationEnums.MaintenanceTables.Item
                Dim collection As XPCollection(Of Appointments) = New XPCollection(Of Appointments)(session, New BinaryOperator(Appointments.Fields.AppointmentItemGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Dim collection2 As XPCollection(Of InvoicesItems) = New XPCollection(Of InvoicesItems)(session, New BinaryOperator(InvoicesItems.Fields.ItemGUID, ID, BinaryOperatorType.Equal))
                ' And does not short-circuit, so both counts are read even when the first is
                ' non-zero. For example, 0 appointments and 2 invoice lines gives True And False,
                ' which is False.
                Return (collection.Count = 0) And (collection2.Count = 0)
            Case ApplicationEnums.MaintenanceTables.MedicalCondition
                ' The match goes through each ClientMedicalConditions row's MedicalCondition
                ' reference to its GUID, so a condition linked to any client blocks the delete.
                Dim collection As XPCollection(Of ClientMedicalConditions) = New XPCollection(Of ClientMedicalConditions)(session, New BinaryOperator(ClientMedicalConditions.Fields.MedicalCondition.MedicalConditionGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.Medication
                Dim collection As XPCollection(Of ClientMedications) = New XPCollection(Of ClientMedications)(session, New BinaryOperator(ClientMedications.Fields.Medications.MedicationGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.Occupation
                Dim collection As XPCollection(Of Client) = New XPCollection(Of Client)(session, New BinaryOperator(Client.Fields.OccupationGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.PaymentType
                ' A payment type is checked in two places: clients' preferred payment type and
                ' general ledger entries.
                Dim collection1 As XPCollection(Of Client) = New XPCollection(Of Client)(session, New BinaryOperator(Client.Fields.PreferredPaymentTypeGUID, ID, BinaryOperatorType.Equal))
                collection1.Load()
                ' This count is captured in a local before the second collection is built.
                Dim collection1count As Integer = collection1.Count
                Dim collection2 As XPCollection(Of GeneralLedger) = New XPCollection(Of GeneralLedger)(session, New BinaryOperator(GeneralLedger.Fields.GLPaymentTypeGUID, ID, BinaryOperatorType.Equal))
                collection1.Load()
                Dim collection2count As Integer = collection2.Count

                ' Deletable only when both captured counts are zero. For example, 1 client and 0
                ' ledger rows gives False.
                Return (collection1count = 0) And (collection2count = 0)

            Case ApplicationEnums.MaintenanceTables.PhoneType
                ' Phone rows are matched on their PhoneType property compared directly with the
                ' Guid key.
                Dim collection As XPCollection(Of Phone) = New XPCollection(Of Phone)(session, New BinaryOperator(Phone.Fields.PhoneType, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.Postcode
                ' The Address's Postcode property is compared with the Guid key, so any address
                ' using the postcode blocks the delete.
                Dim collection As XPCollection(Of Address) = New XPCollection(Of Address)(session, New BinaryOperator(Address.Fields.Postcode, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.Referrer
                Dim collection As XPCollection(Of Referral) = New XPCollection(Of Referral)(session, New BinaryOperator(Referral.Fields.Referrers, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.ReferralReason
                Dim collection As XPCollection(Of Referral) = New XPCollection(Of Referral)(session, New BinaryOperator(Referral.Fields.ReferralReason, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.Title
                Dim collection As XPCollection(Of Client) = New XPCollection(Of Client)(session, New BinaryOperator(Client.Fields.ClientTitleGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.ReferralSource
                ' A referral source counts as in use when any Referrers row points at it. Referral
                ' rows are not checked for this table.
                Dim collection As XPCollection(Of Referrers) = New XPCollection(Of Referrers)(session, New BinaryOperator(Referrers.Fields.ReferralSourceGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.Supplement
                Dim collection As XPCollection(Of ClientSupplements) = New XPCollection(Of ClientSupplements)(session, New BinaryOperator(ClientSupplements.Fields.Supplements.SupplementGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.BenefitType
                Dim collection As XPCollection(Of Client) = New XPCollection(Of Client)(session, New BinaryOperator(Client.Fields.BenefitTypeGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.MaritalStatus
                Dim collection As XPCollection(Of Client) = New XPCollection(Of Client)(session, New BinaryOperator(Client.Fields.MaritalStatusGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.CustomList
                ' A custom list is blocked by its own items, so its items must be removed before
                ' the list can pass this check.
                Dim collection As XPCollection(Of CustomListItem) = New XPCollection(Of CustomListItem)(session, New BinaryOperator(CustomListItem.Fields.CustomListGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.CustomListField
                ' Values are keyed both by field and by item. This branch checks the field key,
                ' and the next branch checks the item key.
                Dim collection As XPCollection(Of CustomListValue) = New XPCollection(Of CustomListValue)(session, New BinaryOperator(CustomListValue.Fields.CustomListFieldGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.CustomListItem
                Dim collection As XPCollection(Of CustomListValue) = New XPCollection(Of CustomListValue)(session, New BinaryOperator(CustomListValue.Fields.CustomListItemGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.GSTCode
                Dim collection As XPCollection(Of Items) = New XPCollection(Of Items)(session, New BinaryOperator(Items.Fields.GSTCodeGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            ' No dependent table is checked, so a holiday is always reported as deletable.
            Case ApplicationEnums.MaintenanceTables.Holiday
                Return True
            ' Also always deletable. The SnippetCategory branch below, by contrast, is blocked by
            ' any Snippets row in that category.
            Case ApplicationEnums.MaintenanceTables.Snippets
                Return True
            Case ApplicationEnums.MaintenanceTables.Segment
                Dim collection As XPCollection(Of ClientSegment) = New XPCollection(Of ClientSegment)(session, New BinaryOperator(ClientSegment.Fields.Segment, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.Referral
                Dim collection As XPCollection(Of Appointments) = New XPCollection(Of Appointments)(session, New BinaryOperator(Appointments.Fields.AppointmentReferralGUID, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0
            Case ApplicationEnums.MaintenanceTables.SnippetCategory
                Dim collection As XPCollection(Of Snippets) = New XPCollection(Of Snippets)(session, New BinaryOperator(Snippets.Fields.SnippetCategory, ID, BinaryOperatorType.Equal))
                collection.Load()
                Return collection.Count = 0

            ' Any enum value without a branch is refused.
            Case Else
                Return False
        End Select
    End Function

    ''' <summary>
    ''' The Select has only Case Else, so every table name and ID returns False and no session is
    ''' opened.
    ''' </summary>
    Public Function OKToDelete(ByVal Table As String, ByVal ID As String) As Boolean
        Select Case Table
            Case Else
                Return False
        End Select
    End Function

End Class
