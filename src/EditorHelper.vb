' Applies one shared look-up editor setup to both a stand-alone LookUpEdit and a grid repository
' LookUpEdit item, so drop-downs look and behave the same way: no typing, no header or footer,
' seven visible rows, and null allowed.
Imports DevExpress.XtraEditors.Repository
Imports DevExpress.XtraEditors.Controls

Public Class EditorHelper

	Public Shared Sub InitLookUpEdit(ByVal lookUpEditor As DevExpress.XtraEditors.LookUpEdit, ByVal displayMember As String, ByVal valueMember As String, ByVal nullText As String)
		lookUpEditor.Properties.DisplayMember = displayMember
		lookUpEditor.Properties.ValueMember = valueMember
		lookUpEditor.Properties.TextEditStyle = TextEditStyles.DisableTextEditor
		lookUpEditor.Properties.ShowHeader = False
		lookUpEditor.Properties.ShowFooter = False
		lookUpEditor.Properties.DropDownRows = 7
		lookUpEditor.Properties.AllowNullInput = DevExpress.Utils.DefaultBoolean.True

		' The "(Select)" prompt is set only when nullText is empty; a non-empty argument leaves
		' the editor's NullText as it was.
		If nullText.Equals(String.Empty) Then
			lookUpEditor.Properties.NullText = "(Select)"
		End If
		lookUpEditor.Properties.NullValuePromptShowForEmptyValue = True

	End Sub
	Public Shared Sub InitLookUpEdit(ByVal lookUpEditor As RepositoryItemLookUpEdit, ByVal displayMember As String, ByVal valueMember As String, ByVal nullText As String)
		lookUpEditor.DisplayMember = displayMember
		lookUpEditor.ValueMember = valueMember
		lookUpEditor.TextEditStyle = TextEditStyles.DisableTextEditor
		lookUpEditor.ShowHeader = False
		lookUpEditor.ShowFooter = False
		lookUpEditor.DropDownRows = 7
		lookUpEditor.AllowNullInput = DevExpress.Utils.DefaultBoolean.True

		If nullText.Equals(String.Empty) Then
			lookUpEditor.NullText = "(Select)"
		End If
		lookUpEditor.NullValuePromptShowForEmptyValue = True

	End Sub
End Class
