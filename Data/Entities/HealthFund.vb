Namespace vellaLix.Data

    Public Class HealthFund
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property HealthFundGUID As Guid
        ''' <summary>
        ''' The column stays HealthFund, while the property has an underscore.
        ''' </summary>
        <Persistent("HealthFund")> Public Property HealthFund_ As String
        ''' <summary>
        ''' Enabled and System are plain flags, and nothing in this class acts on them.
        ''' </summary>
        Public Property Enabled As Boolean
        Public Property System As Boolean

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property HealthFund_ As OperandProperty
                Get
                    ' The criteria path is the property name HealthFund_, which XPO maps to the
                    ' HealthFund column.
                    Return New OperandProperty(GetNestedName("HealthFund_"))
                End Get
            End Property
        End Class
    End Class

End Namespace
