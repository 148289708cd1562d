Imports System.Reflection
Imports System.Runtime.Serialization.Formatters.Binary
Imports BlueSTATS2._0.NET_GUI

' Opens the program's form in this process and reaches its members as the program does
Module Harness
    ''' <summary>
    ''' This is the program's startup folder. Reset clears it, and conf.dat, confset.dat and the set
    ''' folders live here.
    ''' </summary>
    Public ReadOnly Dir As String = Application.StartupPath
    Public Seen As New List(Of String) 'texts of the dialogs that were answered
    Public Replies As New Queue(Of String) 'what the next InputBoxes are answered
    ''' <summary>
    ''' This WinForms timer ticks on the UI thread, so it fires only while messages are pumped. That
    ''' happens in Pump, or inside a dialog's own modal loop while a handler is blocked on it.
    ''' </summary>
    Dim WithEvents Answerer As New Timer With {.Interval = 100, .Enabled = True}
    ''' <summary>
    ''' NonPublic is included so that the form's private fields and event handlers can be reached by
    ''' name.
    ''' </summary>
    Const Flags As BindingFlags = BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' A field is looked up first, then a property. If neither exists, GetProperty returns Nothing
    ''' and the call throws. The Object result is used late-bound by the tests.
    ''' </summary>
    Function G(ByVal o As Object, ByVal name As String) As Object
        Dim f As FieldInfo = o.GetType().GetField(name, Flags)
        If f IsNot Nothing Then Return f.GetValue(o)
        Return o.GetType().GetProperty(name, Flags).GetValue(o, Nothing)
    End Function

    ''' <summary>
    ''' This sets fields only; a property name makes GetField return Nothing and the call fail.
    ''' </summary>
    Sub S(ByVal o As Object, ByVal name As String, ByVal value As Object)
        o.GetType().GetField(name, Flags).SetValue(o, value)
    End Sub

    ''' <summary>
    ''' The method is found by name alone, so an overloaded name raises AmbiguousMatchException from
    ''' GetMethod.
    ''' </summary>
    Function C(ByVal o As Object, ByVal name As String, ByVal ParamArray args() As Object) As Object
        Return o.GetType().GetMethod(name, Flags).Invoke(o, args)
    End Function

    'A Module2 function of the program
    Function M(ByVal name As String, ByVal ParamArray args() As Object) As Object
        ' Module members are Shared, so the Invoke target is Nothing.
        Return GetType(Form1).Assembly.GetType("BlueSTATS2._0.NET_GUI.Module2").GetMethod(name, Flags).Invoke(Nothing, args)
    End Function

    Sub Click(ByVal f As Form, ByVal handler As String)
        ' The handler is called directly, with the form as sender. Pumping afterwards lets the
        ' form's queued work and the answer timer run.
        C(f, handler, f, EventArgs.Empty)
        Pump(200)
    End Sub

    Sub Pump(ByVal ms As Integer)
        ' Sleeping between DoEvents calls keeps the wait from spinning one CPU, while still
        ' handling messages about every 10 ms.
        Dim t As Date = Now.AddMilliseconds(ms)
        Do While Now < t
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Loop
    End Sub

    'No sets, no settings: conf.dat and confset.dat are there, so no first-start message boxes
    Sub Reset()
        For Each d As String In Directory.GetDirectories(Dir)
            ' The layout folder is kept and every other folder, such as a set's data, is removed.
            If Path.GetFileName(d) <> "layout" Then Directory.Delete(d, True)
        Next
        Save("conf.dat", New Hashtable)
        Save("confset.dat", New Hashtable)
        Seen.Clear()
    End Sub

    Sub Save(ByVal name As String, ByVal table As Object)
        Using fs As New FileStream(Path.Combine(Dir, name), FileMode.Create)
            ' A VB statement cannot begin with New, so Call is needed to use the new formatter in
            ' one line.
            Call New BinaryFormatter().Serialize(fs, table)
        End Using
    End Sub

    Function Load(ByVal name As String) As Object
        Using fs As New FileStream(Path.Combine(Dir, name), FileMode.Open)
            ' Returning inside Using still disposes the stream, so the file is not left open.
            Return New BinaryFormatter().Deserialize(fs)
        End Using
    End Function

    Function Open() As Form
        Dim f As New Form1
        ' Show, followed by pumping, lets the form's Load and first-paint work finish before the
        ' test touches it.
        f.Show()
        Pump(300)
        Return f
    End Function

    Sub Close(ByVal f As Form)
        ' The watcher is switched off first so that it raises no events into a form that is being
        ' disposed.
        G(f, "FileSystemWatcher1").EnableRaisingEvents = False
        f.Close()
        f.Dispose()
        Pump(100)
    End Sub

    'Button17 with a name, as a user makes a set
    Sub NewSet(ByVal f As Form, ByVal name As String)
        ' The name must be queued before the click, because the InputBox opens inside the handler
        ' and the timer dequeues the answer then.
        Replies.Enqueue(name)
        Click(f, "Button17_Click")
    End Sub

    Sub SelectSet(ByVal f As Form, ByVal name As String)
        Dim list As CheckedListBox = G(f, "ListBox1")
        ' Changing SelectedIndex raises the selection event that loads the set into the text
        ' boxes. A name that is not in the list gives -1 and clears the selection.
        list.SelectedIndex = list.Items.IndexOf(name)
        Pump(100)
    End Sub

    'A set that reads log, with every page section on and the page saved to folder
    Sub SetUp(ByVal f As Form, ByVal name As String, ByVal log As String, ByVal folder As String)
        NewSet(f, name)
        SelectSet(f, name)
        G(f, "TextBox5").Text = log
        G(f, "TextBox9").Text = folder
        For Each cb As String In New String() {"CheckBox3", "CheckBox4", "CheckBox5", "CheckBox6", "CheckBox7", "CheckBox8", "CheckBox10"}
            G(f, cb).Checked = True
        Next
        Dim list As CheckedListBox = G(f, "ListBox1")
        ' The checked state, not the selection, marks a set for generation. With none checked, Run
        ' reports "No ConfigSet is checked for generation!".
        list.SetItemChecked(list.Items.IndexOf(name), True)
        Pump(200)
    End Sub

    'Generate (Button1), waiting for the run's thread to end; returns the log window
    Function Run(ByVal f As Form) As String
        Click(f, "Button1_Click")
        WaitRun(f)
        Return G(f, "LogWindow").Text
    End Function

    Sub WaitRun(ByVal f As Form)
        Dim t As Date = Now.AddSeconds(60)
        ' The wait ends when the busy flag is False and the worker thread has ended, or after 60
        ' s. After that the log is returned as it stands.
        Do While Now < t AndAlso (G(f, "AmProc") OrElse CType(G(f, "ProcTrd"), Threading.Thread).IsAlive)
            Pump(50)
        Loop
    End Sub

    Function Page(ByVal folder As String) As String
        Return File.ReadAllText(Path.Combine(folder, "stats.html"))
    End Function

    Function TempDir() As String
        ' Eight hex digits of a GUID give each test its own folder under the temp path.
        Dim d As String = Path.Combine(Path.GetTempPath(), "bst" & Guid.NewGuid.ToString("N").Substring(0, 8))
        Directory.CreateDirectory(d)
        Return d
    End Function

    'Answers the program's InputBoxes and message boxes while they are open
    Private Sub Answerer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles Answerer.Tick
        For Each d As Form In Application.OpenForms
            ' Form1 and hidden forms are skipped. One dialog is answered per tick because of Exit
            ' For, so stacked dialogs take several ticks.
            If TypeOf d Is Form1 OrElse Not d.Visible Then Continue For
            Dim box As TextBox = Nothing
            Dim ok As Button = Nothing
            Dim text As String = d.Text
            For Each c As Control In d.Controls
                If TypeOf c Is TextBox Then box = c
                ' The first button found is taken as the one that accepts the dialog.
                If TypeOf c Is Button AndAlso ok Is Nothing Then ok = c
                If TypeOf c Is Label Then text &= " " & c.Text
            Next
            ' The dialog's string fields are added so that a message not held in any Label still
            ' reaches Seen.
            For Each fi As FieldInfo In d.GetType().GetFields(Flags)
                If fi.FieldType Is GetType(String) Then text &= " " & fi.GetValue(d)
            Next
            Seen.Add(text)
            ' An empty answer is typed when no reply was queued.
            If box IsNot Nothing Then box.Text = If(Replies.Count > 0, Replies.Dequeue(), "")
            ' A dialog without buttons is closed instead.
            If ok IsNot Nothing Then ok.PerformClick() Else d.Close()
            Exit For
        Next
    End Sub
End Module

''' <summary>
''' The trailing empty element makes the joined log end with LF, so lines appended later start on
''' their own line. Four of the 18 lines are "*" actions.
''' </summary>
Module Data
    'Nine nicks; HubBot and ali are for the ban and alias tests
    Public ReadOnly ChatLog As String = Join(New String() {
        "[2026-12-01 09:05] <alice> hello everybody :)",
        "[2026-12-01 09:06] <bob> hi alice, see http://example.com/page",
        "[2026-12-01 09:07] <carol> WHAT IS GOING ON",
        "[2026-12-01 09:08] <dave> is this the stats channel?",
        "[2026-12-01 09:09] * alice slaps bob with a large trout",
        "[2026-12-01 10:10] <erin> morning all :(",
        "[2026-12-01 10:11] <frank> www.example.org is nice",
        "[2026-12-01 10:12] <grace> hello hello hello",
        "[2026-12-01 10:13] * bob touches carol",
        "[2026-12-01 10:14] <alice> what a darn day",
        "[2026-12-01 14:15] <bob> http://example.com/page again",
        "[2026-12-01 14:16] <carol> why?",
        "[2026-12-01 14:17] <HubBot> automated message",
        "[2026-12-02 18:18] <ali> i am alice too",
        "[2026-12-02 18:19] * carol kicks dave",
        "[2026-12-02 18:20] <dave> ouch darn :(",
        "[2026-12-02 22:21] <erin> LOUD NOISES",
        "[2026-12-02 22:22] * dave touches erin", ""}, vbLf)
End Module

Module Sets
    'A form with set W checked, reading text from a log in a new folder and publishing to pub
    Function Ready(ByVal text As String, ByRef pub As String) As Form
        ' Each call uses a new temp folder, so log copies and published pages never mix between
        ' tests. The set is always named "W", which puts its tables under Dir\W\data.
        Dim d As String = TempDir()
        pub = Path.Combine(d, "pub")
        Directory.CreateDirectory(pub)
        File.WriteAllText(Path.Combine(d, "hub.log"), text)
        Dim f As Form = Open()
        SetUp(f, "W", Path.Combine(d, "hub.log"), pub)
        Return f
    End Function
End Module
