''' <summary>
''' The manager's window: lists the settings of ls.cfg in the current directory, sets and saves
''' them, and stores a company's registration once KeyValidation accepts it.
''' </summary>
Public Class Main
    ''' <summary>
    ''' The settings that the link server reads through modSettingEnc.DecryptStr(…, "OM").
    ''' </summary>
    Private Shared ReadOnly EncryptedOptions() As String = {"CompanyName", "OMRegID", "Access", "EncText", "ProxyPw"}
    ''' <summary>
    ''' -1 means no column has been sorted yet, so the first click on any column sorts it ascending.
    ''' </summary>
    Private _sortColumn As Integer = -1
    Private _sortOrder As SortOrder = SortOrder.Ascending

    Private Sub Main_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Every later read, set and save works on this ls.cfg, taken from the current directory
        ' and not from the program's folder.
        ConfigOpt.Initialize(Path.Combine(Environment.CurrentDirectory, "ls.cfg"))
        ListSettings()
    End Sub

    ''' <summary>
    ''' Rebuilds the list from ConfigOpt.Options on each call, so it reflects every SetSetting.
    ''' Encrypted settings are shown decrypted with key "OM", so the user sees and enters plain
    ''' values.
    ''' </summary>
    Private Sub ListSettings()
        lvSettings.Items.Clear()
        For Each row As DataRow In ConfigOpt.Options.Rows
            Dim name As String = CStr(row("Name"))
            Dim value As String = CStr(row("Value"))
            If EncryptedOptions.Contains(name) Then value = modSettingEnc.DecryptStr(value, "OM")
            lvSettings.Items.Add(New ListViewItem(New String() {name, value}))
        Next
    End Sub

    Private Sub lvSettings_ColumnClick(ByVal sender As Object, ByVal e As ColumnClickEventArgs) Handles lvSettings.ColumnClick
        ' The same column toggles its order, and a new column starts ascending. Clicks on column 0
        ' give: first ascending (_sortColumn was -1), then descending, then ascending again.
        If e.Column = _sortColumn AndAlso _sortOrder = SortOrder.Ascending Then
            _sortOrder = SortOrder.Descending
        Else
            _sortOrder = SortOrder.Ascending
        End If
        _sortColumn = e.Column
        lvSettings.ListViewItemSorter = New ListViewComparer(e.Column, _sortOrder)
        lvSettings.Sort()
    End Sub

    Private Sub btnSet_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSet.Click
        Dim name As String = txtName.Text.Trim()
        ' A blank name is ignored. The value is kept untrimmed.
        If name = "" Then Exit Sub
        ' The registration is stored only through its check.
        If name = "CompanyName" Or name = "OMRegID" Then
            lblStatus.Text = "Enter the company name and registration ID below and press Register."
            Exit Sub
        End If
        SetSetting(name, txtValue.Text)
        lblStatus.Text = name & " set."
    End Sub

    Private Sub SetSetting(ByVal name As String, ByVal value As String)
        ' Only the names in EncryptedOptions are encrypted here. The change stays in memory until
        ' btnSave calls ConfigOpt.Store.
        If EncryptedOptions.Contains(name) Then value = modSettingEnc.EncryptStr(value, "OM")
        ConfigOpt.SetOption(name, value)
        ListSettings()
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnSave.Click
        ConfigOpt.Store()
        lblStatus.Text = "Saved to " & ConfigOpt.ConfigFileName
    End Sub

    Private Sub btnRegister_Click(ByVal sender As Object, ByVal e As EventArgs) Handles btnRegister.Click
        ' A rejected pair changes nothing, so the previous CompanyName and OMRegID stay in place.
        If Not New KeyValidation().IsOMRegistrationValid(txtCompany.Text, txtRegId.Text) Then
            lblStatus.Text = "The registration ID is not valid for this company."
            Exit Sub
        End If
        SetSetting("CompanyName", txtCompany.Text)
        SetSetting("OMRegID", txtRegId.Text)
        lblStatus.Text = "Registration set."
    End Sub
End Class
