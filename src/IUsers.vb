' Declares a user list and the single user being edited, with readable title and role lists. It
' also has six write-only lookups: locations, health funds, SMS, SMS-confirmation and email
' templates, and authorisation groups.
Imports DevExpress.Xpo
Imports vellaLix.Data
Public Interface IUsers
    Property UserList() As XPCollection(Of Users)
    Property User() As Users
    Property TitleList() As XPCollection(Of Titles)
    Property RoleList() As XPCollection(Of Role)
    WriteOnly Property LocationsList() As XPCollection(Of Locations)
    WriteOnly Property HealthFundList() As XPCollection(Of HealthFund)
    ''' <summary>
    ''' The SMS, SMS-confirmation and email lists share the Templates type, so each must be assigned
    ''' separately.
    ''' </summary>
    WriteOnly Property SMSTemplateList() As XPCollection(Of Templates)
    WriteOnly Property SMSConfirmationTemplateList() As XPCollection(Of Templates)
    WriteOnly Property EmailTemplateList() As XPCollection(Of Templates)
    WriteOnly Property MedicareAuthGroupList() As XPCollection(Of MedicareAuthGroup)
End Interface
