Public Class LocalTests
    Implements IDisposable
    Private ReadOnly form As Local.Form1 = Show(Of Local.Form1)()

    Private Function Load() As DataTable
        Click(form.btnLoad)
        Return form.DataGrid1.DataSource
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    <Fact> Sub CreateMakesTheTableWithItsRows()
        Assert.Equal({"Table VeldariaUser created."}, Click(form.cmdCreate))
        Assert.Equal({"Paolo", "Mario", "Luca", "Giuseppe", "Carlo"}, Load().Rows.Cast(Of DataRow).Select(Function(r) r("Firstname")))
    End Sub

    <Fact> Sub LoadShowsTheRowsAndTheTextBoxesFollowTheGrid()
        Click(form.cmdCreate)
        Load()
        form.DataGrid1.CurrentRowIndex = 3
        Assert.Equal({"Giuseppe", "Verdi", "120"}, {form.txtName.Text, form.txtSurname.Text, form.txtAge.Text})
        Assert.Equal(5, Load().Rows.Count)
        Assert.Equal("Paolo", form.txtName.Text)
    End Sub

    <Fact> Sub UpdateCommitsTheEditIntoTheCurrentRowAndDoesNothingBeforeLoad()
        Click(form.cmdCreate)
        Click(form.btnUpdate)
        Dim table As DataTable = Load()
        Edit(form.txtSurname, "Neroni", form.btnUpdate)
        Assert.Equal("Neroni", table.Rows(0)("Surname", DataRowVersion.Current))
    End Sub

    <Fact> Sub FlushWritesTheChangedAddedAndDeletedRows()
        Click(form.cmdCreate)
        Dim table As DataTable = Load()
        Edit(form.txtAge, "34", form.btnUpdate)
        table.Rows(1).Delete()
        table.Rows.Add("Anna", "Blu", 7)
        Assert.Equal({"Update complete"}, Click(form.btnFlush))
        Using again As Local.Form1 = Show(Of Local.Form1)()
            Click(again.btnLoad)
            Dim rows = CType(again.DataGrid1.DataSource, DataTable).Rows.Cast(Of DataRow).Select(Function(r) r("Firstname") & r("Age"))
            Assert.Equal({"Paolo34", "Luca12", "Giuseppe120", "Carlo2", "Anna7"}, rows)
        End Using
    End Sub

    <Fact> Sub FlushBeforeLoadShowsTheError()
        Assert.NotEqual("Update complete", Click(form.btnFlush).Single())
    End Sub

    <Fact> Sub InputPanelIsEnabledWhileATextBoxHasFocus()
        Focus(form.txtAge)
        Assert.True(form.iPanel.Enabled)
        Focus(form.btnLoad)
        Assert.False(form.iPanel.Enabled)
    End Sub
End Class
