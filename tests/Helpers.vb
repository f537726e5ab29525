Imports System.Reflection
Imports System.Windows.Forms

''' <summary>Shared helpers of the tests: pressing a control the way a user does.</summary>
Public Module Helpers

    ''' <summary>Raises the control's Click event, which runs the form's own handler.</summary>
    Public Sub Click(form As Form, controlName As String)
        Dim c = form.Controls.Find(controlName, True)(0)
        GetType(Control).GetMethod("OnClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(c, {EventArgs.Empty})
    End Sub

    ''' <summary>A field of a form or class that its own code holds (a dialog, a loaded text).</summary>
    Public Function Field(target As Object, name As String) As Object
        Return target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).GetValue(target)
    End Function

    Public Sub SetField(target As Object, name As String, value As Object)
        target.GetType().GetField(name, BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public).SetValue(target, value)
    End Sub

End Module

Public Module Dialogs

    ''' <summary>Presses OK on the next modal file dialog as soon as it shows, keeping the name it was given.</summary>
    Public Sub AcceptNextDialog()
        Dim ticks As Integer = 0
        Dim t As New Timer With {.Interval = 300}
        AddHandler t.Tick, Sub()
                               ticks += 1
                               If ticks > 20 Then t.Stop()
                               For Each open As Form In Application.OpenForms
                                   If open.Modal AndAlso open.AcceptButton IsNot Nothing Then
                                       Dim ok = CType(open.AcceptButton, Button)
                                       open.BeginInvoke(New MethodInvoker(AddressOf ok.PerformClick))
                                       Exit For
                                   End If
                               Next
                           End Sub
        t.Start()
    End Sub

End Module
