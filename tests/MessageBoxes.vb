Imports System.Windows.Forms

''' <summary>
''' Answers the message boxes a presenter shows while it is in use, as a person would: a WinForms timer,
''' which ticks inside the box's modal loop, closes each open dialog with the given result and keeps its caption and message.
''' </summary>
Public NotInheritable Class MessageBoxes
    Implements IDisposable

    Private ReadOnly _timer As New Timer With {.Interval = 50}
    Public ReadOnly Texts As New List(Of String)

    Public Sub New(answer As DialogResult)
        AddHandler _timer.Tick,
            Sub()
                For Each f As Form In Application.OpenForms.Cast(Of Form)().ToList()
                    If f.Modal Then
                        Dim message = f.GetType().GetField("msgbox_text", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
                        Texts.Add(f.Text & ": " & If(message Is Nothing, "", CStr(message.GetValue(f))))
                        f.DialogResult = answer
                    End If
                Next
            End Sub
        _timer.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _timer.Dispose()
    End Sub

End Class
