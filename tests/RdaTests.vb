Imports System.Configuration
Imports System.Data.SqlServerCe
Imports System.IO

Public Class RdaTests
    Implements IDisposable
    Private ReadOnly form As RDA.Form1 = Show(Of RDA.Form1)()

    Private Function Load() As DataTable
        Click(form.btnLoad)
        Return form.DataGrid1.DataSource
    End Function

    Private Function Ages() As IEnumerable(Of String)
        Return Load().Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Firstname") & r("Age")))
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        form.Close()
    End Sub

    <Fact> Sub PullShowsTheDropErrorThenPullsWhenNoLocalTableExists()
        File.Delete(Database)
        Dim said As List(Of String) = Click(form.cmdPull)
        Assert.Equal(2, said.Count)
        Assert.StartsWith("Index #0" & vbCrLf & "Error: ", said(0))
        Assert.Equal("RDA Pull succeded", said(1))
        Assert.Equal({"Anna", "Bruno", "Chiara"}, Load().Rows.Cast(Of DataRow).Select(Function(r) r("Firstname")))
    End Sub

    <Fact> Sub PullBasicPullsThroughTheBasicLogin()
        Assert.Equal("RDA Pull succeded", Click(form.cmdPullBasic).Last())
        Assert.Equal(3, Load().Rows.Count)
    End Sub

    <Fact> Sub LoadUpdateAndFlushWorkOnThePulledTableAndUpdateDoesNothingBeforeLoad()
        Click(form.cmdPull)
        Click(form.btnUpdate)
        Load()
        Edit(form.txtSurname, "Galli Rossi", form.btnUpdate)
        Assert.Equal({"Update complete"}, Click(form.btnFlush))
        Assert.Equal("Galli Rossi", Load().Rows(0)("Surname"))
    End Sub

    <Fact> Sub FlushBeforeLoadShowsTheError()
        Assert.NotEqual("Update complete", Click(form.btnFlush).Single())
    End Sub

    <Fact> Sub PushSendsTheRowsAddedChangedAndDeletedSincePull()
        Click(form.cmdPull)
        Dim table As DataTable = Load()
        Dim age As Integer = table.Rows(0)("Age") + 1
        Edit(form.txtAge, age, form.btnUpdate)
        table.Rows.Add("Zeno", "Neri", 5)
        Click(form.btnFlush)
        Assert.Equal({"RDA Push succeded"}, Click(form.cmdPush))
        Click(form.cmdPull)
        Assert.Equal({"Anna" & age, "Zeno5"}, Ages().Where(Function(a) a.StartsWith("Anna") OrElse a.StartsWith("Zeno")))
        form.DataGrid1.DataSource.Rows(3).Delete()
        Click(form.btnFlush)
        Assert.Equal({"RDA Push succeded"}, Click(form.cmdPush))
        Click(form.cmdPull)
        Assert.Equal(3, Load().Rows.Count)
    End Sub

    <Fact> Sub PushKeepsARowTheServerRefusesInTheErrorTable()
        Click(form.cmdPull)
        Load()
        ' Another handheld changes the same row on the server first.
        File.Delete("/tmp/Other.sdf")
        Using other As New SqlCeRemoteDataAccess With {.InternetUrl = ConfigurationManager.AppSettings("InternetUrl"), .LocalConnectionString = "Data Source=/tmp/Other.sdf"}
            other.Pull("VeldariaUser", "Select * from VeldariaUser", "", RdaTrackOption.TrackingOn, "VeldariaUserError")
            Dim connection As New SqlCeConnection(other.LocalConnectionString)
            connection.Open()
            Call New SqlCeCommand("UPDATE VeldariaUser SET Age = Age + 1 WHERE Firstname = 'Bruno'", connection).ExecuteNonQuery()
            connection.Close()
            other.Push("VeldariaUser", "")
        End Using
        form.DataGrid1.CurrentRowIndex = 1
        Edit(form.txtSurname, "Mio", form.btnUpdate)
        Click(form.btnFlush)
        Assert.Equal({"RDA Push succeded"}, Click(form.cmdPush))
        Dim errors As New DataSet
        Call New SqlCeDataAdapter("Select * from VeldariaUserError", New SqlCeConnection("Data Source=" & Database)).Fill(errors)
        Assert.Equal("Mio", errors.Tables(0).Rows.Cast(Of DataRow).Last()("Surname"))
        Click(form.cmdPull)
        Assert.NotEqual("Mio", Load().Rows(1)("Surname"))
    End Sub

    <Fact> Sub PushWithNothingPulledShowsTheErrors()
        File.Delete(Database)
        Assert.StartsWith("Index #0" & vbCrLf & "Error: ", Click(form.cmdPush).Single())
    End Sub

    <Fact> Sub PushBasicPushesThroughTheBasicLogin()
        Click(form.cmdPullBasic)
        Dim age As Integer = Load().Rows(2)("Age") + 1
        form.DataGrid1.CurrentRowIndex = 2
        Edit(form.txtAge, age, form.btnUpdate)
        Click(form.btnFlush)
        Assert.Equal({"RDA Push succeded"}, Click(form.cmdPushBasic))
        Click(form.cmdPull)
        Assert.Equal("Chiara" & age, Ages().Last())
    End Sub
End Class
