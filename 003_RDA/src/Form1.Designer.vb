Partial Class Form1
    Inherits System.Windows.Forms.Form

    Friend WithEvents txtAge As System.Windows.Forms.TextBox
    Friend WithEvents cmdPushBasic As System.Windows.Forms.Button
    Friend WithEvents DataGrid1 As System.Windows.Forms.DataGrid
    Friend WithEvents cmdPush As System.Windows.Forms.Button
    Friend WithEvents cmdPull As System.Windows.Forms.Button
    Friend WithEvents btnLoad As System.Windows.Forms.Button
    Friend WithEvents MainMenu1 As System.Windows.Forms.MainMenu
    Friend WithEvents btnFlush As System.Windows.Forms.Button
    Friend WithEvents txtName As System.Windows.Forms.TextBox
    Friend WithEvents btnUpdate As System.Windows.Forms.Button
    Friend WithEvents cmdPullBasic As System.Windows.Forms.Button
    Friend WithEvents txtSurname As System.Windows.Forms.TextBox

    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        MyBase.Dispose(disposing)
    End Sub

    Private Sub InitializeComponent()
        Me.MainMenu1 = New System.Windows.Forms.MainMenu
        Me.btnFlush = New System.Windows.Forms.Button
        Me.btnUpdate = New System.Windows.Forms.Button
        Me.txtAge = New System.Windows.Forms.TextBox
        Me.txtSurname = New System.Windows.Forms.TextBox
        Me.txtName = New System.Windows.Forms.TextBox
        Me.btnLoad = New System.Windows.Forms.Button
        Me.cmdPull = New System.Windows.Forms.Button
        Me.cmdPush = New System.Windows.Forms.Button
        Me.DataGrid1 = New System.Windows.Forms.DataGrid
        Me.cmdPushBasic = New System.Windows.Forms.Button
        Me.cmdPullBasic = New System.Windows.Forms.Button
        '
        'btnFlush
        '
        Me.btnFlush.Location = New System.Drawing.Point(120, 104)
        Me.btnFlush.Size = New System.Drawing.Size(106, 20)
        Me.btnFlush.Text = "Flush"
        '
        'btnUpdate
        '
        Me.btnUpdate.Location = New System.Drawing.Point(120, 80)
        Me.btnUpdate.Size = New System.Drawing.Size(106, 20)
        Me.btnUpdate.Text = "Update"
        '
        'txtAge
        '
        Me.txtAge.Location = New System.Drawing.Point(8, 104)
        Me.txtAge.Text = "Age"
        '
        'txtSurname
        '
        Me.txtSurname.Location = New System.Drawing.Point(8, 80)
        Me.txtSurname.Text = "Surname"
        '
        'txtName
        '
        Me.txtName.Location = New System.Drawing.Point(8, 56)
        Me.txtName.Text = "Firstname"
        '
        'btnLoad
        '
        Me.btnLoad.Location = New System.Drawing.Point(120, 56)
        Me.btnLoad.Size = New System.Drawing.Size(107, 20)
        Me.btnLoad.Text = "Load"
        '
        'cmdPull
        '
        Me.cmdPull.Location = New System.Drawing.Point(8, 8)
        Me.cmdPull.Size = New System.Drawing.Size(100, 20)
        Me.cmdPull.Text = "Pull"
        '
        'cmdPush
        '
        Me.cmdPush.Location = New System.Drawing.Point(120, 8)
        Me.cmdPush.Size = New System.Drawing.Size(107, 20)
        Me.cmdPush.Text = "Push"
        '
        'DataGrid1
        '
        Me.DataGrid1.Location = New System.Drawing.Point(8, 136)
        Me.DataGrid1.Size = New System.Drawing.Size(216, 120)
        Me.DataGrid1.Text = "DataGrid1"
        '
        'cmdPushBasic
        '
        Me.cmdPushBasic.Location = New System.Drawing.Point(120, 32)
        Me.cmdPushBasic.Size = New System.Drawing.Size(107, 20)
        Me.cmdPushBasic.Text = "Push Basic"
        '
        'cmdPullBasic
        '
        Me.cmdPullBasic.Location = New System.Drawing.Point(8, 32)
        Me.cmdPullBasic.Size = New System.Drawing.Size(100, 20)
        Me.cmdPullBasic.Text = "Pull Basic"
        '
        'Form1
        '
        Me.Controls.Add(Me.cmdPushBasic)
        Me.Controls.Add(Me.cmdPullBasic)
        Me.Controls.Add(Me.DataGrid1)
        Me.Controls.Add(Me.cmdPush)
        Me.Controls.Add(Me.cmdPull)
        Me.Controls.Add(Me.btnFlush)
        Me.Controls.Add(Me.btnUpdate)
        Me.Controls.Add(Me.txtAge)
        Me.Controls.Add(Me.txtSurname)
        Me.Controls.Add(Me.txtName)
        Me.Controls.Add(Me.btnLoad)
        Me.Font = New System.Drawing.Font(Me.Font.FontFamily, 7.0!)
        Me.MaximizeBox = False
        Me.Menu = Me.MainMenu1
        Me.MinimizeBox = False
        Me.Text = "RDA"

    End Sub

End Class
