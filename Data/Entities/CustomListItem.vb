Namespace vellaLix.Data

    Public Class CustomListItem
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property CustomListItemGUID As Guid
        ''' <summary>
        ''' A plain Guid linking the item to its list. XPO keeps no reference or association for it,
        ''' so nothing here checks that the list exists.
        ''' </summary>
        Public Property CustomListGUID As Guid

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property CustomListGUID As OperandProperty
                Get
                    ' This lets a query fetch the items of one list by comparing this path with
                    ' the list's CustomListGUID.
                    Return New OperandProperty(GetNestedName("CustomListGUID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
