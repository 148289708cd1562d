'Settings reach the config sets and the automation
Module SettingsTests
    ''' <summary>
    ''' EditedSettingsComeBackAfterRestart edits every control named in these two lists and reads
    ''' each one back after a restart.
    ''' </summary>
    ReadOnly Boxes() As String = {"TextBox1", "TextBox2", "TextBox3", "TextBox4", "TextBox5", "TextBox6", "TextBox7", "TextBox8", "TextBox9", "TextBox10", "TextBox11"}
    ''' <summary>
    ''' The read-back expects every box except CheckBox12 to be checked, so toggling relies on a new
    ''' set starting with CheckBox12 checked and the rest clear.
    ''' </summary>
    ReadOnly Checks() As String = {"CheckBox1", "CheckBox3", "CheckBox4", "CheckBox5", "CheckBox6", "CheckBox7", "CheckBox8", "CheckBox10", "CheckBox12"}

    Public Sub EditedSettingsComeBackAfterRestart()
        Dim f As Form = Open()
        NewSet(f, "A")
        ' B is never edited, so it stays at the defaults and shows whether A's edits leak into
        ' another set.
        NewSet(f, "B")
        SelectSet(f, "A")
        For Each b As String In Boxes
            G(f, b).Text = "v" & b
        Next
        For Each cb As String In Checks
            G(f, cb).Checked = Not G(f, cb).Checked
        Next
        G(f, "ComboBox1").Text = "Unicode Encoding"
        G(f, "NumericUpDown2").Value = 7
        ' These snapshots are taken after A was edited, so A's edits must already be on disk.
        ' Selecting a set must not rewrite the file of the set it leaves or the set it enters.
        Dim bFile As String = Path.Combine(Dir, "B", "config.dat")
        Dim aBytes() As Byte = File.ReadAllBytes(Path.Combine(Dir, "A", "config.dat"))
        Dim bBytes() As Byte = File.ReadAllBytes(bFile)
        SelectSet(f, "B")
        ' "hubname" is the TextBox6 default that a new set gets.
        Check(G(f, "TextBox6").Text = "hubname" AndAlso G(f, "Label12").Text = "Current ConfigSet: B", "B shows its own values")
        SelectSet(f, "A")
        Check(File.ReadAllBytes(bFile).SequenceEqual(bBytes), "switching leaves B's file as it was")
        Check(File.ReadAllBytes(Path.Combine(Dir, "A", "config.dat")).SequenceEqual(aBytes), "switching leaves A's file as it was")
        Close(f)
        ' After reopening, the values can only come from the set files on disk.
        f = Open()
        SelectSet(f, "A")
        For Each b As String In Boxes
            Check(G(f, b).Text = "v" & b, b & " came back")
        Next
        For Each cb As String In Checks
            ' A box that starts clear was toggled to True, and CheckBox12 was toggled to False. So
            ' the expected value is True for every name except CheckBox12.
            Check(G(f, cb).Checked = (cb <> "CheckBox12"), cb & " came back")
        Next
        Check(G(f, "ComboBox1").Text = "Unicode Encoding" AndAlso G(f, "NumericUpDown2").Value = 7, "encoding and top count came back")
    End Sub

    Public Sub SetChecksComeBackAfterRestart()
        Dim f As Form = Open()
        For Each n As String In New String() {"X", "Y", "Z"}
            NewSet(f, n)
        Next
        Dim list As CheckedListBox = G(f, "ListBox1")
        ' Y stays unchecked, which shows that an unchecked set is stored too.
        list.SetItemChecked(list.Items.IndexOf("X"), True)
        list.SetItemChecked(list.Items.IndexOf("Z"), True)
        ' The wait before closing gives the check changes time to be saved.
        Pump(200)
        Close(f)
        list = G(Open(), "ListBox1")
        Check(list.CheckedItems.Count = 2 AndAlso list.CheckedItems.Contains("X") AndAlso list.CheckedItems.Contains("Z"), "X and Z checked")
    End Sub

    Public Sub AutomaticGenerationStartsARun()
        Dim f As Form = Open()
        G(f, "CheckBox2").Checked = True
        G(f, "NumericUpDown1").Value = 1
        ' Reading the file right after setting the controls shows these options are saved when
        ' they change, without a separate save step.
        Dim conf As Hashtable = Load("conf.dat")
        Check(conf("AutoGen") = True AndAlso conf("GenerationInterval") = 1, "saved in conf.dat")
        Close(f)
        f = Open()
        Check(G(f, "CheckBox2").Checked AndAlso G(f, "NumericUpDown1").Value = 1, "back after restart")
        ' With a one-minute interval, a run is still expected after this short wait following
        ' start, not after a full minute.
        Pump(1500)
        WaitRun(f)
        Check(G(f, "LogWindow").Text.Contains("All Done!"), "the timer started a run")
        'At 0 minutes the runs follow each other; each clears a log window that has scrolled
        G(f, "NumericUpDown1").Value = 0
        ' Each round writes 60 lines so the window scrolls, then waits for AmProc to become True
        ' and then False, one whole run. Each wait is capped at ten seconds.
        For r As Integer = 1 To 5
            For i As Integer = 1 To 60
                C(f, "DebugText", "line " & i)
            Next
            For Each running As Boolean In New Boolean() {True, False}
                Dim t As Date = Now.AddSeconds(10)
                Do While Now < t AndAlso G(f, "AmProc") <> running
                    Application.DoEvents() 'no sleep: the program's own loop takes X events at once
                Loop
            Next
            Check(Not G(f, "AmProc") AndAlso Not G(f, "LogWindow").Text.Contains("line 1"), "run " & r & " cleared the window")
        Next
    End Sub

    Public Sub LogChangeStartsARun()
        Dim d As String = TempDir()
        Dim log As String = Path.Combine(d, "hub.log")
        File.WriteAllText(log, ChatLog)
        Dim f As Form = Open()
        SetUp(f, "W", log, d)
        ' The watch option is turned on and saved, then checked after the restart.
        G(f, "CheckBox11").Checked = True
        Close(f)
        f = Open()
        Check(G(f, "FileSystemWatcher1").Path = d, "the watcher watches the log's folder")
        Dim said As New Text.StringBuilder 'the run clears the log window, so its lines are kept here
        AddHandler CType(G(f, "LogWindow"), TextBox).TextChanged, Sub(o, e) said.Append(o.Text)
        Pump(1500)
        ' Appending one chat line is a real write that the watcher should report.
        File.AppendAllText(log, "[2026-12-03 10:00] <bob> more" & vbLf)
        Dim t As Date = Now.AddSeconds(10)
        ' Ends when the run finishes or after ten seconds, whichever comes first.
        Do Until said.ToString.Contains("All Done!") OrElse Now > t
            Pump(100)
        Loop
        WaitRun(f)
        Check(said.ToString.Contains("Changes to log file!"), "the change was seen")
        Check(File.Exists(Path.Combine(d, "stats.html")), "and a run followed")
        Dim written As Date = File.GetLastWriteTime(Path.Combine(d, "stats.html"))
        Pump(3000)
        ' stats.html is written into the watched folder, so a run triggered by its own output
        ' would repeat without end.
        Check(File.GetLastWriteTime(Path.Combine(d, "stats.html")) = written, "the page written beside the log starts no run")
        'The watcher can raise several events for one write: the second starts no second run
        Dim changed As New FileSystemEventArgs(WatcherChangeTypes.Changed, d, "hub.log")
        For i As Integer = 1 To 3
            C(f, "FileSystemWatcher1_Changed", G(f, "FileSystemWatcher1"), changed)
            Dim first As Object = G(f, "ProcTrd")
            C(f, "FileSystemWatcher1_Changed", G(f, "FileSystemWatcher1"), changed)
            ' The same ProcTrd object after the second call means the second event started no new
            ' thread.
            Check(G(f, "ProcTrd") Is first, "one run for two events, try " & i)
            WaitRun(f)
        Next
        Pump(1500) 'a change seen during a run is taken by the timer
        ' Waits for the timer's run so the test ends with no run in progress.
        WaitRun(f)
    End Sub
End Module
