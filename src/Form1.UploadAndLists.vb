Imports System.IO
Imports System.Threading
Imports System.Runtime.Serialization.Formatters.Binary
Partial Public Class Form1
    Inherits System.Windows.Forms.Form
#Region "Dims"
    Dim Loading As Boolean = True '!< True when progs are starts and check is changing
    Dim ConfSets As New Hashtable '!< Hashtable holding the configurationsets
    Dim FTPserver As String '!< The server of the ftp like: ftp.example.com
    Dim FTPUser As String '!< Username for the ftp
    Dim FTPPass As String '!< Password for the ftp
    Dim FTPpath As String '!< Path on the FTP where to upload: /public_html/Stats
    ''' <summary>
    ''' Minutes between automatic generations, 0 to 255 because of the Byte type.
    ''' </summary>
    Dim GenerationInterval As Byte '!< The interval in which if LogUpdate isnt set the text is generated
    Dim Forbidden As Hashtable '!< List of forbidden words
    Dim lastupdate As Date '!< the last update in dateformat
#End Region

    Friend WithEvents AxInet1 As AxInetCtlsObjects.AxInet

    ''' <summary>
    ''' Saves the config of the whole thing! So the config will be loaded on next start
    ''' </summary>
    Public Sub SaveConfig()
        ' While settings are being loaded, check changes would otherwise save a half-loaded state
        ' back to disk.
        If Loading = True Then Exit Sub
        Dim myNewHashtable As New Hashtable
        Dim key1 As Object
        Try
            myNewHashtable.Add("GenerationInterval", GenerationInterval)
            myNewHashtable.Add("AutoGen", AutoGen)
            myNewHashtable.Add("OnChange", OnChange)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Error saveing config", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End Try

        Try
            ' FileMode.CreateNew throws if the file exists, so the old file must be deleted first.
            If IO.File.Exists(Application.StartupPath & "\conf.dat") Then
                IO.File.Delete(Application.StartupPath & "\conf.dat")
            End If
            Dim stream As FileStream = New FileStream(Application.StartupPath & "\conf.dat", FileMode.CreateNew)

            Dim bformatter As BinaryFormatter = New BinaryFormatter
            bformatter.Serialize(stream, myNewHashtable)

            stream.Close()
        Catch ex As Exception
            MessageBox.Show("Could not save conf.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

        ' Every set is cleared first and then the checked ones are set again. Reversing the two
        ' loops would leave every set False.
        For Each key1 In ListBox1.Items
            ConfSets.Item(key1) = False
        Next
        For Each key1 In ListBox1.CheckedItems
            ConfSets.Item(key1) = True
        Next

        Try
            If IO.File.Exists(Application.StartupPath & "\confset.dat") Then
                IO.File.Delete(Application.StartupPath & "\confset.dat")
            End If
            Dim stream1 As FileStream = New FileStream(Application.StartupPath & "\confset.dat", FileMode.CreateNew)

            Dim bformatter1 As BinaryFormatter = New BinaryFormatter
            bformatter1.Serialize(stream1, ConfSets)

            stream1.Close()
        Catch ex As Exception
            MessageBox.Show("Could not save confset.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try

    End Sub
#Region "Custom Timer, not the need for forms' timer"
    ''' <summary>
    ''' Timer tick, starts the generation thread when an update is due
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        ' With LogUpdate off, generation waits for AutoGen, a full GenerationInterval in minutes
        ' since the last run, and no processing already under way. With LogUpdate on, only
        ' OnChange decides.
        If LogUpdate = False Then
            If AutoGen = False Then Exit Sub
            If DateDiff(DateInterval.Minute, lastupdate, Now) < GenerationInterval Then Exit Sub
            If AmProc = True Then Exit Sub
        Else
            If OnChange = False Then Exit Sub
        End If
        ' The time is stamped before the thread starts, so a failed start still waits a full
        ' interval before the next attempt.
        lastupdate = Now
        Try
            ProcTrd = New Thread(New ThreadStart(AddressOf ProcessFile))
            ProcTrd.Priority = ThreadPriority.Lowest
            ' A foreground thread keeps the process alive until generation finishes, even after
            ' the form closes.
            ProcTrd.IsBackground = False
            ProcTrd.Start()
        Catch ex As Exception
            DebugText("Error starting thread: " & ex.Message)
        End Try
    End Sub
#End Region
    ''' <summary>
    ''' Uploads the generated html file to the specified ftp server :D
    ''' </summary>
    Private Sub UploadFTP()
        'Add a reference to the Microsoft Internet Control
        Try
            'Set protocol to FTP
            AxInet1.Protocol = InetCtlsObjects.ProtocolConstants.icFTP
            ' "ftp.example.com:60" gives host "ftp.example.com" and port 60. A non-numeric port or
            ' one above 32767 makes CShort throw, and that lands in the Catch below with its
            ' generic message.
            If InStr(FTPserver, ":") > 0 Then
                'Locate any optional port (Ie. ftp.server.com:60) 
                AxInet1.RemoteHost = BeforeFirst(FTPserver, ":")
                AxInet1.RemotePort = CShort(AfterFirst(FTPserver, ":"))
            Else
                'Use default ftp port #21 
                AxInet1.RemoteHost = FTPserver
                AxInet1.RemotePort = 21
            End If

            'Supply UserName and Password 
            AxInet1.UserName = FTPUser
            AxInet1.Password = FTPPass
            'Wait for connections to be made        
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            DebugText("Connecting FTP server..")
            ' A non-zero ResponseCode is treated as an error.
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            End If

            ' In VB, a Nothing string also compares equal to "", so this test alone already skips
            ' both an empty and an unset path.
            If FTPpath <> "" Then
                If FTPpath <> Nothing Then
                    'CD (change directory) (optional)
                    DebugText("CD " & FTPpath)
                    AxInet1.Execute("", "CD " & FTPpath, "", "")
                    While AxInet1.StillExecuting
                        Application.DoEvents()
                    End While
                    ' A failed CD aborts the whole upload, so files are never put into the wrong
                    ' directory.
                    If AxInet1.ResponseCode Then
                        DebugText("Aborting FTP upload: " & AxInet1.ResponseInfo)
                        GoTo Aborted
                    Else
                        'AxInet1.ResponseCode = 0 (success)          
                        DebugText("250 OK. Current directory is " & FTPpath)
                    End If
                End If
            End If

            'Optional: Delete existing file
            DebugText("DELETE " & HTMLfileName)
            AxInet1.Execute("", "DELETE " & HTMLfileName, "", "")
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            ' A failed DELETE is only logged and the PUT still follows, so a file missing on the
            ' server does not stop the upload.
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success) 
                DebugText("250 Deleted " & HTMLfileName)
            End If
            'Put command - full local path Plus Filename          
            DebugText("PUT " & Application.StartupPath & "\" & HTMLfileName & " " & HTMLfileName)
            ' The local path is quoted so that spaces in the startup path survive the command.
            AxInet1.Execute("", "PUT " & Chr(34) & Application.StartupPath & "\" & HTMLfileName & Chr(34) & " " & HTMLfileName, "", "")
            'Wait for File to Transfer             
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success)
                DebugText("226 File successfully transferred")
            End If

            DebugText("DELETE blue-v.png")
            AxInet1.Execute("", "DELETE blue-v.png", "", "")
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success) 
                DebugText("250 Deleted blue-v.png")
            End If
            'Put command - full local path Plus Filename          
            DebugText("PUT " & Application.StartupPath & "\blue-v.png" & " blue-v.png")
            AxInet1.Execute("", "PUT " & Chr(34) & Application.StartupPath & "\blue-v.png" & Chr(34) & " blue-v.png", "", "")
            'Wait for File to Transfer             
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success)
                DebugText("226 File successfully transferred")
            End If

            DebugText("DELETE green-v.png")
            AxInet1.Execute("", "DELETE green-v.png", "", "")
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success) 
                DebugText("250 Deleted green-v.png")
            End If
            'Put command - full local path Plus Filename          
            DebugText("PUT " & Application.StartupPath & "\green-v.png" & " green-v.png")
            AxInet1.Execute("", "PUT " & Chr(34) & Application.StartupPath & "\green-v.png" & Chr(34) & " green-v.png", "", "")
            'Wait for File to Transfer             
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success)
                DebugText("226 File successfully transferred")
            End If

            DebugText("DELETE red-v.png")
            AxInet1.Execute("", "DELETE red-v.png", "", "")
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success) 
                DebugText("250 Deleted red-v.png")
            End If
            'Put command - full local path Plus Filename          
            DebugText("PUT " & Application.StartupPath & "\red-v.png" & " red-v.png")
            AxInet1.Execute("", "PUT " & Chr(34) & Application.StartupPath & "\red-v.png" & Chr(34) & " red-v.png", "", "")
            'Wait for File to Transfer             
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success)
                DebugText("226 File successfully transferred")
            End If

            DebugText("DELETE yellow-v.png")
            AxInet1.Execute("", "DELETE yellow-v.png", "", "")
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success) 
                DebugText("250 Deleted yellow-v.png")
            End If
            'Put command - full local path Plus Filename          
            DebugText("PUT " & Application.StartupPath & "\yellow-v.png" & " yellow-v.png")
            AxInet1.Execute("", "PUT " & Chr(34) & Application.StartupPath & "\yellow-v.png" & Chr(34) & " yellow-v.png", "", "")
            'Wait for File to Transfer             
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success)
                DebugText("226 File successfully transferred")
            End If


            DebugText("DELETE favicon.ico")
            AxInet1.Execute("", "DELETE favicon.ico", "", "")
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success) 
                DebugText("250 Deleted favicon.ico")
            End If
            'Put command - full local path Plus Filename          
            DebugText("PUT " & Application.StartupPath & "\GRAPH08.ICO favicon.ico")
            ' The local icon is uploaded under the remote name favicon.ico.
            AxInet1.Execute("", "PUT " & Chr(34) & Application.StartupPath & "\GRAPH08.ICO" & Chr(34) & " favicon.ico", "", "")
            'Wait for File to Transfer             
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While
            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
            Else
                'AxInet1.ResponseCode = 0 (success)
                DebugText("226 File successfully transferred")
            End If

            'Close FTP connection         
            DebugText("CLOSE")
            AxInet1.Execute("", "CLOSE", "", "")
            While AxInet1.StillExecuting
                Application.DoEvents()
            End While

            If AxInet1.ResponseCode Then
                DebugText(AxInet1.ResponseInfo)
                GoTo Aborted
            Else
                DebugText("221 Goodbye.")
            End If

        Catch Ex As Exception
            DebugText("Aborting FTP upload: Wrong address/port/username/password. Or Time-out/Unknown error")
        End Try
' Every path ends here: success, abort and caught exceptions. Cancel drops any request still
' pending on the control.
Aborted:
        AxInet1.Cancel()
        DebugText("Done: FTP Upload")
    End Sub
    ''' <summary>
    ''' Debugs the text into the serverwindow
    ''' </summary>
    ''' <param name="sData">The data to write</param>
    Sub DebugText(ByVal sData As String)
        ' Errors writing to the log window are ignored, so logging can never interrupt the caller.
        On Error Resume Next
        ' Under Mono, scrolling the log window from the generation thread can hang for good, so
        ' the line is written on the window's own thread.
        If LogWindow.InvokeRequired Then
            LogWindow.Invoke(New Action(Of String)(AddressOf DebugText), sData)
            Exit Sub
        End If
        LogWindow.Text = LogWindow.Text & sData & vbCrLf
        ' Moves the caret to the end so the newest line stays in view.
        LogWindow.Select(Len(LogWindow.Text), 1)
        LogWindow.ScrollToCaret()
    End Sub
    ''' <summary>
    ''' Removes the specified nick from the bannedlist :D
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        If CurrentSet = Nothing Then Exit Sub
        DebugText("Note add/remove of alias/ban/forbidden word will require a cleaning of the tables!")
        Dim Nick As String
        Nick = InputBox("Nick to unban:", "Unban nick!", "HubSecurity")
        ' Banned keys are kept upper-case, so unbanning is case-insensitive. Cancelling the
        ' InputBox returns "", which skips everything below.
        Nick = Nick.ToUpper
        If Not Nick = "" Then
            If Banned.ContainsKey(Nick) Then
                Banned.Remove(Nick)
            Else
                MessageBox.Show("The nick could not be found in banlist", "Could not unban!", MessageBoxButtons.OK)
                Exit Sub
            End If
            ' The set is saved before the tables are cleaned, so the change is on disk whatever
            ' the cleaning does.
            SaveConfigSet(CurrentSet)
            CleanTables(CurrentSet)
        End If
    End Sub
    ''' <summary>
    ''' Processes the text from a nick to possible URL :D
    ''' </summary>
    ''' <param name="sData">The data from the user</param>
    ''' <param name="nick">the nick who has typed it</param>
    Sub IsUlr(ByVal sData As String, ByVal nick As String)
        Dim words() As String
        Dim i As Integer
        words = sData.Split(" ")
        For i = 0 To words.Length - 1
            If Strings.Left(words(i).ToUpper, 7) = "HTTP://" OrElse Strings.Left(words(i).ToUpper, 4) = "WWW." Then
                If Strings.Left(words(i).ToUpper, 7) <> "HTTP://" Then
                    words(i) = "http://" & words(i)
                End If
                If Not words(i).ToUpper = "HTTP://" Then
                    'Lets fix the url
                    If Strings.Right(words(i), 1) = "/" Then
                        words(i) = Strings.Left(words(i), words(i).Length - 1)
                    End If
                    If Not CheckForbiddenWord(words(i)) Then
                        ' All three URL tables use the upper-cased URL as key, so counting is
                        ' case-insensitive. UlrNick and OrgUlr are overwritten on every use, so
                        ' they hold the latest nick and the latest spelling. The nick is stored as
                        ' given, without alias lookup.
                        If UlrNick.ContainsKey(words(i).ToUpper) Then
                            UlrNick.Item(words(i).ToUpper) = nick
                        Else
                            UlrNick.Add(words(i).ToUpper, nick)
                        End If
                        If UlrUses.ContainsKey(words(i).ToUpper) Then
                            UlrUses.Item(words(i).ToUpper) += 1
                        Else
                            UlrUses.Add(words(i).ToUpper, 1)
                        End If
                        If OrgUlr.ContainsKey(words(i).ToUpper) Then
                            OrgUlr.Item(words(i).ToUpper) = words(i)
                        Else
                            OrgUlr.Add(words(i).ToUpper, words(i))
                        End If
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Processes what action the nick has done.
    ''' </summary>
    ''' <param name="nick">The nick with the action</param>
    ''' <param name="sData">The text of the action</param>
    Sub DoAction(ByVal nick As String, ByVal sData As String)
        ' The alias is resolved first so that all counts below are merged under the real nick. The
        ' lookup is case-sensitive, because aliases are stored exactly as typed.
        If Aliases.ContainsKey(nick) Then
            nick = Aliases.Item(nick)
        End If
        ' Keywords are matched as substrings of the upper-cased text, so "KICK" also matches
        ' "KICKS". One action can count as a slap and as a touch at the same time, and every
        ' action is always counted under Actions as well.
        If InStr(sData.ToUpper, "SLAPS") > 0 OrElse InStr(sData.ToUpper, "BRUTALLY") > 0 OrElse _
            InStr(sData.ToUpper, "MURDER") > 0 OrElse InStr(sData.ToUpper, "SPANK") > 0 OrElse _
            InStr(sData.ToUpper, "KICK") > 0 OrElse InStr(sData.ToUpper, "SHOOT") > 0 OrElse _
            InStr(sData.ToUpper, "PRODS") > 0 OrElse InStr(sData.ToUpper, "BITCHSLAP") > 0 OrElse _
            InStr(sData.ToUpper, "POKES") > 0 OrElse InStr(sData.ToUpper, "BUTCHER") > 0 OrElse _
            InStr(sData.ToUpper, "KNIFE") > 0 OrElse InStr(sData.ToUpper, "THROWS") > 0 Then
            If Not Slaps.ContainsKey(nick) Then
                ' Only the latest slap text per nick is kept; SlapsCount holds the total.
                Slaps.Add(nick, sData)
            Else
                Slaps.Item(nick) = sData
            End If
            If Not SlapsCount.ContainsKey(nick) Then
                SlapsCount.Add(nick, 1)
            Else
                SlapsCount.Item(nick) += 1
            End If
        End If
        If InStr(sData.ToUpper, "TOUCHES") > 0 Then
            If Not Fetish.ContainsKey(nick) Then
                Fetish.Add(nick, sData)
            Else
                Fetish.Item(nick) = sData
            End If
            If Not FetishCount.ContainsKey(nick) Then
                FetishCount.Add(nick, 1)
            Else
                FetishCount.Item(nick) += 1
            End If
        End If
        If Not Actions.ContainsKey(nick) Then
            Actions.Add(nick, sData)
        Else
            Actions.Item(nick) = sData
        End If
        If Not ActionsCount.ContainsKey(nick) Then
            ActionsCount.Add(nick, 1)
        Else
            ActionsCount.Item(nick) += 1
        End If
    End Sub

    ''' <summary>
    ''' Displays the banlist :D
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        If CurrentSet = Nothing Then Exit Sub

        ' Hashtable enumeration order is not defined, so the list is not sorted.
        Dim entry As IDictionaryEnumerator = Banned.GetEnumerator
        LogWindow.Clear()
        DebugText("Ban-list:")
        While entry.MoveNext
            DebugText(entry.Key)
        End While

    End Sub
    ''' <summary>
    ''' Shows the tray icon and hides the taskbar button while the window is minimized
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Form1_Resize(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Resize
        ' While minimized, the form is reachable only through the tray icon.
        If Me.WindowState = FormWindowState.Minimized Then
            NotifyIcon1.Visible = True
            Me.ShowInTaskbar = False
        Else
            NotifyIcon1.Visible = False
            Me.ShowInTaskbar = True
        End If
    End Sub
    ''' <summary>
    ''' Makes the window normal again
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub NotifyIcon1_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles NotifyIcon1.Click
        ' Restoring fires Resize, which hides the tray icon again.
        ' Under Mono the window that ShowInTaskbar makes anew reads as Normal while hidden, so
        ' Activate shows it.
        Me.Activate()
        Me.WindowState = FormWindowState.Normal
        Me.SetDesktopLocation(10, 10)
    End Sub
    ''' <summary>
    ''' Adds an alias to the list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        If CurrentSet = Nothing Then Exit Sub
        DebugText("Note add/remove of alias/ban/forbidden word will require a cleaning of the tables!")
        Dim alias1 As String
        Dim realnick As String
        alias1 = InputBox("Alias: ", "Alias for a nick", "[DK]Obsalio")
        realnick = InputBox("Real nick: ", "Alias for a nick", "obsalio")
        If Not realnick = "" AndAlso Not alias1 = "" Then
            ' The alias key keeps the case it was typed with, and DoAction matches it exactly.
            If Not Aliases.ContainsKey(alias1) Then
                Aliases.Add(alias1, realnick)
            Else
                MessageBox.Show("The alias is already in list", "Could not add alias!", MessageBoxButtons.OK)
                Exit Sub
            End If
            SaveConfigSet(CurrentSet)
            CleanTables(CurrentSet)
        End If
    End Sub
    ''' <summary>
    ''' Deletes an alias from the list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        If CurrentSet = Nothing Then Exit Sub
        DebugText("Note add/remove of alias/ban/forbidden word will require a cleaning of the tables!")
        Dim Nick As String
        Nick = InputBox("Alias to delete:", "Delete alias", "[DK]Obsalio")
        If Not Nick = "" Then
            If Aliases.ContainsKey(Nick) Then
                Aliases.Remove(Nick)
            Else
                MessageBox.Show("The alias could not be found in list", "Could not delete alias!", MessageBoxButtons.OK)
                Exit Sub
            End If
            SaveConfigSet(CurrentSet)
            CleanTables(CurrentSet)
        End If
    End Sub
    ''' <summary>
    ''' Displays the aliaslist :D
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        If CurrentSet = Nothing Then Exit Sub

        Dim entry As IDictionaryEnumerator = Aliases.GetEnumerator
        LogWindow.Clear()
        DebugText("Alias-list:")
        While entry.MoveNext
            DebugText(entry.Key & " is a alias for: " & entry.Value)
        End While

    End Sub
    ''' <summary>
    ''' Adds a word to the forbidden list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        If CurrentSet = Nothing Then Exit Sub
        DebugText("Note add/remove of alias/ban/forbidden word will require a cleaning of the tables!")

        Dim Word As String
        Word = InputBox("Forbidden word: ", "Forbidden Word", "dick")
        ' Stored upper-case; the value 1 is never read, only the key matters.
        Word = Word.ToUpper
        If Not Word = "" Then
            If Not Forbidden.ContainsKey(Word) Then
                Forbidden.Add(Word, 1)
            Else
                MessageBox.Show("The forbidden word is already in list", "Could not add forbidden word!", MessageBoxButtons.OK)
                Exit Sub
            End If
            SaveConfigSet(CurrentSet)
            CleanTables(CurrentSet)
        End If
    End Sub
    ''' <summary>
    ''' Validates if a word is forbidden or not :D
    ''' </summary>
    ''' <param name="sData">The word to validate</param>
    ''' <returns>True if the word is forbidden</returns>
    Function CheckForbiddenWord(ByVal sData As String) As Boolean
        Dim entry As IDictionaryEnumerator = Forbidden.GetEnumerator
        While entry.MoveNext
            ' Substring match: any forbidden word inside a URL drops the whole URL from the
            ' statistics. An empty Forbidden table returns False.
            If (InStr(sData.ToUpper, CType(entry.Key, String).ToUpper) > 0) Then
                Return True
            End If
        End While
        Return False
    End Function
    ''' <summary>
    ''' Deletes a word from the forbidden list
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click
        If CurrentSet = Nothing Then Exit Sub
        DebugText("Note add/remove of alias/ban/forbidden word will require a cleaning of the tables!")

        Dim Word As String
        Word = InputBox("Forbidden word to delete:", "Delete forbidden word", "dick")
        If Not Word = "" Then
            If Forbidden.ContainsKey(Word.ToUpper) Then
                Forbidden.Remove(Word.ToUpper)
            Else
                MessageBox.Show("The forbidden word could not be found in list", "Could not delete forbidden word!", MessageBoxButtons.OK)
                Exit Sub
            End If
            SaveConfigSet(CurrentSet)
            CleanTables(CurrentSet)
        End If
    End Sub
    ''' <summary>
    ''' Displays the forbidden list :D
    ''' </summary>
    ''' <param name="sender"></param>
    ''' <param name="e"></param>
    Private Sub Button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button11.Click
        If CurrentSet = Nothing Then Exit Sub

        Dim entry As IDictionaryEnumerator = Forbidden.GetEnumerator
        LogWindow.Clear()
        Dim templist As String = ""
        DebugText("Forbidden-Word-list:")
        While entry.MoveNext
            templist = templist & entry.Key & ", "
        End While
        ' The Count check keeps Substring from getting a negative length when the list is empty.
        ' The last ", " is cut off.
        If Forbidden.Count > 0 Then DebugText(templist.Substring(0, templist.Length - 2))
    End Sub
    ''' <summary>
    ''' Filters a string for forbidden words
    ''' </summary>
    ''' <param name="sData">String to filter</param>
    ''' <returns>the filtered string</returns>
    Function StripForbiddenWords(ByVal sData As String) As String
        Dim words() As String
        Dim entry As IDictionaryEnumerator = Forbidden.GetEnumerator
        Dim i As Integer
        StripForbiddenWords = ""
        words = sData.Split(" ")
        For i = 0 To words.Length - 1
            ' The enumerator is shared across all words, so the Reset below is what lets every
            ' word be checked; without it only the first word would ever be compared against the
            ' list.
            While entry.MoveNext
                ' This is a whole-word match, unlike CheckForbiddenWord, which matches substrings.
                ' A word with punctuation attached, such as "word," does not match "WORD".
                If words(i).ToUpper = (CType(entry.Key, String).ToUpper) Then
                    words(i) = "*CENSORED*"
                End If
            End While
            ' The length check runs after censoring, so a censored word is never replaced by this
            ' message.
            If words(i).Length > 40 Then
                words(i) = "*Word was to long*"
            End If
            entry.Reset()
        Next
        For i = 0 To words.Length - 1
            StripForbiddenWords = StripForbiddenWords + words(i) & " "
        Next
        ' Drops the single trailing space added by the join. An empty input splits into one empty
        ' word, so the result is " " trimmed to "", and Length - 1 never goes negative.
        StripForbiddenWords = StripForbiddenWords.Substring(0, StripForbiddenWords.Length - 1)
        ' The cap applies before the suffix is added, so the result can be up to 275 characters:
        ' 255 kept plus 20 for " *Cut due to length*".
        If StripForbiddenWords.Length > 255 Then
            StripForbiddenWords = StripForbiddenWords.Substring(0, 255) & " *Cut due to length*"
        End If
    End Function

End Class
