Imports BlueSTATS2._0.NET_GUI

'Start, new sets and the tray
Module StartTests
    Public Sub FormStartsAndFillsSetList()
        Dim sets As New Hashtable
        sets("ONE") = True
        sets("TWO") = False
        ' confset.dat maps each set name to its checked flag. It is written before the form opens
        ' so the form reads it at start.
        Save("confset.dat", sets)
        Dim f As Form = Open()
        Dim list As CheckedListBox = G(f, "ListBox1")
        Check(list.Items.Count = 2, "both sets listed")
        Check(list.CheckedItems.Count = 1 AndAlso list.CheckedItems(0) = "ONE", "ONE checked, TWO not")
        Check(G(f, "LogWindow").Text.Contains("Welcome to BlueSTATS!"), "welcome lines")
        'With OnChange the checked set is loaded at start; ONE has no folder and so no banned.dat
        Close(f)
        ' The new conf.dat holds only OnChange, so every other option falls back to the value used
        ' when a key is missing.
        Save("conf.dat", New Hashtable From {{"OnChange", True}})
        f = Open()
        ' The missing banned.dat must produce a message, and start must still reach the welcome
        ' lines.
        Check(Seen.Exists(Function(s) s.Contains("Could not load banned.dat")) AndAlso G(f, "LogWindow").Text.Contains("Welcome to BlueSTATS!"), "starts without banned.dat")
    End Sub

    Public Sub FirstStartSaysWhatIsMissingAndGoesOn()
        ' Deleting both files makes the next start behave like a first start. Each missing file
        ' must give its own message.
        File.Delete(Path.Combine(Dir, "conf.dat"))
        File.Delete(Path.Combine(Dir, "confset.dat"))
        Dim f As Form = Open()
        Check(Seen.Exists(Function(s) s.Contains("Could not load confset.dat")), "confset.dat box")
        Check(Seen.Exists(Function(s) s.Contains("Could not load conf.dat")), "conf.dat box")
        Check(G(f, "LogWindow").Text.Contains("Welcome to BlueSTATS!"), "goes on")
    End Sub

    Public Sub NewSetIsSavedListedAndChecked()
        Dim f As Form = Open()
        ' The name is given in lower case, and the folder and key are expected in upper case.
        NewSet(f, "mainhub")
        Check(File.Exists(Path.Combine(Dir, "MAINHUB", "config.dat")), "set folder and files")
        Check(CType(Load("confset.dat"), Hashtable).ContainsKey("MAINHUB"), "confset.dat holds it")
        Check(G(f, "Label12").Text = "Current ConfigSet: MAINHUB", "listed and selected")
        Check(G(f, "TextBox10").Text = "darkgalaxy.css" AndAlso G(f, "TextBox7").Text = "dchub://localhost:411", "Button17's defaults")
        G(f, "TextBox6").Text = "Main hub"
        G(f, "TextBox7").Text = "dchub://main:411"
        ' Thirteen characters, one more than the twelve allowed.
        NewSet(f, "abcdefghijklm")
        Check(Seen.Exists(Function(s) s.Contains("Max length is 12!")), "13 characters refused")
        ' "MainHub" differs from MAINHUB only in case, so the name check must ignore case.
        NewSet(f, "MainHub")
        Check(Seen.Exists(Function(s) s.Contains("The name already exist")), "taken name refused")
        NewSet(f, "other")
        SelectSet(f, "OTHER")
        ' A new set must get the defaults, not a copy of the current set's edited values.
        Check(G(f, "TextBox6").Text = "hubname", "a new set gets the defaults")
        SelectSet(f, "MAINHUB")
        Check(G(f, "TextBox6").Text = "Main hub" AndAlso G(f, "TextBox7").Text = "dchub://main:411", "and leaves the current set's file alone")
    End Sub

    Public Sub MinimizeGoesToTrayAndIconRestores()
        Dim f As Form = Open()
        f.WindowState = FormWindowState.Minimized
        Pump(300)
        Check(G(f, "NotifyIcon1").Visible AndAlso Not f.ShowInTaskbar, "in the tray")
        ' The click handler is called directly instead of through a real click.
        C(f, "NotifyIcon1_Click", f, EventArgs.Empty)
        Pump(300)
        ' xwininfo reports the X server's map state. "IsViewable" shows the window is really
        ' shown, which is more than WindowState alone proves.
        Dim x As Process = Process.Start(New ProcessStartInfo("xwininfo", "-id " & f.Handle.ToInt64) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Check(f.WindowState = FormWindowState.Normal AndAlso x.StandardOutput.ReadToEnd.Contains("IsViewable"), "restored on the screen")
    End Sub
End Module
