Namespace vellaLix.Data

    Public Class ClientSupplements
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ClientSupplementGUID As Guid
        ''' <summary>
        ''' The client's key is stored as ClientGUID, and the association name pairs this with
        ''' Client's supplements collection.
        ''' </summary>
        <Persistent("ClientGUID"), Association("Client-ClientSupplements")> Public Property Client As Client
        ''' <summary>
        ''' A one-way reference whose key is saved in the SupplementGUID column.
        ''' </summary>
        <Persistent("SupplementGUID")> Public Property Supplements As Supplements

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Supplements As Supplements.FieldsClass
                Get
                    ' This gives the path Supplements, so criteria can reach into the linked
                    ' supplement's members.
                    Return New Supplements.FieldsClass(GetNestedName("Supplements"))
                End Get
            End Property
        End Class
    End Class

End Namespace
