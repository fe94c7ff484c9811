Imports System.Reflection

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' Drives a form as a user would: it is shown, its buttons are clicked, and the message boxes they
' open are read and closed.
Module UI
    Public Const Database As String = "/My Documents/Veldaria.sdf"

    Function Show(Of T As {Form, New})() As T
        Show = New T()
        Show.Show()
        Application.DoEvents()
    End Function

    Function Click(ByVal button As Button) As List(Of String)
        Dim said As New List(Of String)
        Using timer As New Timer With {.Interval = 100}
            AddHandler timer.Tick, Sub()
                                       For Each box As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType().Name = "MessageBoxForm").ToList()
                                           said.Add(box.GetType().GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(box))
                                           box.Close()
                                       Next
                                   End Sub
            timer.Start()
            button.PerformClick()
        End Using
        Return said
    End Function

    Sub Focus(ByVal control As Control)
        control.Focus()
        Application.DoEvents()
    End Sub

    ' Types into a text box, then commits it with the form's Update button.
    Sub Edit(ByVal box As TextBox, ByVal text As String, ByVal update As Button)
        Focus(box)
        box.Text = text
        Focus(update)
        Click(update)
    End Sub
End Module
