Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
        ActiveIcon = New System.Drawing.Icon(IO.Path.Combine(Application.StartupPath, "GRAPH08.ICO"))
        PassiveIcon = ActiveIcon
        Icon = PassiveIcon
    End Sub

    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso components IsNot Nothing Then components.Dispose()
        MyBase.Dispose(disposing)
    End Sub

    Private components As System.ComponentModel.IContainer
    Friend WithEvents Button3 As System.Windows.Forms.Button
    Friend WithEvents Button4 As System.Windows.Forms.Button
    Friend WithEvents Button5 As System.Windows.Forms.Button
    Friend WithEvents Button6 As System.Windows.Forms.Button
    Friend WithEvents Button7 As System.Windows.Forms.Button
    Friend WithEvents Button8 As System.Windows.Forms.Button
    Friend WithEvents Button9 As System.Windows.Forms.Button
    Friend WithEvents Button10 As System.Windows.Forms.Button
    Friend WithEvents Button11 As System.Windows.Forms.Button
    Friend WithEvents Button12 As System.Windows.Forms.Button
    Friend WithEvents Button13 As System.Windows.Forms.Button
    Friend WithEvents Button14 As System.Windows.Forms.Button
    Friend WithEvents Button17 As System.Windows.Forms.Button
    Friend WithEvents TextBox1 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox2 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox3 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox4 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox5 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox6 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox7 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox8 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox9 As System.Windows.Forms.TextBox
    Friend WithEvents TextBox10 As System.Windows.Forms.TextBox
    Friend WithEvents ComboBox1 As System.Windows.Forms.ComboBox
    Friend WithEvents NumericUpDown1 As System.Windows.Forms.NumericUpDown
    Friend WithEvents NumericUpDown2 As System.Windows.Forms.NumericUpDown
    Friend WithEvents CheckBox1 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox2 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox3 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox4 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox5 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox6 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox7 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox8 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox10 As System.Windows.Forms.CheckBox
    Friend WithEvents CheckBox11 As System.Windows.Forms.CheckBox
    Friend WithEvents Label12 As System.Windows.Forms.Label
    Friend WithEvents Timer1 As System.Windows.Forms.Timer
    Friend WithEvents FileSystemWatcher1 As System.IO.FileSystemWatcher
    Friend WithEvents FolderBrowserDialog1 As System.Windows.Forms.FolderBrowserDialog

    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container
        Timer1 = New System.Windows.Forms.Timer(components)
        NotifyIcon1 = New System.Windows.Forms.NotifyIcon(components)
        FolderBrowserDialog1 = New System.Windows.Forms.FolderBrowserDialog
        AxInet1 = New AxInetCtlsObjects.AxInet
        FileSystemWatcher1 = New System.IO.FileSystemWatcher
        FileSystemWatcher1.BeginInit()
        FileSystemWatcher1.SynchronizingObject = Me
        FileSystemWatcher1.EnableRaisingEvents = True
        SuspendLayout()

        Text = "BlueSTATS"
        ClientSize = New System.Drawing.Size(900, 660)

        'ConfigSets and generation
        ListBox1 = New System.Windows.Forms.CheckedListBox
        Place(ListBox1, Me, "", 8, 8, 170, 160)
        Button17 = New System.Windows.Forms.Button
        Place(Button17, Me, "New ConfigSet", 8, 172, 170, 24)
        Label12 = New System.Windows.Forms.Label
        Place(Label12, Me, "Current ConfigSet:", 8, 200, 170, 30)
        Button1 = New System.Windows.Forms.Button
        Place(Button1, Me, "Generate", 8, 234, 170, 28)
        Button15 = New System.Windows.Forms.Button
        Place(Button15, Me, "Clean tables", 8, 266, 170, 24)
        CheckBox2 = New System.Windows.Forms.CheckBox
        Place(CheckBox2, Me, "Automatic generation", 8, 300, 170, 20)
        NumericUpDown1 = New System.Windows.Forms.NumericUpDown
        NumericUpDown1.Maximum = 255
        Place(NumericUpDown1, Me, "", 8, 322, 70, 20)
        Place(New System.Windows.Forms.Label, Me, "minutes", 82, 325, 90, 18)
        CheckBox11 = New System.Windows.Forms.CheckBox
        Place(CheckBox11, Me, "Generate on log change", 8, 348, 170, 20)

        'Log file
        GroupBox1 = New System.Windows.Forms.GroupBox
        Place(GroupBox1, Me, "Log file", 190, 8, 350, 76)
        TextBox5 = New System.Windows.Forms.TextBox
        Place(TextBox5, GroupBox1, "", 8, 20, 300, 20)
        Button12 = New System.Windows.Forms.Button
        Place(Button12, GroupBox1, "...", 312, 19, 30, 22)
        ComboBox1 = New System.Windows.Forms.ComboBox
        ComboBox1.Items.AddRange(New Object() {"ANSI Encoding", "ASCII Encoding", "UTF-7 Encoding", "UTF-8 Encoding", "Unicode Encoding", "BigEndian Unicode Encoding"})
        Place(ComboBox1, GroupBox1, "", 8, 46, 200, 20)

        'Hub
        GroupBox7 = New System.Windows.Forms.GroupBox
        Place(GroupBox7, Me, "Hub", 190, 90, 350, 126)
        TextBox6 = New System.Windows.Forms.TextBox
        Caption(GroupBox7, "Hub name:", 8, 20, TextBox6)
        TextBox7 = New System.Windows.Forms.TextBox
        Caption(GroupBox7, "Hub address:", 8, 46, TextBox7)
        TextBox8 = New System.Windows.Forms.TextBox
        Caption(GroupBox7, "Time zone:", 8, 72, TextBox8)
        NumericUpDown2 = New System.Windows.Forms.NumericUpDown
        NumericUpDown2.Maximum = 1000
        Caption(GroupBox7, "Top count:", 8, 98, NumericUpDown2)

        'Page
        TextBox11 = New System.Windows.Forms.TextBox
        TextBox11.Text = "stats.html"
        Caption(Me, "Page file name:", 190, 224, TextBox11)
        GroupBox8 = New System.Windows.Forms.GroupBox
        Place(GroupBox8, Me, "Layout and local folder", 190, 252, 350, 100)
        TextBox10 = New System.Windows.Forms.TextBox
        Caption(GroupBox8, "Layout:", 8, 20, TextBox10)
        Button14 = New System.Windows.Forms.Button
        Place(Button14, GroupBox8, "...", 312, 19, 30, 22)
        TextBox9 = New System.Windows.Forms.TextBox
        Caption(GroupBox8, "Local folder:", 8, 46, TextBox9)
        Button13 = New System.Windows.Forms.Button
        Place(Button13, GroupBox8, "...", 312, 45, 30, 22)
        CheckBox3 = New System.Windows.Forms.CheckBox
        Place(CheckBox3, GroupBox8, "Save local", 8, 72, 200, 20)

        'FTP
        GroupBox2 = New System.Windows.Forms.GroupBox
        Place(GroupBox2, Me, "FTP", 550, 8, 340, 152)
        TextBox1 = New System.Windows.Forms.TextBox
        Caption(GroupBox2, "Server:", 8, 20, TextBox1)
        TextBox2 = New System.Windows.Forms.TextBox
        Caption(GroupBox2, "User:", 8, 46, TextBox2)
        TextBox3 = New System.Windows.Forms.TextBox
        TextBox3.PasswordChar = "*"c
        Caption(GroupBox2, "Password:", 8, 72, TextBox3)
        TextBox4 = New System.Windows.Forms.TextBox
        Caption(GroupBox2, "Path:", 8, 98, TextBox4)
        CheckBox1 = New System.Windows.Forms.CheckBox
        Place(CheckBox1, GroupBox2, "Upload", 8, 124, 200, 20)

        'Options
        GroupBox6 = New System.Windows.Forms.GroupBox
        Place(GroupBox6, Me, "Options", 550, 166, 340, 102)
        CheckBox4 = New System.Windows.Forms.CheckBox
        Place(CheckBox4, GroupBox6, "Most active times", 8, 20, 160, 20)
        CheckBox5 = New System.Windows.Forms.CheckBox
        Place(CheckBox5, GroupBox6, "Most active nicks", 8, 46, 160, 20)
        CheckBox6 = New System.Windows.Forms.CheckBox
        Place(CheckBox6, GroupBox6, "Didn't make the top", 8, 72, 160, 20)
        CheckBox7 = New System.Windows.Forms.CheckBox
        Place(CheckBox7, GroupBox6, "Big numbers", 172, 20, 160, 20)
        CheckBox8 = New System.Windows.Forms.CheckBox
        Place(CheckBox8, GroupBox6, "Most used words", 172, 46, 160, 20)
        CheckBox10 = New System.Windows.Forms.CheckBox
        Place(CheckBox10, GroupBox6, "Most referenced URLs", 172, 72, 160, 20)
        CheckBox12 = New System.Windows.Forms.CheckBox
        Place(CheckBox12, Me, "Download link", 558, 272, 200, 20)

        'Lists
        GroupBox3 = New System.Windows.Forms.GroupBox
        Place(GroupBox3, Me, "Ban list", 550, 296, 112, 56)
        GroupBox4 = New System.Windows.Forms.GroupBox
        Place(GroupBox4, Me, "Aliases", 664, 296, 112, 56)
        GroupBox5 = New System.Windows.Forms.GroupBox
        Place(GroupBox5, Me, "Forbidden words", 778, 296, 112, 56)
        Button3 = New System.Windows.Forms.Button
        Place(Button3, GroupBox3, "Ban", 4, 22, 32, 24)
        Button4 = New System.Windows.Forms.Button
        Place(Button4, GroupBox3, "Del", 36, 22, 32, 24)
        Button5 = New System.Windows.Forms.Button
        Place(Button5, GroupBox3, "Show", 68, 22, 40, 24)
        Button6 = New System.Windows.Forms.Button
        Place(Button6, GroupBox4, "Add", 4, 22, 32, 24)
        Button7 = New System.Windows.Forms.Button
        Place(Button7, GroupBox4, "Del", 36, 22, 32, 24)
        Button8 = New System.Windows.Forms.Button
        Place(Button8, GroupBox4, "Show", 68, 22, 40, 24)
        Button9 = New System.Windows.Forms.Button
        Place(Button9, GroupBox5, "Add", 4, 22, 32, 24)
        Button10 = New System.Windows.Forms.Button
        Place(Button10, GroupBox5, "Del", 36, 22, 32, 24)
        Button11 = New System.Windows.Forms.Button
        Place(Button11, GroupBox5, "Show", 68, 22, 40, 24)

        LogWindow = New System.Windows.Forms.TextBox
        LogWindow.Multiline = True
        LogWindow.ReadOnly = True
        LogWindow.ScrollBars = ScrollBars.Vertical
        Place(LogWindow, Me, "", 8, 362, 882, 290)

        FileSystemWatcher1.EndInit()
        ResumeLayout(False)
    End Sub

    Private Sub Place(ByVal c As Control, ByVal parent As Control, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal w As Integer, ByVal h As Integer)
        If text <> "" Then c.Text = text
        c.SetBounds(x, y, w, h)
        parent.Controls.Add(c)
    End Sub

    'A caption label at x, y with its control beside it
    Private Sub Caption(ByVal parent As Control, ByVal text As String, ByVal x As Integer, ByVal y As Integer, ByVal c As Control)
        Place(New System.Windows.Forms.Label, parent, text, x, y + 3, 90, 18)
        c.SetBounds(x + 92, y, 210, 20)
        parent.Controls.Add(c)
    End Sub

End Class
