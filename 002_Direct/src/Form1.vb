Imports System.Data.SqlClient

Public Class Form1

    Protected ReadOnly cs As String = _
        ConfigurationManager.ConnectionStrings("Demo").ConnectionString
    Private dataAdapter As SqlDataAdapter
    Private dataSet As DataSet

    Public Shared Sub Main()
        Application.Run(New Form1)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        'Add any initialization after the InitializeComponent() call

    End Sub

#Region " InputPanel "
    ' Ensure that the correct text area is visible
    ' during input
    Private Sub txt_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAge.GotFocus, txtName.GotFocus, txtSurname.GotFocus
        ' When focus enters the text box, enable the input panel
        ' so that the data input area is visible.
        Me.iPanel.Enabled = True
    End Sub
    Private Sub txt_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAge.LostFocus, txtName.LostFocus, txtSurname.LostFocus
        ' When text box loses focus disable the input panel so that
        ' the text box can be visible.
        Me.iPanel.Enabled = False
    End Sub

#End Region

    Private Sub BindText()
        ' Clear first, so that pressing Load again doesn't add a second binding for Text.
        Me.txtName.DataBindings.Clear()
        Me.txtSurname.DataBindings.Clear()
        Me.txtAge.DataBindings.Clear()
        Me.txtName.DataBindings.Add("Text", dataSet.Tables(0), "Firstname")
        Me.txtSurname.DataBindings.Add("Text", dataSet.Tables(0), "Surname")
        Me.txtAge.DataBindings.Add("Text", dataSet.Tables(0), "Age")

    End Sub

    Private Sub btnLoad_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        Dim connection As SqlConnection = New SqlConnection(cs)
        dataAdapter = New SqlDataAdapter("Select * from UgiUser", connection)
        ' The command builder creates the insert, update and delete commands that Update needs
        ' when Flush is pressed.
        Dim commandBuilder As SqlCommandBuilder = New SqlCommandBuilder(dataAdapter)
        dataSet = New DataSet
        dataAdapter.Fill(dataSet)
        ' The grid and the text boxes bind to the same table, so they share one position and
        ' choosing a grid row fills the text boxes.
        DataGrid1.DataSource = dataSet.Tables(0)
        Me.BindText()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        If dataSet Is Nothing Then Return
        Dim cm As CurrencyManager = BindingContext(dataSet.Tables(0))
        ' Commits the pending text box edit to its row; until then Flush doesn't see it.
        cm.EndCurrentEdit()
    End Sub

    Private Sub btnFlush_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFlush.Click
        Try
            ' Writes back only the rows added, changed or deleted since Fill.
            Me.dataAdapter.Update(Me.dataSet)
            MessageBox.Show("Update complete")
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub
End Class
