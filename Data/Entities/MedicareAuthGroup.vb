Namespace vellaLix.Data

    ''' <summary>
    ''' A Medicare authorisation group that has its own integer AuthGroupId next to the generated
    ''' Guid key, and lists the providers that belong to it.
    ''' </summary>
    Public Class MedicareAuthGroup
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property MedicareAuthGroupGUID As Guid
        ''' <summary>
        ''' This is held apart from the Guid key, and no attribute here makes it unique.
        ''' </summary>
        Public Property AuthGroupId As Integer
        Public Property AuthGroupName As String
        Public Property AuthGroupActive As Boolean
        Public Property MinorId As Integer
        ''' <summary>
        ''' This is the other side of ProviderDetails.MedicareAuthGroup. The association name must
        ''' match on both sides, and the string passed to GetCollection must match this property's
        ''' name.
        ''' </summary>
        <Association("MedicareAuthGroup-Providers")> Public ReadOnly Property Providers As XPCollection(Of ProviderDetails)
            Get
                Return GetCollection(Of ProviderDetails)("Providers")
            End Get
        End Property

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
            ''' Only the group id and name have typed criteria operands here.
            ''' </summary>
            Public ReadOnly Property AuthGroupId As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("AuthGroupId"))
                End Get
            End Property
            Public ReadOnly Property AuthGroupName As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("AuthGroupName"))
                End Get
            End Property
        End Class
    End Class

End Namespace
