Imports DevExpress.Xpo
Imports vellaLix.DallaNia
Imports vellaLix.Data

''' <summary>
''' Does a caller's part: adds a client through ClientNewPresenter, then lists it with
''' ClientSearchPresenterNew, on the local PostgreSQL database named by the settings.
''' </summary>
Module Program

    Sub Main(args As String())
        MPLicense.Config.SetRegistryValue("LocalSQLServer", "127.0.0.1")
        ' The first argument names the database, else "vellalix_example"; the host is written
        ' first so the connection string Config builds from these registry values points at the
        ' local server.
        MPLicense.Config.SetRegistryValue("LocalDBName", If(args.Length > 0, args(0), "vellalix_example"))
        Database.Connect()

        ' The practice's user logs in; the role may see every client (permission 4000).
        Using uow As New UnitOfWork(XpoDefault.DataLayer)
            ' Seeding happens only while user 1 is missing, so running again adds no duplicate
            ' role or user; permission 4000 is reused when it already exists.
            If uow.GetObjectByKey(Of Users)(1) Is Nothing Then
                Dim role As New Role(uow)
                Dim allClients = If(uow.GetObjectByKey(Of Permission)(4000), New Permission(uow) With {.PermissionID = 4000})
                ' The role and permission are committed before the link and the user are built,
                ' and the user takes its RoleID from that role.
                uow.CommitChanges()
                Dim rolePermission As New RolePermissions(uow) With {.Role = role, .Permissions = allClients, .Permitted = True}
                Dim user As New Users(uow) With {.UserID = 1, .UserFirstName = "Pat", .UserLastName = "Clinician", .RoleID = role.RoleID, .UserEnabled = True}
                uow.CommitChanges()
            End If
        End Using
        ' Config.GetUserID reads this value, which gives 0 while it is missing or not a number.
        MPLicense.Config.SetRegistryValue("UserID", "1")

        Dim newClient As New ClientNewPresenter(New NewClientView())
        ' The client is created in the presenter's unit of work, so committing newClient.Uow saves
        ' it.
        Dim client As New Client(newClient.Uow) With {
            .FriendlyClientID = newClient.GetNewClientID(), .ClientEntryTypeID = 1, .FirstName = "Ada", .LastName = "Lovelace"}
        newClient.Uow.CommitChanges()
        Console.WriteLine("Added client {0} {1}, ID {2}", client.FirstName, client.LastName, client.FriendlyClientID)

        ' Searching by "All" with SearchView, whose UserID is 1, the same user seeded above.
        Dim search As New ClientSearchPresenterNew(New SearchView(), ClientSearchPresenterNew.SearchByOption.All, "")
        ' The view's ClientList setter discards what it gets, so the rows are taken from this
        ' return value.
        Dim found = search.GetClientsByAll("Lovelace", Nothing)
        Console.WriteLine("Search for 'Lovelace' found {0} client(s):", found.Rows.Count)
        For Each row As DataRow In found.Rows
            ' Convert.ToString turns null and DBNull values into empty strings, so every column
            ' prints.
            Console.WriteLine("  " & String.Join(" | ", row.ItemArray.Select(Function(v) Convert.ToString(v))))
        Next
    End Sub

    ''' <summary>The caller's view for a new client: it keeps what the presenter hands it.</summary>
    Private Class NewClientView
        Implements IClientNew
        ''' <summary>
        ''' Only ClientGUID and PhoneTypes keep their values; every list setter below discards what
        ''' the presenter hands it.
        ''' </summary>
        Public Property ClientGUID As Guid Implements IClientNew.ClientGUID
        Public WriteOnly Property PostalCodeList As XPCollection(Of Postcode) Implements IClientNew.PostalCodeList
            Set(value As XPCollection(Of Postcode))
            End Set
        End Property
        Public WriteOnly Property MaritalStatusList As XPCollection(Of MaritalStatus) Implements IClientNew.MaritalStatusList
            Set(value As XPCollection(Of MaritalStatus))
            End Set
        End Property
        Public WriteOnly Property ClientTitleList As XPCollection(Of Titles) Implements IClientNew.ClientTitleList
            Set(value As XPCollection(Of Titles))
            End Set
        End Property
        Public WriteOnly Property OccupationList As XPCollection(Of Occupations) Implements IClientNew.OccupationList
            Set(value As XPCollection(Of Occupations))
            End Set
        End Property
        Public WriteOnly Property EthnicityList As XPCollection(Of Ethnicity) Implements IClientNew.EthnicityList
            Set(value As XPCollection(Of Ethnicity))
            End Set
        End Property
        Public WriteOnly Property HealthFundList As XPCollection(Of HealthFund) Implements IClientNew.HealthFundList
            Set(value As XPCollection(Of HealthFund))
            End Set
        End Property
        Public WriteOnly Property PreferredPaymentTypeList As XPCollection(Of PaymentTypes) Implements IClientNew.PreferredPaymentTypeList
            Set(value As XPCollection(Of PaymentTypes))
            End Set
        End Property
        Public WriteOnly Property ThirdPartyList As XPCollection(Of Client) Implements IClientNew.ThirdPartyList
            Set(value As XPCollection(Of Client))
            End Set
        End Property
        Public Property PhoneTypes As XPCollection(Of PhoneType) Implements IClientNew.PhoneTypes
        Public WriteOnly Property PossibleMatchesList As DataTable Implements IClientNew.PossibleMatchesList
            Set(value As DataTable)
            End Set
        End Property
    End Class

    ''' <summary>The caller's search view.</summary>
    Private Class SearchView
        Implements IClientSearchNew
        Public WriteOnly Property ClientList As DataTable Implements IClientSearchNew.ClientList
            Set(value As DataTable)
            End Set
        End Property
        ''' <summary>
        ''' Fixed at 1, the user seeded in Main.
        ''' </summary>
        Public ReadOnly Property UserID As Integer = 1 Implements IClientSearchNew.UserID
        ''' <summary>
        ''' Navigation requests from the presenter are ignored; this view has no screens to open.
        ''' </summary>
        Public Sub GoToAppointment(ClientGUID As Guid, AppointmentDate As Date, CreateInvoice As Boolean) Implements IClientSearchNew.GoToAppointment
        End Sub
        Public Sub GoToInvoices(ClientGUID As Guid) Implements IClientSearchNew.GoToInvoices
        End Sub
        Public Sub SearchClient() Implements IClientSearchNew.SearchClient
        End Sub
    End Class

End Module
