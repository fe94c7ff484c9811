Public Class Form1

    Private dataAdapter As System.Data.SqlServerCe.SqlCeDataAdapter
    Private dataSet As DataSet

    ''' <summary>
    ''' Also passed to File.Exists, so this must stay a plain file path.
    ''' </summary>
    Const db = "\My Documents\Veldaria.sdf"
    Dim cs As String = "Data Source=" & db

    Public Sub New()
        MyBase.New()
        InitializeComponent()

    End Sub

    Private Sub BindText()

        ' Bindings are cleared first because adding a second binding to the same Text property
        ' throws, and Load can run more than once.
        txtName.DataBindings.Clear()
        txtSurname.DataBindings.Clear()
        txtAge.DataBindings.Clear()
        txtName.DataBindings.Add("Text", dataSet.Tables(0), "Firstname")
        txtSurname.DataBindings.Add("Text", dataSet.Tables(0), "Surname")
        txtAge.DataBindings.Add("Text", dataSet.Tables(0), "Age")
    End Sub

    Private Sub btnLoad_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnLoad.Click

        ' Left closed; Fill opens the connection and closes it again.
        Dim conn As New System.Data.SqlServerCe.SqlCeConnection(cs)
        ' Create a new data adapter based on the specified query.
        dataAdapter = New SqlServerCe.SqlCeDataAdapter("Select * from VeldariaUser", conn)

        ' Create a command builder to generate SQL update, insert, and
        ' delete commands based on selectCommand. These are used to
        ' update the database.
        Dim cb As System.Data.SqlServerCe.SqlCeCommandBuilder = New SqlServerCe.SqlCeCommandBuilder(dataAdapter)

        ' Populate a new data table using the DataAdapter.
        dataSet = New DataSet
        dataAdapter.Fill(dataSet)

        ' The grid and the text boxes are bound to the same table through the form's
        ' BindingContext, so the text boxes follow the grid's selected row.
        DataGrid1.DataSource = dataSet.Tables(0)
        BindText()

    End Sub


    Private Sub btnUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnUpdate.Click
        ' Commits the edit in progress from the text boxes into the current row. Without this, an
        ' edit still being typed is not yet in the DataTable, so Flush would not send it. The key
        ' must be the same table object the bindings use, or a different CurrencyManager is
        ' returned.
        If dataSet Is Nothing Then Return
        Dim cm As CurrencyManager = MyBase.BindingContext(dataSet.Tables(0))
        cm.EndCurrentEdit()
    End Sub


    Private Sub btnFlush_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnFlush.Click
        Try
            ' Runs only after Load, which sets dataAdapter and attaches the command builder that
            ' generates the insert, update and delete commands used here. Any failure, including
            ' Flush before Load, ends up in the message box.
            dataAdapter.Update(dataSet)
            MessageBox.Show("Update complete")
        Catch exc As Exception
            MessageBox.Show(exc.Message)
        End Try

    End Sub

    Private Sub cmdPull_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPull.Click
        ' Create an RDA object and local connection string; add table to the object.
        Dim rda As New SqlServerCe.SqlCeRemoteDataAccess

        ' Set RDA object's Internet and local properties.
        Dim sConn As String = "Provider=SQLOLEDB.1;" & _
            "User ID=sa;" & _
            "Password=<password>;" & _
            "Initial Catalog=Demo;Data Source=syncserver.example"

        rda.InternetUrl = ConfigurationManager.AppSettings("InternetUrl")
        rda.LocalConnectionString = cs

        ' Pull the table down using a query.
        DoRdaPull(rda, sConn, "VeldariaUser", "Select Firstname,Surname,Age from VeldariaUser")
    End Sub

    ''' <summary>
    ''' Returns True on success; on failure the connection is closed and the exception is rethrown
    ''' to the caller.
    ''' </summary>
    Private Function ExecSql(ByVal sql As String) As Boolean
        Dim cn As New System.Data.SqlServerCe.SqlCeConnection(cs)
        Dim cmd As New System.Data.SqlServerCe.SqlCeCommand(sql, cn)
        cmd.CommandType = CommandType.Text
        Try
            cn.Open()
            cmd.ExecuteNonQuery()
            cmd.Dispose()
            cn.Close()
            Return True
        Catch e1 As Exception
            If cn.State = ConnectionState.Open Then
                cn.Close()
            End If
            Throw e1
        End Try
    End Function

    'Displays SQL Server Compact errors.
    Private Sub DisplaySQLCEErrors(ByVal exc As SqlServerCe.SqlCeException)
        Dim i As Integer
        For i = 0 To exc.Errors.Count - 1
            MessageBox.Show("Index #" + i.ToString() + vbCrLf + "Error: " + exc.Errors(i).Message + vbCrLf)
        Next i
    End Sub

    Private Sub cmdPush_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPush.Click

        ' Create an RDA object and local connection string; add error table to the object.
        Dim rda As New SqlServerCe.SqlCeRemoteDataAccess

        ' Set RDA object's Internet and local properties.
        Dim sConn As String = "Provider=SQLOLEDB.1;" & _
            "User ID=sa;" & _
            "Password=<password>;" & _
            "Initial Catalog=Demo;Data Source=syncserver.example"

        rda.InternetUrl = ConfigurationManager.AppSettings("InternetUrl")
        rda.LocalConnectionString = cs

        ' Push the table back to the server.
        DoRdaPush(rda, sConn, "VeldariaUser")
    End Sub

    Private Sub DoRdaPull(ByVal rda As SqlServerCe.SqlCeRemoteDataAccess, ByVal sConn As String, ByVal tableName As String, ByVal sql As String)

        ' Check to see if the database exists; if not, create it.
        '   Note: RDA does not create the database if it doesn't exist.
        If Not System.IO.File.Exists(db) Then
            Dim engine As SqlServerCe.SqlCeEngine = New SqlServerCe.SqlCeEngine(cs)
            engine.CreateDatabase()
        End If

        ' If the table does not exist yet, DROP raises a SqlCeException, its errors are shown, and
        ' the Finally still runs the pull. Dropping also discards local edits that were never
        ' pushed.
        Try
            ' Try to drop the table if it exists from a previous run.
            ExecSql("DROP TABLE VeldariaUser")
        Catch eTableMissing As SqlServerCe.SqlCeException
            DisplaySQLCEErrors(eTableMissing)
        Finally
            Try
                ' Pull the table down.
                rda.Pull(tableName, sql, sConn, SqlServerCe.RdaTrackOption.TrackingOn, tableName + "Error")
                MessageBox.Show("RDA Pull succeded")
            Catch exc As SqlServerCe.SqlCeException
                ' Catch SQL CE-specific errors.
                DisplaySQLCEErrors(exc)
            Finally
                ' Dispose of the RDA object.
                rda.Dispose()
            End Try
        End Try
    End Sub

    Private Sub DoRdaPush(ByVal rda As SqlServerCe.SqlCeRemoteDataAccess, ByVal sConn As String, ByVal tableName As String)

        Try
            ' Call the push method.
            rda.Push(tableName, sConn)
            MessageBox.Show("RDA Push succeded")
        Catch exc As SqlServerCe.SqlCeException
            ' Catch any SQL CE-specific errors.
            DisplaySQLCEErrors(exc)
        Finally
            ' Dispose of the RDA object.
            rda.Dispose()
        End Try
    End Sub

    Private Sub cmdPullBasic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPullBasic.Click
        ' Create an RDA object and local connection string; add table to the object.
        Dim rda As New SqlServerCe.SqlCeRemoteDataAccess

        ' Set RDA object's Internet and local properties.

        Dim sConn As String = "Provider=SQLOLEDB.1;" & _
                "Integrated Security=SSPI;" & _
                "Persist Security Info=False;" & _
                 "Initial Catalog=Demo;Data Source=."

        rda.InternetUrl = ConfigurationManager.AppSettings("InternetUrlBasic")
        rda.LocalConnectionString = cs
        rda.InternetPassword = "<internet-password>"
        rda.InternetLogin = "syncuser"

        ' Pull the table down using a query.
        DoRdaPull(rda, sConn, "VeldariaUser", "Select Firstname,Surname,Age from VeldariaUser")
    End Sub

    Private Sub cmdPushBasic_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdPushBasic.Click
        ' Create an RDA object and local connection string; add error table to the object.
        Dim rda As New SqlServerCe.SqlCeRemoteDataAccess

        ' Set RDA object's Internet and local properties.

        Dim sConn As String = "Provider=SQLOLEDB.1;" & _
                "Integrated Security=SSPI;" & _
                "Persist Security Info=False;" & _
                 "Initial Catalog=Demo;Data Source=."

        rda.InternetUrl = ConfigurationManager.AppSettings("InternetUrlBasic")
        rda.LocalConnectionString = cs
        rda.InternetPassword = "<internet-password>"
        rda.InternetLogin = "syncuser"

        ' Push the table back to the server.
        DoRdaPush(rda, sConn, "VeldariaUser")
    End Sub
End Class
