Imports LinkServerManager

''' <summary>
''' The manager's window, in a folder that holds an ls.cfg.
''' </summary>
Public Class ManagerTests
    Implements IDisposable

    ''' <summary>
    ''' Every test instance gets its own temporary folder and ls.cfg, so settings written by one
    ''' test cannot leak into another.
    ''' </summary>
    Private ReadOnly _dir As String = Path.Combine(Path.GetTempPath(), "lsm" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _cfg As String = Path.Combine(_dir, "ls.cfg")
    Private _form As Main

    ''' <summary>
    ''' Settings are written in the order Mode, ProxyPort, IP, Retry, and the listing test expects
    ''' exactly this order and these values. "9" and "100" are both numeric, so the sort test can
    ''' show whether numbers compare by value.
    ''' </summary>
    Public Sub New()
        Directory.CreateDirectory(_dir)
        ConfigOpt.Initialize(_cfg)
        ConfigOpt.SetOption("Mode", "C")
        ConfigOpt.SetOption("ProxyPort", "100")
        ConfigOpt.SetOption("IP", "ALL")
        ConfigOpt.SetOption("Retry", "9")
        ConfigOpt.Store()
    End Sub

    ''' <summary>
    ''' The current directory is process-wide and is pointed at _dir before Main is created. This is
    ''' how the window gets this test's ls.cfg, and it relies on the assembly disabling parallel
    ''' tests. DoEvents processes pending messages from Show before the controls are read.
    ''' </summary>
    Private Function Open() As Main
        Environment.CurrentDirectory = _dir
        _form = New Main()
        _form.Show()
        Application.DoEvents()
        Return _form
    End Function

    ''' <summary>
    ''' The search includes nested controls. An unknown name throws on index 0, and a control of
    ''' another type fails the cast.
    ''' </summary>
    Private Function Find(Of T As Control)(ByVal name As String) As T
        Return CType(_form.Controls.Find(name, True)(0), T)
    End Function

    Private Sub Click(ByVal name As String)
        Find(Of Button)(name).PerformClick()
    End Sub

    ''' <summary>
    ''' Returns the text of sub-item c for every row, in the order currently displayed.
    ''' </summary>
    Private Function Column(ByVal c As Integer) As String()
        Return Find(Of ListView)("lvSettings").Items.Cast(Of ListViewItem)().Select(Function(i) i.SubItems(c).Text).ToArray()
    End Function

    ''' <summary>
    ''' The handler is private, so it is invoked by reflection with a null sender, as if column c's
    ''' header had been clicked.
    ''' </summary>
    Private Sub ClickHeader(ByVal c As Integer)
        GetType(Main).GetMethod("lvSettings_ColumnClick", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(_form, {Nothing, New ColumnClickEventArgs(c)})
    End Sub

    <Fact>
    Public Sub TheMainWindowOpensFromTheProgramsStartAsASingleInstance()
        ' Runs the manager as its own mono process in _dir. The first instance must still be
        ' running after 4 s, and a second one started from the same settings must end within 15 s
        ' while the first stays up.
        Dim psi As New ProcessStartInfo("mono", "'" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "LinkServerManager.exe") & "'") With {.WorkingDirectory = _dir, .UseShellExecute = False}
        Using p As Process = Process.Start(psi)
            Assert.False(p.WaitForExit(4000), "the manager ended at once")
            Using second As Process = Process.Start(psi)
                Assert.True(second.WaitForExit(15000), "a second instance stayed")
            End Using
            Assert.False(p.HasExited)
            p.Kill()
        End Using
    End Sub

    <Fact>
    Public Sub SettingsAreListedAndAColumnClickSortsThenReverses()
        Open()
        ' Before any click, rows appear in the order they were stored.
        Assert.Equal({"Mode", "ProxyPort", "IP", "Retry"}, Column(0))
        ClickHeader(1)
        ' The expected order puts 9 before 100, so numbers compare by value, ahead of text. A
        ' second click on the same column reverses the order, and clicking another column sorts
        ' that one ascending.
        Assert.Equal({"9", "100", "ALL", "C"}, Column(1))
        ClickHeader(1)
        Assert.Equal({"C", "ALL", "100", "9"}, Column(1))
        ClickHeader(0)
        Assert.Equal({"IP", "Mode", "ProxyPort", "Retry"}, Column(0))
    End Sub

    <Fact>
    Public Sub TheComparerSortsDatesAsDatesAndTextAsText()
        ' Column 1 holds the value under test; the two dates are sorted ascending and the two
        ' letters descending, each by its own comparer.
        Dim items = {"2020-03-01", "2019-12-31", "b", "a"}.Select(Function(v) New ListViewItem({"x", v})).ToArray()
        Dim dates = items.Take(2).ToArray(), texts = items.Skip(2).ToArray()
        Array.Sort(dates, New ListViewComparer(1, SortOrder.Ascending))
        Array.Sort(texts, New ListViewComparer(1, SortOrder.Descending))
        Assert.Equal({"2019-12-31", "2020-03-01", "b", "a"}, dates.Concat(texts).Select(Function(i) i.SubItems(1).Text))
    End Sub

    <Fact>
    Public Sub ASettingSetAndSavedIsInTheFileAndAnEncryptedOneDecryptsToWhatWasEntered()
        Open()
        Find(Of TextBox)("txtName").Text = "ChatLog"
        Find(Of TextBox)("txtValue").Text = "True"
        Click("btnSet")
        Find(Of TextBox)("txtName").Text = "Access"
        Find(Of TextBox)("txtValue").Text = "LICENCE-1"
        Click("btnSet")
        Click("btnSave")
        Dim text As String = File.ReadAllText(_cfg)
        Assert.Contains("Name=""ChatLog"" Value=""True""", text)
        Assert.DoesNotContain("LICENCE-1", text)
        ' Reloading from the file makes GetOption read what Save wrote, not what is in memory.
        ' Access is stored encrypted and decrypts with key "OM" to the entered text.
        ConfigOpt.Initialize(_cfg)
        Assert.Equal("LICENCE-1", modSettingEnc.DecryptStr(ConfigOpt.GetOption("Access"), "OM"))
    End Sub

    <Fact>
    Public Sub AWrongRegistrationIsRefusedAndTheRegistrationCannotBeSetDirectly()
        Open()
        Dim before As String = File.ReadAllText(_cfg)
        Find(Of TextBox)("txtCompany").Text = "Acme Ltd"
        Find(Of TextBox)("txtRegId").Text = "AB-SOXKOOSS-12345"
        Click("btnRegister")
        Assert.Contains("not valid", Find(Of Label)("lblStatus").Text)
        Find(Of TextBox)("txtName").Text = "OMRegID"
        Find(Of TextBox)("txtValue").Text = "ANY"
        Click("btnSet")
        Click("btnSave")
        ' Both the refused registration and a direct OMRegID set leave the options empty. The file
        ' must be byte-for-byte unchanged apart from carriage returns, which are ignored so line
        ' endings do not matter.
        Assert.Equal("", ConfigOpt.GetOption("CompanyName") & ConfigOpt.GetOption("OMRegID"))
        Assert.Equal(before.Replace(vbCr, ""), File.ReadAllText(_cfg).Replace(vbCr, ""))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' _form is Nothing for tests that never call Open.
        If _form IsNot Nothing Then _form.Close()
    End Sub
End Class
