Namespace vellaLix.Data

    ''' <summary>A client's membership of a segment; the table is ClientSegments, as the SQL in src/ names it.</summary>
    <Persistent("ClientSegments")>
    Public Class ClientSegment
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property ClientSegmentGUID As Guid
        ''' <summary>
        ''' The client's key goes in the ClientGUID column of the ClientSegments table. The
        ''' association name must match the collection on Client.
        ''' </summary>
        <Persistent("ClientGUID"), Association("Client-Segments")> Public Property Client As Client
        ''' <summary>
        ''' A plain reference without an association, stored in the SegmentGUID column.
        ''' </summary>
        <Persistent("SegmentGUID")> Public Property Segment As Segment

        Public Shared ReadOnly Property Fields As New FieldsClass()

        Public Shadows Class FieldsClass
            Inherits PersistentBase.FieldsClass
            Public Sub New()
                MyBase.New()
            End Sub
            Public Sub New(propertyName As String)
                MyBase.New(propertyName)
            End Sub
            Public ReadOnly Property Segment As OperandProperty
                Get
                    ' This returns an OperandProperty rather than a nested FieldsClass. Criteria
                    ' can compare the segment reference itself, but cannot reach Segment's members
                    ' through Fields.
                    Return New OperandProperty(GetNestedName("Segment"))
                End Get
            End Property
        End Class
    End Class

End Namespace
