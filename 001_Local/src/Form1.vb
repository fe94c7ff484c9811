' Creates a local SQL Server CE database file, shows its one table in a grid and three text boxes,
' and writes edits back to the file. Create deletes any existing file, builds the table and seeds
' it with rows. Load sets the adapter and DataSet that Update and Flush both rely on, so it must
' run first. Update commits the bound row's edit in memory, and Flush sends all changed rows to
' the file.
Imports System.Data.SqlServerCe
Imports System.IO
Imports System.Data.Common

Public Class Form1
	Inherits System.Windows.Forms.Form

        Dim dataAdapter As SqlCeDataAdapter
        Dim dataSet As DataSet
        ''' <summary>
        ''' The create, load and per-statement connections all use this one file path.
        ''' </summary>
        Const db As String = "\My Documents\Veldaria.sdf"

        Public Shared Sub Main()
                Application.Run(New Form1())
        End Sub

	Public Sub New()
		MyBase.New()

		'This call is required by the Windows Form Designer.
		InitializeComponent()

		'Add any initialization after the InitializeComponent() call

	End Sub

    ''' <summary>
    ''' The panel is enabled only while one of the three boxes has focus.
    ''' </summary>
    Private Sub txt_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAge.GotFocus, txtName.GotFocus, txtSurname.GotFocus
        Me.iPanel.Enabled = True
    End Sub

    Private Sub txt_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles txtAge.LostFocus, txtName.LostFocus, txtSurname.LostFocus
        Me.iPanel.Enabled = False
    End Sub

    Private Sub BindText()
        ' Load can be pressed more than once, and adding a second Text binding to the same control
        ' throws, so the old bindings are removed first.
        Me.txtName.DataBindings.Clear()
        Me.txtSurname.DataBindings.Clear()
        Me.txtAge.DataBindings.Clear()

        ' These boxes bind to the same table as the grid, so they share its CurrencyManager and
        ' follow the selected row.
        Me.txtName.DataBindings.Add("Text", Me.dataSet.Tables(0), "Firstname")
        Me.txtSurname.DataBindings.Add("Text", Me.dataSet.Tables(0), "Surname")
        Me.txtAge.DataBindings.Add("Text", Me.dataSet.Tables(0), "Age")
    End Sub

    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click
        Dim myConnection As SqlCeConnection
        Dim cmbuilder As SqlCeCommandBuilder
        ' Specify SQL statement for select.
        Dim selectSQL As String = "Select * from VeldariaUser"

        myConnection = New SqlCeConnection("Data Source=" & db)
        Me.dataAdapter = New SqlCeDataAdapter(selectSQL, myConnection)
        ' Generate update command based on the select command
        cmbuilder = New SqlCeCommandBuilder(dataAdapter)
        dataSet = New DataSet()

        ' Execute the Select statement and fill the table.
        Me.dataAdapter.Fill(dataSet)
        DataGrid1.DataSource = dataSet.Tables(0)
        BindText()
    End Sub

    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        Dim currencyManager As CurrencyManager

        ' Before Load runs, there is nothing to commit.
        If dataSet Is Nothing Then Return
        currencyManager = Me.BindingContext.Item(dataSet.Tables(0))
        ' Pushes pending text box values into the DataRow so Flush can see them.
        currencyManager.EndCurrentEdit()
    End Sub

    Private Sub btnFlush_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFlush.Click
        Try
            ' Before Load runs, dataAdapter is Nothing; the resulting exception is caught and its
            ' message is shown.
            dataAdapter.Update(dataSet)
            MessageBox.Show("Update complete")
        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Private Sub cmdCreate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdCreate.Click
        Dim engine As SqlCeEngine
        Dim sql As String

        ' The file is deleted first because CreateDatabase fails on an existing file.
        If File.Exists(db) Then File.Delete(db)
        Try
            ' Create database
            engine = New SqlCeEngine("Data Source=" & db)
            engine.CreateDatabase()
            ' Create table
            sql = "CREATE TABLE VeldariaUser(Firstname nvarchar(10) PRIMARY KEY not null,Surname nvarchar(20) not null,Age int not null)"
            ' ExecSql returns False instead of throwing, so the catch below only sees errors from
            ' creating the database.
            ExecSql(sql)
            ' Insert some rows
            ExecSql("INSERT INTO VeldariaUser VALUES('Paolo','Neri',33)")
            ExecSql("INSERT INTO VeldariaUser VALUES('Mario','Rossi',40)")
            ExecSql("INSERT INTO VeldariaUser VALUES('Luca','Bianchi',12)")
            ' 'Giuseppe' has 8 characters, within the 10 allowed for Firstname.
            ExecSql("INSERT INTO VeldariaUser VALUES('Giuseppe','Verdi',120)")
            ExecSql("INSERT INTO VeldariaUser VALUES('Carlo','Rosa',2)")
            MessageBox.Show("Table VeldariaUser created.")
        Catch ex As SqlCeException
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    ' Try to execute the sql statement passed.
    Private Function ExecSql(ByVal sql As String) As Boolean
        Dim myConnection As SqlCeConnection
        Dim myCommand As SqlCeCommand
        myConnection = New SqlCeConnection("Data Source=" & db)
        myCommand = New SqlCeCommand(sql, myConnection)
        myCommand.CommandType = CommandType.Text

        ' Returns True if the statement ran and False on any exception.
        Try
            myConnection.Open()
            myCommand.ExecuteNonQuery()
            myCommand.Dispose()
            myConnection.Close()
            Return True
        Catch e As Exception
            Return False
        End Try
    End Function

End Class
