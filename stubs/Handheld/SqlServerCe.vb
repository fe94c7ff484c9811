' Stand-in for SQL Server Compact, the handheld's database engine and its Remote Data Access
' client, with only the members the forms call. Each .sdf is one SQLite file, reached through
' Mono.Data.Sqlite. The RDA server agent is asked over HTTP, with the DataSet's XML as messages.
Imports System.IO
Imports System.Net
Imports Mono.Data.Sqlite

Namespace System.Data.SqlServerCe

    Public Class SqlCeError
        Public Message As String
    End Class

    Public Class SqlCeException
        Inherits Exception
        Public ReadOnly Errors As New List(Of SqlCeError)

        Public Sub New(ByVal cause As Exception)
            MyBase.New(cause.Message, cause)
            Errors.Add(New SqlCeError With {.Message = cause.Message})
        End Sub
    End Class

    Public Class SqlCeConnection
        Friend ReadOnly Inner As SqliteConnection

        Public Sub New(ByVal connectionString As String)
            ' SQLite takes the path as given, so the handheld's backslashes are turned here.
            Inner = New SqliteConnection(connectionString.Replace("\", "/"))
        End Sub

        Public ReadOnly Property State As ConnectionState
            Get
                Return Inner.State
            End Get
        End Property

        Public Sub Open()
            Inner.Open()
        End Sub

        Public Sub Close()
            Inner.Close()
        End Sub
    End Class

    Public Class SqlCeCommand
        Implements IDisposable
        Private ReadOnly inner As SqliteCommand

        Public Sub New(ByVal commandText As String, ByVal connection As SqlCeConnection)
            inner = New SqliteCommand(commandText, connection.Inner)
        End Sub

        Public Property CommandType As CommandType
            Get
                Return inner.CommandType
            End Get
            Set(ByVal value As CommandType)
                inner.CommandType = value
            End Set
        End Property

        Public Function ExecuteNonQuery() As Integer
            Try
                Return inner.ExecuteNonQuery()
            Catch e As SqliteException
                Throw New SqlCeException(e)
            End Try
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            inner.Dispose()
        End Sub
    End Class

    Public Class SqlCeDataAdapter
        Friend ReadOnly Inner As SqliteDataAdapter

        Public Sub New(ByVal selectCommandText As String, ByVal connection As SqlCeConnection)
            Inner = New SqliteDataAdapter(selectCommandText, connection.Inner)
        End Sub

        Public Function Fill(ByVal dataSet As DataSet) As Integer
            Return Inner.Fill(dataSet)
        End Function

        Public Function Update(ByVal dataSet As DataSet) As Integer
            Return Inner.Update(dataSet)
        End Function
    End Class

    Public Class SqlCeCommandBuilder
        Private ReadOnly inner As SqliteCommandBuilder

        ' The builder hooks the adapter's updates and gives them their insert, update and delete.
        Public Sub New(ByVal adapter As SqlCeDataAdapter)
            inner = New SqliteCommandBuilder(adapter.Inner)
        End Sub
    End Class

    Public Class SqlCeEngine
        Private ReadOnly connection As SqlCeConnection

        Public Sub New(ByVal connectionString As String)
            connection = New SqlCeConnection(connectionString)
        End Sub

        Public Sub CreateDatabase()
            Try
                Dim path As String = New SqliteConnectionStringBuilder(connection.Inner.ConnectionString).DataSource
                If File.Exists(path) Then Throw New IOException("The database file already exists: " & path)
                SqliteConnection.CreateFile(path)
            Catch e As Exception
                Throw New SqlCeException(e)
            End Try
        End Sub
    End Class

    Public Enum RdaTrackOption
        TrackingOn = 1
    End Enum

    Public Class SqlCeRemoteDataAccess
        Implements IDisposable
        Private ReadOnly client As New WebClient With {.Encoding = Text.Encoding.UTF8}
        Public Property InternetUrl As String
        Public Property InternetLogin As String
        Public Property InternetPassword As String
        Public Property LocalConnectionString As String

        ' The agent runs the query on the server; its answer becomes the local table, and a copy of
        ' it is kept so that Push can tell which rows were added, changed or deleted since.
        Public Sub Pull(ByVal localTableName As String, ByVal sqlSelectString As String, ByVal oleDBConnectionString As String, ByVal trackOption As RdaTrackOption, ByVal errorTable As String)
            Run(Sub(conn)
                    Dim pulled As New DataSet
                    pulled.ReadXml(New StringReader(Send("pull", sqlSelectString)), XmlReadMode.ReadSchema)
                    CreateTable(conn, localTableName, pulled.Tables(0), "")
                    Store(conn, localTableName, pulled.Tables(0))
                    Execute(conn, "CREATE TABLE IF NOT EXISTS __sysRDA (LocalTable nvarchar PRIMARY KEY, ErrorTable nvarchar)")
                    Execute(conn, "INSERT OR REPLACE INTO __sysRDA VALUES (@p0, @p1)", localTableName, errorTable)
                    KeepPulled(conn, localTableName)
                End Sub)
        End Sub

        ' Sends the rows added, changed or deleted since the pull; the rows the server refuses go
        ' into the error table named at Pull.
        Public Sub Push(ByVal localTableName As String, ByVal oleDBConnectionString As String)
            Run(Sub(conn)
                    Dim current As New DataTable(localTableName)
                    Dim adapter As New SqliteDataAdapter("SELECT * FROM [" & localTableName & "]", conn)
                    adapter.MissingSchemaAction = MissingSchemaAction.AddWithKey
                    adapter.Fill(current)
                    Dim changes As New DataSet
                    changes.Tables.Add(current.Clone())
                    Dim pulled As DataTable = changes.Tables(0)
                    adapter.SelectCommand.CommandText = "SELECT * FROM [__sysPulled_" & localTableName & "]"
                    adapter.Fill(pulled)
                    For Each row As DataRow In current.Rows
                        Dim old As DataRow = pulled.Rows.Find(KeyOf(current, row))
                        If old Is Nothing Then
                            pulled.Rows.Add(row.ItemArray)
                        ElseIf Not old.ItemArray.SequenceEqual(row.ItemArray) Then
                            old.ItemArray = row.ItemArray
                        End If
                    Next
                    For Each old As DataRow In pulled.Select()
                        If current.Rows.Find(KeyOf(current, old)) Is Nothing Then old.Delete()
                    Next
                    If changes.HasChanges() Then
                        Dim diffGram As New StringWriter
                        changes.WriteXml(diffGram, XmlWriteMode.DiffGram)
                        Dim answer As DataSet = changes.Clone()
                        answer.ReadXml(New StringReader(Send("push&table=" & Uri.EscapeDataString(localTableName), diffGram.ToString())), XmlReadMode.DiffGram)
                        Dim refused As DataRow() = answer.Tables(0).GetErrors()
                        If refused.Length > 0 Then
                            Dim errors As DataTable = current.Clone()
                            errors.PrimaryKey = Nothing
                            errors.Columns.Add("s_ErrorString")
                            For Each row As DataRow In refused
                                Dim version As DataRowVersion = If(row.RowState = DataRowState.Deleted, DataRowVersion.Original, DataRowVersion.Current)
                                errors.Rows.Add(current.Columns.Cast(Of DataColumn).Select(Function(c) row(c.Ordinal, version)).Concat({row.RowError}).ToArray())
                            Next
                            Dim errorTable As String = Command(conn, "SELECT ErrorTable FROM __sysRDA WHERE LocalTable = @p0", localTableName).ExecuteScalar()
                            CreateTable(conn, errorTable, errors, "IF NOT EXISTS ")
                            Store(conn, errorTable, errors)
                        End If
                    End If
                    KeepPulled(conn, localTableName)
                End Sub)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            client.Dispose()
        End Sub

        Private Sub Run(ByVal work As Action(Of SqliteConnection))
            Using conn As SqliteConnection = New SqlCeConnection(LocalConnectionString).Inner
                Try
                    conn.Open()
                    work(conn)
                Catch e As Exception
                    Throw New SqlCeException(e)
                End Try
            End Using
        End Sub

        Private Function Send(ByVal query As String, ByVal body As String) As String
            If InternetLogin IsNot Nothing Then client.Credentials = New NetworkCredential(InternetLogin, InternetPassword)
            Return client.UploadString(InternetUrl & "?op=" & query, body)
        End Function

        Private Shared Function KeyOf(ByVal table As DataTable, ByVal row As DataRow) As Object()
            Return table.PrimaryKey.Select(Function(c) row(c.Ordinal)).ToArray()
        End Function

        Private Shared Function Command(ByVal conn As SqliteConnection, ByVal sql As String, ByVal ParamArray values As Object()) As SqliteCommand
            Command = New SqliteCommand(sql, conn)
            For i As Integer = 0 To values.Length - 1
                Command.Parameters.AddWithValue("@p" & i, values(i))
            Next
        End Function

        Private Shared Sub Execute(ByVal conn As SqliteConnection, ByVal sql As String, ByVal ParamArray values As Object())
            Command(conn, sql, values).ExecuteNonQuery()
        End Sub

        Private Shared Sub KeepPulled(ByVal conn As SqliteConnection, ByVal tableName As String)
            Execute(conn, "DROP TABLE IF EXISTS [__sysPulled_" & tableName & "]")
            Execute(conn, "CREATE TABLE [__sysPulled_" & tableName & "] AS SELECT * FROM [" & tableName & "]")
        End Sub

        Private Shared Sub CreateTable(ByVal conn As SqliteConnection, ByVal tableName As String, ByVal table As DataTable, ByVal options As String)
            Dim columns = table.Columns.Cast(Of DataColumn).Select(Function(c) "[" & c.ColumnName & "] " & SqlType(c.DataType) & If(c.AllowDBNull, "", " NOT NULL"))
            If table.PrimaryKey.Length > 0 Then
                columns = columns.Concat({"PRIMARY KEY ([" & String.Join("], [", table.PrimaryKey.Select(Function(c) c.ColumnName)) & "])"})
            End If
            Execute(conn, "CREATE TABLE " & options & "[" & tableName & "] (" & String.Join(", ", columns) & ")")
        End Sub

        Private Shared Function SqlType(ByVal type As Type) As String
            If type Is GetType(Integer) Then Return "int"
            If type Is GetType(Long) Then Return "bigint"
            If type Is GetType(Double) Then Return "float"
            Return "nvarchar"
        End Function

        ' The rows are all new, so the command builder's insert stores them.
        Private Shared Sub Store(ByVal conn As SqliteConnection, ByVal tableName As String, ByVal table As DataTable)
            Dim adapter As New SqliteDataAdapter("SELECT * FROM [" & tableName & "]", conn)
            Dim builder As New SqliteCommandBuilder(adapter)
            adapter.Update(table)
        End Sub
    End Class

End Namespace
