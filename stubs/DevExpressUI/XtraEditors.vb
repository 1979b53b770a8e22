' Stand-in for DevExpress.XtraEditors (LookUpEdit, CheckedListBoxControl, XtraMessageBox) with .Repository and
' .Controls: our own plain WinForms code, not the library.
Imports System.Collections.ObjectModel
Imports System.Windows.Forms

Namespace DevExpress.XtraEditors

    ''' <summary>A drop-down lookup editor; its settings live in Properties.</summary>
    Public Class LookUpEdit
        Inherits Control

        Public ReadOnly Property Properties As New Repository.RepositoryItemLookUpEdit()
    End Class

    ''' <summary>A list of values, each with a check state.</summary>
    Public Class CheckedListBoxControl
        Inherits Control

        Public ReadOnly Property Items As New Controls.CheckedListBoxItemCollection()
    End Class

    ''' <summary>Message box: shows a real WinForms MessageBox.</summary>
    Public NotInheritable Class XtraMessageBox

        Private Sub New()
        End Sub

        Public Shared Function Show(text As String, caption As String) As DialogResult
            Return MessageBox.Show(text, caption)
        End Function

        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons) As DialogResult
            Return MessageBox.Show(text, caption, buttons)
        End Function

        Public Shared Function Show(text As String, caption As String, buttons As MessageBoxButtons, icon As MessageBoxIcon) As DialogResult
            Return MessageBox.Show(text, caption, buttons, icon)
        End Function

    End Class

End Namespace

Namespace DevExpress.XtraEditors.Controls

    Public Enum TextEditStyles
        Standard = 0
        DisableTextEditor = 1
    End Enum

    Public Class CheckedListBoxItem

        Public Sub New()
        End Sub

        Public Sub New(value As Object)
            Me.Value = value
        End Sub

        Public Sub New(value As Object, checkState As CheckState)
            Me.Value = value
            Me.CheckState = checkState
        End Sub

        Public Property Value As Object
        Public Property CheckState As CheckState
    End Class

    ''' <summary>The items of a CheckedListBoxControl (Add, Count, Item(index)).</summary>
    Public Class CheckedListBoxItemCollection
        Inherits Collection(Of CheckedListBoxItem)
    End Class

End Namespace

Namespace DevExpress.XtraEditors.Repository

    ''' <summary>The settings of a lookup editor, standalone or inside a grid.</summary>
    Public Class RepositoryItemLookUpEdit
        Public Property DisplayMember As String = ""
        Public Property ValueMember As String = ""
        Public Property TextEditStyle As DevExpress.XtraEditors.Controls.TextEditStyles = DevExpress.XtraEditors.Controls.TextEditStyles.Standard
        Public Property ShowHeader As Boolean = True
        Public Property ShowFooter As Boolean = True
        Public Property DropDownRows As Integer = 7
        Public Property AllowNullInput As DevExpress.Utils.DefaultBoolean = DevExpress.Utils.DefaultBoolean.Default
        Public Property NullText As String = ""
        Public Property NullValuePromptShowForEmptyValue As Boolean
    End Class

End Namespace
