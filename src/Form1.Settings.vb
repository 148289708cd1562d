' Loads and saves the form's settings, writes and publishes the generated HTML page, and tallies
' words from chat lines. At load, Form1_Load calls LoadSettings for the global files confset.dat
' and conf.dat. When exactly one set is checked and OnChange is on, it then calls LoadConfigSet
' for that set and points FileSystemWatcher1 at the log file the set names. LoadConfigSet and
' SaveConfigSet move the same form fields between the controls and a folder of BinaryFormatter
' files named after the set. Button1 runs ProcessFile on a new thread, and AmProc blocks a second
' run while one is active.
Imports System.IO
Imports System.Threading
Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Writes sdata to HTMLfileName in the startup folder, and FileMode.Create replaces any older
    ''' file. The bytes come from Encoding.Default, the platform's default encoding, not from
    ''' sEncoding. Failures are only logged.
    ''' </summary>
    Public Sub SaveFile(ByVal sdata As String)
        Try
            Dim fs As New System.IO.FileStream(Application.StartupPath & "\" & HTMLfileName, FileMode.Create)
            Dim arrData() As Byte
            arrData = System.Text.Encoding.Default.GetBytes(sdata)
            fs.Write(arrData, 0, arrData.Length)
            fs.Close()
        Catch ex As Exception
            DebugText(Now & "Could not save file! " & ex.Message)

        End Try

    End Sub
    ''' <summary>
    ''' Copies the HTML page and four PNG images from the startup folder into LP_Path, overwriting
    ''' any copies already there. It then copies the program icon in under the name favicon.ico. One
    ''' Try wraps the whole loop, so the first failed copy skips every file after it.
    ''' </summary>
    Public Sub LocalPublishHtml()
        Try
            Dim i As Short
            Dim MyPics() As String
            ReDim MyPics(4)
            MyPics(0) = HTMLfileName
            MyPics(1) = "blue-v.png"
            MyPics(2) = "green-v.png"
            MyPics(3) = "red-v.png"
            MyPics(4) = "yellow-v.png"
            ' MyPics has five entries, indexes 0 to 4, so this copies five files.
            For i = 0 To MyPics.Length - 1
                System.IO.File.Copy(Application.StartupPath & "\" & MyPics(i), LP_Path & "\" & MyPics(i), True)
            Next
            System.IO.File.Copy(Application.StartupPath & "\GRAPH08.ICO", LP_Path & "\favicon.ico", True)
        Catch ex As Exception
            DebugText("Error while saveing html to local folder: " & ex.Message)
        End Try
    End Sub
    ''' <summary>
    ''' Adds each space-separated word of sData to AllWords and records in AllWordsBwho the nick
    ''' that used it last. It returns the number of tokens, and returns 0 if anything throws.
    ''' </summary>
    Public Function CountMostUsedWord(ByVal nick As String, ByVal sData As String) As Integer

        Try
            Dim sW() As String
            Dim i As Integer
            ' Uppercasing makes word counting case-insensitive, so only uppercase keys in
            ' Forbidden will ever match.
            sData = sData.ToUpper
            ' Splitting only on single spaces keeps punctuation attached and yields empty tokens
            ' for doubled spaces. For example, "hi  there" gives "HI", "", "THERE": two words are
            ' counted but 3 is returned.
            sW = sData.Split(" ")
            For i = 0 To sW.Length - 1
                ' Numeric tokens and forbidden words are skipped before any counting.
                If Not IsNumeric(sW(i)) AndAlso Not Forbidden.ContainsKey(sW(i)) Then
                    If Not AllWords.ContainsKey(sW(i)) Then
                        ' Empty tokens are never stored, so they are never counted on later lines
                        ' either.
                        If sW(i) <> "" AndAlso sW(i) <> " " Then
                            AllWords.Add(sW(i), 1)
                            AllWordsBwho.Add(sW(i), nick)
                        End If
                    Else
                        ' A repeated word bumps its count, and the nick is overwritten, so
                        ' AllWordsBwho keeps the latest speaker, not the most frequent one.
                        AllWords(sW(i)) += 1
                        AllWordsBwho(sW(i)) = nick
                    End If
                End If
            Next
            CountMostUsedWord = sW.Length
        Catch ex As Exception
        End Try

    End Function

    ''' <summary>
    ''' A Thread cannot be restarted once started, so each click builds a new one for ProcessFile.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' AmProc marks a run in progress, and a click during one only shows a message.
        If AmProc Then
            MessageBox.Show("Stats are already generateing", "BlueSTATS", MessageBoxButtons.OK)
        Else
            Try

                ProcTrd = New Thread(AddressOf ProcessFile)
                ProcTrd.Priority = ThreadPriority.Lowest
                ' As a foreground thread, it keeps the process alive until ProcessFile returns,
                ' even if the form closes.
                ProcTrd.IsBackground = False
                ProcTrd.Start()
            Catch ex As Exception
                DebugText("Error starting thread: " & ex.Message)
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Startup order matters: global settings load first, then the single checked set, then the
    ''' watcher is aimed using that set's sFileName. Controls are enabled last, based on the loaded
    ''' modes.
    ''' </summary>
    Private Sub Form1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Shows the form before settings load, so any load-error message boxes appear over a
        ' visible window.
        Me.Show()

        NotifyIcon1.Icon = PassiveIcon
        NotifyIcon1.Text = "Waiting..."
        LoadSettings()
        ' The thread is only created here and is not started; Button1 replaces it with a fresh one
        ' on each run.
        ProcTrd = New Thread(AddressOf ProcessFile)
        ProcTrd.Priority = ThreadPriority.Lowest
        Timer1.Interval = 1000
        Timer1.Enabled = True

        ' With exactly one checked item, the loop just takes that item and loads it as the current
        ' set.
        If ListBox1.CheckedItems.Count = 1 AndAlso OnChange Then
            For Each x In ListBox1.CheckedItems
                LoadConfigSet(x)
                Exit For
            Next
            Try
                ' Mono takes the filter when the path is set, so the filter goes first.
                FileSystemWatcher1.Filter = Path.GetFileName(sFileName)
                FileSystemWatcher1.Path = Path.GetDirectoryName(sFileName)
            Catch ex As Exception
                DebugText("FileSystemWatcher error: " & ex.Message)
            End Try
        End If
        ' While automatic generation, run-on-change or a run is active, manual generation and the
        ' option groups are disabled so settings can't change under a run. Otherwise they are
        ' enabled.
        If OnChange OrElse AutoGen OrElse AmProc Then
            Button1.Enabled = False
            Button15.Enabled = False
            GroupBox2.Enabled = False ' FTP
            TextBox11.Enabled = False


            GroupBox6.Enabled = False ' options
            GroupBox4.Enabled = False
            GroupBox5.Enabled = False
            GroupBox1.Enabled = False
            GroupBox8.Enabled = False
            GroupBox7.Enabled = False
            CheckBox12.Enabled = False
            GroupBox3.Enabled = False
        Else
            Button1.Enabled = True
            Button15.Enabled = True
            GroupBox2.Enabled = True ' FTP
            TextBox11.Enabled = True

            GroupBox6.Enabled = True ' options
            GroupBox4.Enabled = True
            GroupBox5.Enabled = True
            GroupBox1.Enabled = True
            GroupBox7.Enabled = True
            GroupBox8.Enabled = True
            CheckBox12.Enabled = True
            GroupBox3.Enabled = True
        End If

        DebugText("Welcome to BlueSTATS! For support use the forum at the BlueSTATS homepage. Log format: [%Y-%m-%d %H:%M] %[message]")
        DebugText("This version includes 8 new layouts - Layout need to be in the \layout folder!")

        ' Loading is cleared only after every control has been filled.
        Loading = False
    End Sub

    ''' <summary>
    ''' Adds a nick to the current set's ban list, then saves the set and cleans its tables.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        'ban post

        If CurrentSet = Nothing Then Exit Sub
        ' With the VB = operator, an empty CurrentSet also equals Nothing, so nothing happens when
        ' no set is loaded.
        DebugText("Note add/remove of alias/ban/forbidden word will require a cleaning of the tables!")
        Dim BN As String = InputBox("Nick to ban:", "Ban nick!", "HubSecurity")
        ' Keys are stored uppercase, matching the uppercase words that CountMostUsedWord produces.
        BN = BN.ToUpper
        ' InputBox returns an empty string on Cancel, so cancelling adds nothing.
        If BN <> "" Then
            If Not Banned.ContainsKey(BN) Then
                Banned.Add(BN, BN)
            Else
                MessageBox.Show("The nick is already in banlist", "Could not ban!", MessageBoxButtons.OK)
                ' A duplicate nick leaves the set unsaved and the tables untouched.
                Exit Sub
            End If
            SaveConfigSet(CurrentSet)
            CleanTables(CurrentSet)
        End If

    End Sub
#Region "SaveReadCatch"
    ''' <summary>
    ''' Reads the global files: confset.dat gives the list of sets, and conf.dat gives AutoGen,
    ''' OnChange and GenerationInterval along with their controls.
    ''' </summary>
    Public Sub LoadSettings()
        Try
            Dim fs As New System.IO.FileStream(Application.StartupPath & "\confset.dat", FileMode.Open)
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            ConfSets = formatter.Deserialize(fs)
            fs.Close()
            ' UpdateConfSet runs only after confset.dat deserialized successfully.
            UpdateConfSet()
        Catch ex As Exception
            MessageBox.Show("Could not load confset.dat: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Dim TBhash As New Hashtable
        Try
            Dim fs As New System.IO.FileStream(Application.StartupPath & "\conf.dat", FileMode.Open)
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            TBhash = formatter.Deserialize(fs)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not load conf.dat: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
            ' If conf.dat can't be read, the three global modes and their controls keep their
            ' current values.
            Exit Sub
        End Try

        ' A missing key yields Nothing, which CBool turns into False and CByte turns into 0.
        AutoGen = CBool(TBhash("AutoGen"))
        OnChange = CBool(TBhash("OnChange"))
        GenerationInterval = CByte(TBhash("GenerationInterval"))
        CheckBox2.Checked = AutoGen
        CheckBox11.Checked = OnChange
        NumericUpDown1.Value = GenerationInterval

    End Sub
    ''' <summary>
    ''' Replaces Banned, AssUlrs, Aliases and Forbidden with the set's files, copies config.dat
    ''' values into fields and controls, and then makes Name the current set.
    ''' </summary>
    Public Sub LoadConfigSet(ByVal Name As String)
        ' A missing set folder or banned.dat is reported like the other files, and loading goes on.
        Dim fs As System.IO.FileStream
        Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
        ' Filling the controls below must not save into any set
        Dim WasLoading As Boolean = Loading
        Loading = True
        Try
            fs = New System.IO.FileStream(Application.StartupPath & "\" & Name & "\banned.dat", FileMode.Open)
            ' On failure, the collection keeps whatever it held before, possibly data from the
            ' previous set.
            Banned = formatter.Deserialize(fs)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not load banned.dat: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            fs = New System.IO.FileStream(Application.StartupPath & "\" & Name & "\assulr.dat", FileMode.Open)
            formatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            AssUlrs = formatter.Deserialize(fs)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not load assulr.dat: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            fs = New System.IO.FileStream(Application.StartupPath & "\" & Name & "\alias.dat", FileMode.Open)
            formatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Aliases = formatter.Deserialize(fs)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not load alias.dat: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try


        Try
            fs = New System.IO.FileStream(Application.StartupPath & "\" & Name & "\forbidden.dat", FileMode.Open)
            formatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            Forbidden = formatter.Deserialize(fs)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not load forbidden.dat: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' If config.dat can't be read, this table stays empty. Every lookup below then gives
        ' Nothing: string fields become Nothing and the CBool flags become False.
        Dim TBhash As New Hashtable

        Try
            fs = New System.IO.FileStream(Application.StartupPath & "\" & Name & "\config.dat", FileMode.Open)
            formatter = New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            TBhash = formatter.Deserialize(fs)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not load config.dat: " & ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        FTPserver = TBhash("FTPserver")
        FTPUser = TBhash("FTPUser")
        FTPPass = TBhash("FTPPass")
        FTPpath = TBhash("FTPpath")
        HTMLfileName = TBhash("HTMLfileName")
        TextBox11.Text = HTMLfileName
        TopStats = TBhash("TopStats")
        HubName = TBhash("HubName")
        HubAddress = TBhash("HubAddress")
        TimeZone = TBhash("TimeZone")
        sFileName = TBhash("sFileName")
        sEncoding = TBhash("sEncoding")
        UpFtp = TBhash("UpFtp")
        LP_Path = TBhash("LP_Path")
        SaveLocalHTM = TBhash("SaveLocalHTM")
        Lay_out = TBhash("Lay_out")
        DownloadLink = CBool(TBhash("DownloadLink"))
        Stats_Active_Times = CBool(TBhash("Stats_Active_Times"))
        Stats_Active_Nick = CBool(TBhash("Stats_Active_Nick"))
        Stats_Didnt_MakeTop = CBool(TBhash("Stats_Didnt_MakeTop"))
        Stats_Big_No = CBool(TBhash("Stats_Big_No"))
        Stats_Most_Used_Word = CBool(TBhash("Stats_Most_Used_Word"))
        Stats_Most_Ulr = CBool(TBhash("Stats_Most_Ulr"))
        ScanMyUlr = CBool(TBhash("ScanMyUlr"))
        ScanMyAlias = CBool(TBhash("ScanMyAlias"))

        ComboBox1.Text = sEncoding
        TextBox1.Text = FTPserver
        TextBox2.Text = FTPUser
        TextBox3.Text = FTPPass
        TextBox4.Text = FTPpath
        NumericUpDown2.Value = TopStats
        TextBox6.Text = HubName
        TextBox7.Text = HubAddress
        TextBox8.Text = TimeZone
        TextBox5.Text = sFileName
        TextBox9.Text = LP_Path
        TextBox10.Text = Lay_out


        CheckBox1.Checked = UpFtp
        CheckBox3.Checked = SaveLocalHTM
        CheckBox4.Checked = Stats_Active_Times
        CheckBox5.Checked = Stats_Active_Nick
        CheckBox6.Checked = Stats_Didnt_MakeTop
        CheckBox7.Checked = Stats_Big_No
        CheckBox8.Checked = Stats_Most_Used_Word
        CheckBox10.Checked = Stats_Most_Ulr
        CheckBox12.Checked = DownloadLink

        ' CurrentSet changes only after every file has been tried, so Button3 and other callers
        ' then save to this set.
        CurrentSet = Name
        Label12.Text = "Current ConfigSet: " & CurrentSet
        ' Restores the caller's Loading state instead of forcing it to False.
        Loading = WasLoading
    End Sub
    ''' <summary>
    ''' Writes the set's four collections and a config table into the set folder, creating the
    ''' folder if needed. Each file is written in its own Try, so one failure doesn't stop the rest.
    ''' </summary>
    Public Sub SaveConfigSet(ByVal Name As String)
        Try
            If Not System.IO.Directory.Exists(Application.StartupPath & "\" & Name) Then
                System.IO.Directory.CreateDirectory(Application.StartupPath & "\" & Name)
            End If
        Catch ex As Exception
            ' After this failure, each file write below will fail too and show its own message.
            MessageBox.Show("Could not create \" & Name & " directory!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Dim TBhash As New Hashtable
        Try
            If System.IO.File.Exists(Application.StartupPath & "\" & Name & "\alias.dat") Then
                System.IO.File.Delete(Application.StartupPath & "\" & Name & "\alias.dat")
            End If
            ' CreateNew throws if the file exists, which is why the file is deleted first.
            Dim fs As New System.IO.FileStream(Application.StartupPath & "\" & Name & "\alias.dat", FileMode.CreateNew)
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            formatter.Serialize(fs, Aliases)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not save alias.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            If System.IO.File.Exists(Application.StartupPath & "\" & Name & "\assulr.dat") Then
                System.IO.File.Delete(Application.StartupPath & "\" & Name & "\assulr.dat")
            End If
            Dim fs As New System.IO.FileStream(Application.StartupPath & "\" & Name & "\assulr.dat", FileMode.CreateNew)
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            formatter.Serialize(fs, AssUlrs)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not save assulr.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)

        End Try

        Try
            If System.IO.File.Exists(Application.StartupPath & "\" & Name & "\forbidden.dat") Then
                System.IO.File.Delete(Application.StartupPath & "\" & Name & "\forbidden.dat")
            End If
            Dim fs As New System.IO.FileStream(Application.StartupPath & "\" & Name & "\forbidden.dat", FileMode.CreateNew)
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            formatter.Serialize(fs, Forbidden)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not save forbidden.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        Try
            If System.IO.File.Exists(Application.StartupPath & "\" & Name & "\banned.dat") Then
                System.IO.File.Delete(Application.StartupPath & "\" & Name & "\banned.dat")
            End If
            Dim fs As New System.IO.FileStream(Application.StartupPath & "\" & Name & "\banned.dat", FileMode.CreateNew)
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            formatter.Serialize(fs, Banned)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not save banned.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
        ' Hashtable.Add throws on a duplicate key, and any failure here returns before config.dat
        ' is touched, leaving the old one in place.
        Try
            TBhash.Add("FTPserver", FTPserver)
            TBhash.Add("FTPUser", FTPUser)
            TBhash.Add("FTPPass", FTPPass)
            TBhash.Add("FTPpath", FTPpath)
            TBhash.Add("HTMLfileName", HTMLfileName)
            TBhash.Add("TopStats", TopStats)
            ' AutoGen, GenerationInterval and OnChange are saved per set, though LoadSettings
            ' reads them from conf.dat.
            TBhash.Add("GenerationInterval", GenerationInterval)
            TBhash.Add("HubName", HubName)
            TBhash.Add("HubAddress", HubAddress)
            TBhash.Add("TimeZone", TimeZone)
            TBhash.Add("sFileName", sFileName)
            TBhash.Add("AutoGen", AutoGen)
            TBhash.Add("UpFtp", UpFtp)
            TBhash.Add("LP_Path", LP_Path)
            TBhash.Add("SaveLocalHTM", SaveLocalHTM)
            TBhash.Add("Lay_out", Lay_out)
            TBhash.Add("Stats_Active_Times", Stats_Active_Times)
            TBhash.Add("Stats_Active_Nick", Stats_Active_Nick)
            TBhash.Add("Stats_Didnt_MakeTop", Stats_Didnt_MakeTop)
            TBhash.Add("Stats_Big_No", Stats_Big_No)
            TBhash.Add("Stats_Most_Used_Word", Stats_Most_Used_Word)
            TBhash.Add("Stats_Most_Ulr", Stats_Most_Ulr)
            TBhash.Add("ScanMyUlr", ScanMyUlr)
            TBhash.Add("ScanMyAlias", ScanMyAlias)
            TBhash.Add("OnChange", OnChange)
            ' LoadConfigSet doesn't read these two keys; Form1_Load sets the watcher from
            ' sFileName instead.
            TBhash.Add("FileSystemWatcher1.Path", FileSystemWatcher1.Path)
            TBhash.Add("FileSystemWatcher1.Filter", FileSystemWatcher1.Filter)
            TBhash.Add("DownloadLink", DownloadLink)
            TBhash.Add("sEncoding", sEncoding)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error saveing config", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        Try
            If System.IO.File.Exists(Application.StartupPath & "\" & Name & "\config.dat") Then
                System.IO.File.Delete(Application.StartupPath & "\" & Name & "\config.dat")
            End If
            Dim fs As New System.IO.FileStream(Application.StartupPath & "\" & Name & "\config.dat", FileMode.CreateNew)
            Dim formatter As New System.Runtime.Serialization.Formatters.Binary.BinaryFormatter()
            ' The whole table is written as one object, and LoadConfigSet reads its values back by
            ' key name.
            formatter.Serialize(fs, TBhash)
            fs.Close()
        Catch ex As Exception
            MessageBox.Show("Could not save config.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
#End Region

End Class
