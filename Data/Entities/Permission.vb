Namespace vellaLix.Data

    ''' <summary>A permission code (RolePermissions.PermissionID); the codes are fixed.</summary>
    Public Class Permission
        Inherits XPLiteObject

        ''' <summary>
        ''' XPO calls this with the session that loads the row, and new objects are created through
        ''' it too.
        ''' </summary>
        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        ''' <summary>
        ''' This is a plain Key, not Key(True), so XPO does not generate it. The code must be set
        ''' before a new object is saved, and it is the value stored in the PermissionID column of
        ''' RolePermissions.
        ''' </summary>
        <Key> Public Property PermissionID As Integer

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
            ''' Gives "PermissionID", or "Permissions.PermissionID" when reached through
            ''' RolePermissions.Fields.Permissions.
            ''' </summary>
            Public ReadOnly Property PermissionID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("PermissionID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
