Namespace vellaLix.Data

    ''' <summary>
    ''' A location row mapped by XPO; the integer key is generated by the data store on insert, and
    ''' XPLiteObject adds no optimistic-locking or deferred-deletion columns.
    ''' </summary>
    Public Class Locations
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property LocationID As Integer
        Public Property Location As String
        Public Property LocationAddressLine1 As String
        Public Property LocationAddressLine2 As String
        ''' <summary>
        ''' Stored as the Postcode's key in the PostcodeGUID column and read back as a Postcode
        ''' object.
        ''' </summary>
        <Persistent("PostcodeGUID")> Public Property Postcode As Postcode
        Public Property LocationPhone As String
        Public Property LocationFax As String
        Public Property LocationEmail As String
        Public Property LocationInactive As Boolean
        Public Property System As Boolean
        ''' <summary>The location's label colour on the scheduler, as an ARGB integer.</summary>
        Public Property LocationColour As Integer

        ''' <summary>
        ''' One shared instance built with no prefix, so each operand names a top-level property;
        ''' for example, Fields.LocationInactive gives "LocationInactive".
        ''' </summary>
        Public Shared ReadOnly Property Fields As New FieldsClass()

        ''' <summary>
        ''' Hides PersistentBase.FieldsClass but keeps its members; the string constructor sets the
        ''' prefix that GetNestedName puts in front of each name.
        ''' </summary>
        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Location As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("Location"))
                End Get
            End Property
            Public ReadOnly Property LocationInactive As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("LocationInactive"))
                End Get
            End Property
            Public ReadOnly Property System As OperandProperty
                Get
                    Return New OperandProperty(GetNestedName("System"))
                End Get
            End Property
        End Class
    End Class

End Namespace
