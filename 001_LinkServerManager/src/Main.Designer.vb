<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Main
    Inherits System.Windows.Forms.Form

    Friend WithEvents lvSettings As ListView
    Friend WithEvents txtName As TextBox
    Friend WithEvents txtValue As TextBox
    Friend WithEvents btnSet As Button
    Friend WithEvents btnSave As Button
    Friend WithEvents txtCompany As TextBox
    Friend WithEvents txtRegId As TextBox
    Friend WithEvents btnRegister As Button
    Friend WithEvents lblStatus As Label

    Private Sub InitializeComponent()
        Me.lvSettings = New ListView() With {.Name = "lvSettings", .View = View.Details, .FullRowSelect = True, .Location = New Point(12, 12), .Size = New Size(460, 220)}
        Me.lvSettings.Columns.Add("Name", 160)
        Me.lvSettings.Columns.Add("Value", 280)
        Me.txtName = New TextBox() With {.Name = "txtName", .Location = New Point(12, 264), .Size = New Size(150, 20)}
        Me.txtValue = New TextBox() With {.Name = "txtValue", .Location = New Point(170, 264), .Size = New Size(180, 20)}
        Me.btnSet = New Button() With {.Name = "btnSet", .Text = "Set", .Location = New Point(358, 262), .Size = New Size(54, 23)}
        Me.btnSave = New Button() With {.Name = "btnSave", .Text = "Save", .Location = New Point(418, 262), .Size = New Size(54, 23)}
        Me.txtCompany = New TextBox() With {.Name = "txtCompany", .Location = New Point(12, 298), .Size = New Size(150, 20)}
        Me.txtRegId = New TextBox() With {.Name = "txtRegId", .Location = New Point(170, 298), .Size = New Size(180, 20)}
        Me.btnRegister = New Button() With {.Name = "btnRegister", .Text = "Register", .Location = New Point(358, 296), .Size = New Size(114, 23)}
        Me.lblStatus = New Label() With {.Name = "lblStatus", .Location = New Point(12, 334), .Size = New Size(460, 20)}
        Dim captions() As Label = {"Setting", "Value", "Company name", "Registration ID"}.Select(Function(t, i) New Label() With {.Text = t, .AutoSize = True, .Location = New Point(12 + 158 * (i Mod 2), 246 + 36 * (i \ 2))}).ToArray()
        Me.Controls.AddRange(captions)
        Me.Controls.AddRange(New Control() {lvSettings, txtName, txtValue, btnSet, btnSave, txtCompany, txtRegId, btnRegister, lblStatus})
        Me.ClientSize = New Size(484, 364)
        Me.Name = "Main"
        Me.Text = "Link Server Manager"
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub
End Class
