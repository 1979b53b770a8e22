Namespace vellaLix.Data

    ''' <summary>
    ''' Settings for how one user sees one practitioner's calendar; both ends are Users references,
    ''' saved as keys in the columns UserID and PractitionerID.
    ''' </summary>
    Public Class CalendarVisibility
        Inherits XPLiteObject

        Public Sub New(session As Session)
            MyBase.New(session)
        End Sub

        <Key(True)> Public Property CalendarVisibilityGUID As Guid
        ''' <summary>The user who sees the calendar.</summary>
        <Persistent("UserID")> Public Property User As Users
        ''' <summary>The practitioner whose calendar it is.</summary>
        <Persistent("PractitionerID")> Public Property Practitioner As Users
        Public Property ShowCalendar As Boolean
        Public Property CalendarReadOnly As Boolean
        Public Property CalendarOrder As Integer

        ''' <summary>Discards unsaved edits: reads the stored values again.</summary>
        Public Sub RejectChanges()
            ' Reload reads the persistent values again from the database through the object's
            ' session, so any edits not yet committed are lost.
            Reload()
        End Sub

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
            ''' Returns the nested Users field set with the prefix "Practitioner", so its operands
            ''' build paths under "Practitioner."; User below does the same under "User.".
            ''' </summary>
            Public ReadOnly Property Practitioner As Users.FieldsClass
                Get
                    Return New Users.FieldsClass(GetNestedName("Practitioner"))
                End Get
            End Property
            Public ReadOnly Property User As Users.FieldsClass
                Get
                    Return New Users.FieldsClass(GetNestedName("User"))
                End Get
            End Property
        End Class
    End Class

End Namespace
