' Loads a config set's saved statistics tables from disk, starts log processing on a worker thread
' when the watched log changes, and handles the form controls that edit, save and create config
' sets. Each set keeps its own folder under the application's startup path, and its tables sit in
' that folder's data subfolder as binary-serialized files that LoadTables reads into form-level
' fields. CleanTables removes that subfolder. Control events copy values into shared fields and
' save them, unless the Loading flag is set while controls are being filled in code. ConfSets maps
' each set name to its checked state and is mirrored into ListBox1 by UpdateConfSet.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Threading

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Fills the statistics fields from &lt;startup&gt;\&lt;name&gt;\data\stats_*.dat. Each file is
    ''' read in its own Try, so one unreadable file shows its own error box and leaves that field
    ''' with its previous value, while the later files still load.
    ''' </summary>
    Public Sub LoadTables(ByVal name As String)
        Try
            Dim StatsVars As New Hashtable
            ' Exit Sub here leaves the whole method, not just this block. When stats_vars.dat is
            ' absent, as after CleanTables, none of the tables below are read, and every field
            ' keeps whatever it held before.
            If Not System.IO.File.Exists(Application.StartupPath & "\" & name & "\data\stats_vars.dat") Then
                Exit Sub
            End If
            Dim fs As New FileStream(Application.StartupPath & "\" & name & "\data\stats_vars.dat", FileMode.Open)
            Dim bf As New BinaryFormatter
            ' If the file holds anything other than a Hashtable, the cast throws, the catch
            ' reports it, and the five scalar fields below stay unchanged.
            StatsVars = DirectCast(bf.Deserialize(fs), Hashtable)
            fs.Close()

            ' A missing key yields Nothing. CInt and CLng turn that into 0, so an older file
            ' without OldlineCount gives a count of 0 rather than an error.
            lastNick = CStr(StatsVars.Item("lastNick"))
            lastNickCount = CInt(StatsVars.Item("lastNickCount"))
            StartDay = CStr(StatsVars.Item("StartDay"))
            EndDay = CStr(StatsVars.Item("EndDay"))
            OldlineCount = CLng(StatsVars.Item("OldlineCount"))
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_vars.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            ' From here on there is no existence check, so a missing file makes the FileStream
            ' constructor throw. With several files missing, the user gets one message box per
            ' file.
            Dim fs1 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_ActiveTimes.dat", FileMode.Open)
            Dim bf1 As New BinaryFormatter
            ' ActiveTimes is read as a Long array, unlike the other tables, which are Hashtables.
            ' A file holding a different type fails the cast and is reported like any other load
            ' error.
            ActiveTimes = DirectCast(bf1.Deserialize(fs1), Long())
            fs1.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_ActiveTimes.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try

            Dim fs2 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_AllWordsBwho.dat", FileMode.Open)
            Dim bf2 As New BinaryFormatter
            AllWordsBwho = DirectCast(bf2.Deserialize(fs2), Hashtable)
            fs2.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_AllWordsBwho.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs3 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_Nickes.dat", FileMode.Open)
            Dim bf3 As New BinaryFormatter
            Nickes = DirectCast(bf3.Deserialize(fs3), Hashtable)
            fs3.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_Nickes.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs4 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_lastSeen.dat", FileMode.Open)
            Dim bf4 As New BinaryFormatter
            lastSeen = DirectCast(bf4.Deserialize(fs4), Hashtable)
            fs4.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_lastSeen.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            ' The names fs4 and bf4 repeat those of the block above. This is allowed because each
            ' Try block has its own scope.
            Dim fs4 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_LastQoute.dat", FileMode.Open)
            Dim bf4 As New BinaryFormatter
            LastQoute = DirectCast(bf4.Deserialize(fs4), Hashtable)
            fs4.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_LastQoute.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs5 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_WordCount.dat", FileMode.Open)
            Dim bf5 As New BinaryFormatter
            WordCount = DirectCast(bf5.Deserialize(fs5), Hashtable)
            fs5.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_WordCount.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs6 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_CharCount.dat", FileMode.Open)
            Dim bf6 As New BinaryFormatter
            CharCount = DirectCast(bf6.Deserialize(fs6), Hashtable)
            fs6.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_CharCount.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs7 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_Questions.dat", FileMode.Open)
            Dim bf7 As New BinaryFormatter
            Questions = DirectCast(bf7.Deserialize(fs7), Hashtable)
            fs7.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_Questions.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs8 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_Yells.dat", FileMode.Open)
            Dim bf8 As New BinaryFormatter
            Yells = DirectCast(bf8.Deserialize(fs8), Hashtable)
            fs8.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_Yells.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs9 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_HSm.dat", FileMode.Open)
            Dim bf9 As New BinaryFormatter
            HSm = DirectCast(bf9.Deserialize(fs9), Hashtable)
            fs9.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_HSm.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs10 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_SSm.dat", FileMode.Open)
            Dim bf10 As New BinaryFormatter
            SSm = DirectCast(bf10.Deserialize(fs10), Hashtable)
            fs10.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_SSm.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs11 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_AllWords.dat", FileMode.Open)
            Dim bf11 As New BinaryFormatter
            AllWords = DirectCast(bf11.Deserialize(fs11), Hashtable)
            fs11.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_AllWords.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs13 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_UlrNick.dat", FileMode.Open)
            Dim bf13 As New BinaryFormatter
            UlrNick = DirectCast(bf13.Deserialize(fs13), Hashtable)
            fs13.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_UlrNick.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs14 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_UlrUses.dat", FileMode.Open)
            Dim bf14 As New BinaryFormatter
            UlrUses = DirectCast(bf14.Deserialize(fs14), Hashtable)
            fs14.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_UlrUses.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs14 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_OrgUlr.dat", FileMode.Open)
            Dim bf14 As New BinaryFormatter
            OrgUlr = DirectCast(bf14.Deserialize(fs14), Hashtable)
            fs14.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_OrgUlr.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs15 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_Actions.dat", FileMode.Open)
            Dim bf15 As New BinaryFormatter
            Actions = DirectCast(bf15.Deserialize(fs15), Hashtable)
            fs15.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_Actions.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs16 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_ActionsCount.dat", FileMode.Open)
            Dim bf16 As New BinaryFormatter
            ActionsCount = DirectCast(bf16.Deserialize(fs16), Hashtable)
            fs16.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_ActionsCount.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs16 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_InArow.dat", FileMode.Open)
            Dim bf16 As New BinaryFormatter
            InArow = DirectCast(bf16.Deserialize(fs16), Hashtable)
            fs16.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_InArow.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs16 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_Slaps.dat", FileMode.Open)
            Dim bf16 As New BinaryFormatter
            Slaps = DirectCast(bf16.Deserialize(fs16), Hashtable)
            fs16.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_Slaps.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs16 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_SlapsCount.dat", FileMode.Open)
            Dim bf16 As New BinaryFormatter
            SlapsCount = DirectCast(bf16.Deserialize(fs16), Hashtable)
            fs16.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_SlapsCount.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs16 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_Fetish.dat", FileMode.Open)
            Dim bf16 As New BinaryFormatter
            Fetish = DirectCast(bf16.Deserialize(fs16), Hashtable)
            fs16.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_Fetish.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs16 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_LineCount.dat", FileMode.Open)
            Dim bf16 As New BinaryFormatter
            LineCount = DirectCast(bf16.Deserialize(fs16), Hashtable)
            fs16.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_LineCount.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        Try
            Dim fs16 As New FileStream(Application.StartupPath & "\" & name & "\data\stats_FetishCount.dat", FileMode.Open)
            Dim bf16 As New BinaryFormatter
            FetishCount = DirectCast(bf16.Deserialize(fs16), Hashtable)
            fs16.Close()
        Catch Ex As Exception
            MessageBox.Show("Could not load stats_FetishCount.dat: " & Ex.Message, "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Log-change handler. It starts ProcessFile on a new thread only when automatic processing on
    ''' change is enabled and exactly one set is checked.
    ''' </summary>
    Private Sub FileSystemWatcher1_Changed(ByVal sender As Object, ByVal e As System.IO.FileSystemEventArgs) Handles FileSystemWatcher1.Changed
        If Not OnChange Then Exit Sub
        ' With zero checked sets, or two or more, the change is dropped entirely. Unlike the busy
        ' case below, it is not even recorded in LogUpdate.
        If ListBox1.CheckedItems.Count <> 1 Then Exit Sub

        ' While a run is in progress, or its thread has started but not yet set AmProc, no second
        ' thread is started; the change is only recorded in LogUpdate, so overlapping runs never
        ' share the tables.
        If AmProc OrElse ProcTrd.IsAlive Then
            LogUpdate = True
            Exit Sub
        End If

        DebugText(CStr(Now) & " Changes to log file!")
        ' lastupdate is stamped only when a run is actually started, not when a change is merely
        ' deferred through LogUpdate.
        lastupdate = Now
        Try
            ProcTrd = New System.Threading.Thread(New ThreadStart(AddressOf ProcessFile))
            ' Lowest priority lets the UI thread keep the CPU while a long log is parsed.
            ProcTrd.Priority = ThreadPriority.Lowest
            ' As a foreground thread, the run keeps the process alive until ProcessFile returns,
            ' even if the form is closed during processing.
            ProcTrd.IsBackground = False
            ProcTrd.Start()
        Catch ex As Exception
            DebugText("Error starting thread: " & ex.Message)
        End Try
    End Sub

 
    ''' <summary>
    ''' Browses for the log file, starting in the folder already typed in TextBox5. The dialog
    ''' result is not checked: on cancel FileName stays empty, so the length test keeps the old
    ''' text.
    ''' </summary>
    Private Sub Button12_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button12.Click
        Dim openFileDialog1 As New OpenFileDialog()
        openFileDialog1.InitialDirectory = TextBox5.Text
        openFileDialog1.DefaultExt = "*.*"
        openFileDialog1.Filter = "Log files (*.log)|*.log|All files (*.*)|*.*"
        openFileDialog1.ShowDialog()
        If openFileDialog1.FileName.Length > 0 Then
            ' Assigning TextBox5.Text raises Settings_Changed, which stores the path in sFileName
            ' and saves the current set.
            TextBox5.Text = openFileDialog1.FileName
        End If
    End Sub

    Private Sub Button13_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button13.Click
        ' Only an OK result writes the path. The TextBox9 change then saves it into the current
        ' set through Settings_Changed.
        If FolderBrowserDialog1.ShowDialog = DialogResult.OK Then
            TextBox9.Text = FolderBrowserDialog1.SelectedPath
        End If
    End Sub

    Private Sub Button14_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button14.Click
        Dim openFileDialog1 As New OpenFileDialog()
        ' Layouts are looked for in the layout folder beside the executable.
        openFileDialog1.InitialDirectory = Application.StartupPath & "\layout"
        openFileDialog1.DefaultExt = "*.*"
        openFileDialog1.Filter = "Pisg layouts (*.css)|*.css"
        openFileDialog1.ShowDialog()
        ' Only the file name is stored, not the full path chosen in the dialog.
        If openFileDialog1.FileName.Length > 0 Then
            TextBox10.Text = Path.GetFileName(openFileDialog1.FileName)
        End If
    End Sub

    Private Sub ListBox1_SelectedIndexChanged(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles ListBox1.SelectedIndexChanged
        ' SelectedIndex is -1 when nothing is selected, for example after the list is cleared. In
        ' that case no set is loaded.
        If ListBox1.SelectedIndex >= 0 Then LoadConfigSet(ListBox1.SelectedItem)
    End Sub

    ' The new check is in CheckedItems only after ItemCheck, so SaveConfig runs after it
    Private Sub ListBox1_ItemCheck(ByVal sender As Object, ByVal e As ItemCheckEventArgs) Handles ListBox1.ItemCheck
        ' While Loading is set, a check change is not saved.
        If Not Loading Then BeginInvoke(New MethodInvoker(AddressOf SaveConfig))
    End Sub

    ''' <summary>
    ''' These three controls hold global automation settings rather than per-set ones, so they go
    ''' through SaveConfig and not SaveConfigSet. CheckBox11 feeds OnChange, which gates the
    ''' log-change handler above.
    ''' </summary>
    Private Sub Automation_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles CheckBox2.CheckedChanged, CheckBox11.CheckedChanged, NumericUpDown1.ValueChanged
        If Loading Then Exit Sub
        AutoGen = CheckBox2.Checked
        OnChange = CheckBox11.Checked
        GenerationInterval = NumericUpDown1.Value
        SaveConfig()
    End Sub

    ' A settings control changed: its value goes to the current set, which is saved at once
    Private Sub Settings_Changed(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles TextBox1.TextChanged, TextBox2.TextChanged, TextBox3.TextChanged, TextBox4.TextChanged, TextBox5.TextChanged, TextBox6.TextChanged, TextBox7.TextChanged, TextBox8.TextChanged, TextBox9.TextChanged, TextBox10.TextChanged, TextBox11.TextChanged, ComboBox1.TextChanged, NumericUpDown2.ValueChanged, _
        CheckBox1.CheckedChanged, CheckBox3.CheckedChanged, CheckBox4.CheckedChanged, CheckBox5.CheckedChanged, CheckBox6.CheckedChanged, CheckBox7.CheckedChanged, CheckBox8.CheckedChanged, CheckBox10.CheckedChanged, CheckBox12.CheckedChanged
        ' In VB, comparing a String with = Nothing is also true for "". Edits made while no set is
        ' selected are therefore not copied to the fields and not saved.
        If Loading OrElse CurrentSet = Nothing Then Exit Sub
        ' Every field is copied on any single change, so the saved set always matches all controls
        ' together, not just the one that changed.
        FTPserver = TextBox1.Text
        FTPUser = TextBox2.Text
        FTPPass = TextBox3.Text
        FTPpath = TextBox4.Text
        sFileName = TextBox5.Text
        HubName = TextBox6.Text
        HubAddress = TextBox7.Text
        TimeZone = TextBox8.Text
        LP_Path = TextBox9.Text
        Lay_out = TextBox10.Text
        HTMLfileName = TextBox11.Text
        sEncoding = ComboBox1.Text
        TopStats = NumericUpDown2.Value
        UpFtp = CheckBox1.Checked
        SaveLocalHTM = CheckBox3.Checked
        Stats_Active_Times = CheckBox4.Checked
        Stats_Active_Nick = CheckBox5.Checked
        Stats_Didnt_MakeTop = CheckBox6.Checked
        Stats_Big_No = CheckBox7.Checked
        Stats_Most_Used_Word = CheckBox8.Checked
        Stats_Most_Ulr = CheckBox10.Checked
        DownloadLink = CheckBox12.Checked
        SaveConfigSet(CurrentSet)
    End Sub

    Private Sub Button15_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button15.Click
        ' <> Nothing is false for both Nothing and "", so an empty name counts as no selection.
        If CurrentSet <> Nothing Then
            ' Only the files and OldlineCount are reset. The tables already in memory keep their
            ' contents.
            CleanTables(CurrentSet)
        Else
            MessageBox.Show("Select a ConfigSet first", "Error40", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Deletes the set's data folder with everything in it. An absent folder is not an error, and
    ''' OldlineCount is still reset. Because stats_vars.dat is gone afterwards, the next LoadTables
    ''' for this set returns at once.
    ''' </summary>
    Public Sub CleanTables(ByVal name As String)
        Try
            If IO.Directory.Exists(Application.StartupPath & "\" & name & "\data") Then
                IO.Directory.Delete(Application.StartupPath & "\" & name & "\data", True)
            End If
            ' This reset is reached only after a successful delete. If Delete throws, for instance
            ' because a file is open, the count keeps its old value.
            OldlineCount = 0
        Catch Ex As Exception
            MessageBox.Show("Could not clean " & Application.StartupPath & "\data directory!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    ''' <summary>
    ''' Creates a new config set from default values. The fields are reset before the name is asked
    ''' for, so a cancelled, too long or duplicate name leaves them at their defaults without saving
    ''' a set.
    ''' </summary>
    Private Sub Button17_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button17.Click
        ' Loading is set while TextBox7 is assigned, so its TextChanged does not run
        ' Settings_Changed and overwrite the current set with half-reset values.
        Loading = True
        FTPserver = "localhost:21"
        FTPUser = "username"
        FTPPass = "password"
        FTPpath = "/path/on/serv/"
        ' The HTML file name is the only value taken from the current control rather than reset to
        ' a fixed default.
        HTMLfileName = TextBox11.Text
        TopStats = 15
        HubName = "hubname"
        TextBox7.Text = "localhost:411"
        If Strings.Left(TextBox7.Text.ToUpper, 8) <> "DCHUB://" Then TextBox7.Text = "dchub://" & TextBox7.Text
        HubAddress = TextBox7.Text
        Loading = False
        TimeZone = "(GMT+1)"
        sFileName = "c:\"
        sEncoding = "UTF-8 Encoding"
        UpFtp = False
        SaveLocalHTM = False
        LP_Path = "c:\"
        Lay_out = "darkgalaxy.css"
        Stats_Active_Times = False
        Stats_Active_Nick = False
        Stats_Didnt_MakeTop = False
        Stats_Big_No = False
        Stats_Most_Used_Word = False
        Stats_Most_Ulr = False
        ScanMyUlr = False
        ScanMyAlias = False
        DownloadLink = True
        ' Fresh empty tables keep the new set from inheriting the alias, URL, ban and forbidden
        ' lists of the set shown before.
        Aliases = New Hashtable
        AssUlrs = New Hashtable
        Banned = New Hashtable
        Forbidden = New Hashtable
        ' InputBox returns "" when cancelled, and that case falls through the checks below without
        ' creating anything.
        Dim NewSetName As String = InputBox("ConfigSet name:", "Save Config", "dcdev")
        ' Length is checked before upper-casing: a 12-character name is accepted and 13 characters
        ' are rejected.
        If NewSetName.Length > 12 Then
            MessageBox.Show("Max length is 12!", "Error40", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If
        ' ConfSets uses the default case-sensitive Hashtable comparer, so upper-casing is what
        ' makes "dcdev" and "DCDEV" count as the same name.
        NewSetName = NewSetName.ToUpper
        If NewSetName <> "" Then
            If Not ConfSets.ContainsKey(NewSetName) Then
                ' The value is the set's checked state, so a new set starts unchecked and is not
                ' yet picked up by the log-change handler.
                ConfSets.Add(NewSetName, False)
                ' Order matters here. The list is rebuilt first, then the set is written from the
                ' default fields just assigned, then the global list of sets is saved. Only after
                ' that does the selection below load a set back into the controls.
                UpdateConfSet()
                SaveConfigSet(NewSetName)
                SaveConfig()
                If ConfSets.Count > 0 Then
                    ' Selecting index 0 raises SelectedIndexChanged and loads that set. Index 0
                    ' follows Hashtable enumeration order, so it need not be the set just created.
                    ListBox1.SelectedIndex = 0
                End If
            Else
                MessageBox.Show("The name already exist", "Error40", MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds ListBox1 from ConfSets, adding each key as an item checked according to its value.
    ''' Item order is the Hashtable's enumeration order, not alphabetical or creation order.
    ''' </summary>
    Public Sub UpdateConfSet()
        Dim set_enum As IDictionaryEnumerator = ConfSets.GetEnumerator
        With ListBox1
            ' BeginUpdate and EndUpdate suspend repainting, so the clear-and-refill shows as a
            ' single redraw.
            .BeginUpdate()
            .Items.Clear()
            While set_enum.MoveNext
                .Items.Add(set_enum.Key, set_enum.Value)
            End While
            .EndUpdate()
        End With
    End Sub

End Class
