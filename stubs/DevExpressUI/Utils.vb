' Stand-in for DevExpress.Utils (DefaultBoolean, NotificationCollection): our own plain code, not the library.
Imports System.Collections.ObjectModel

Namespace DevExpress.Utils

    ''' <summary>A Boolean setting that can also be left to the control's default.</summary>
    Public Enum DefaultBoolean
        [True] = 0
        [Default] = 2
    End Enum

    ''' <summary>An indexed list of T (Count, Item(index), Add, For Each).</summary>
    Public Class NotificationCollection(Of T)
        Inherits Collection(Of T)
    End Class

End Namespace
