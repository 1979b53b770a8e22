Namespace vellaLix.Data

    ''' <summary>
    ''' Grants or denies one permission to one role through the Permitted flag; role and permission
    ''' are stored by their keys in the RoleID and PermissionID columns.
    ''' </summary>
    Public Class RolePermissions
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property RolePermissionsGUID As Guid
        <Persistent("RoleID")> Public Property Role As Role
        <Persistent("PermissionID")> Public Property Permissions As Permission
        Public Property Permitted As Boolean

        ''' <summary>
        ''' The unprefixed root of the nested paths below.
        ''' </summary>
        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            ''' <summary>
            ''' Returns the target class's FieldsClass with this property's name as prefix, so
            ''' Fields.Permissions.PermissionID gives the path "Permissions.PermissionID" for
            ''' criteria across the reference.
            ''' </summary>
            Public ReadOnly Property Permissions As Permission.FieldsClass
                Get
                    Return New Permission.FieldsClass(GetNestedName("Permissions"))
                End Get
            End Property
            Public ReadOnly Property Role As Role.FieldsClass
                Get
                    Return New Role.FieldsClass(GetNestedName("Role"))
                End Get
            End Property
        End Class
    End Class

End Namespace
