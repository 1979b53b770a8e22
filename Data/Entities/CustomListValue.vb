Namespace vellaLix.Data

    Public Class CustomListValue
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property CustomListValueGUID As Guid
        ''' <summary>
        ''' A value sits where one list field meets one list item. Both links are bare Guids, with
        ''' no references or associations.
        ''' </summary>
        Public Property CustomListFieldGUID As Guid
        ''' <summary>
        ''' The pair of CustomListFieldGUID and CustomListItemGUID identifies the cell, but no
        ''' unique index on the pair is declared here.
        ''' </summary>
        Public Property CustomListItemGUID As Guid

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property CustomListFieldGUID As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("CustomListFieldGUID"))
                End Get
            End Property
            Public ReadOnly Property CustomListItemGUID As OperandProperty
                Get
                    ' Criteria on both paths together pick a single cell, while criteria on this
                    ' path alone return all values of one item.
                    Return New OperandProperty(GetNestedName("CustomListItemGUID"))
                End Get
            End Property
        End Class
    End Class

End Namespace
