Public Class DirectTests
    Implements IDisposable
    Private ReadOnly form As Direct.Form1 = Show(Of Direct.Form1)()

    Private Function Load(ByVal form As Direct.Form1) As DataTable
        Click(form.btnLoad)
        Return form.DataGrid1.DataSource
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    <Fact> Sub LoadShowsTheServersTable()
        Dim table As DataTable = Load(form)
        Assert.Equal({"Dario", "Elena", "Franco"}, table.Rows.Cast(Of DataRow).Select(Function(r) r("Firstname")))
        form.DataGrid1.CurrentRowIndex = 1
        Assert.Equal("Elena", form.txtName.Text)
    End Sub

    <Fact> Sub UpdateCommitsTheEditAndDoesNothingBeforeLoad()
        Click(form.btnUpdate)
        Dim table As DataTable = Load(form)
        Edit(form.txtSurname, "Grechi", form.btnUpdate)
        Assert.Equal("Grechi", table.Rows(0)("Surname", DataRowVersion.Current))
    End Sub

    <Fact> Sub FlushSendsTheChangesToTheServer()
        Dim table As DataTable = Load(form)
        Dim age As Integer = table.Rows(2)("Age") + 1
        form.DataGrid1.CurrentRowIndex = 2
        Edit(form.txtAge, age, form.btnUpdate)
        table.Rows.Add("Zeno", "Neri", 5)
        Assert.Equal({"Update complete"}, Click(form.btnFlush))
        Using again As Direct.Form1 = Show(Of Direct.Form1)()
            table = Load(again)
            Assert.Equal(age, table.Select("Firstname = 'Franco'")(0)("Age"))
            table.Select("Firstname = 'Zeno'")(0).Delete()
            Assert.Equal({"Update complete"}, Click(again.btnFlush))
            Assert.Equal(3, Load(again).Rows.Count)
        End Using
    End Sub

    <Fact> Sub FlushBeforeLoadShowsTheError()
        Assert.NotEqual("Update complete", Click(form.btnFlush).Single())
    End Sub

    <Fact> Sub InputPanelIsEnabledWhileATextBoxHasFocus()
        Focus(form.txtSurname)
        Assert.True(form.iPanel.Enabled)
        Focus(form.btnFlush)
        Assert.False(form.iPanel.Enabled)
    End Sub
End Class
