' Reads chat logs line by line and turns them into per-nick statistics for each config set checked
' in ListBox1. ProcessFile drives the run: it locks the form's controls, copies or re-encodes the
' log into temp_log.txt, and parses each "[time] <nick> text" line into the shared hashtables and
' the hourly array. It then calls GenerateHTML and SaveTables, and clears that state before the
' next set. IsNickBanned filters nicks against the Banned table during parsing, the AmProc flag
' stops a second run from starting while one is in progress, and in fast mode OldlineCount lets a
' run skip lines it has already counted.
Imports System.Text
Imports System.Threading
Imports System.IO

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Shown in the tray and as the form icon while ProcessFile is running.
    ''' </summary>
    Dim ActiveIcon As System.Drawing.Icon
    ''' <summary>
    ''' Put back on the tray and the form once every checked set has been processed.
    ''' </summary>
    Dim PassiveIcon As System.Drawing.Icon
    Friend WithEvents LogWindow As System.Windows.Forms.TextBox
    Friend WithEvents NotifyIcon1 As System.Windows.Forms.NotifyIcon
    Friend WithEvents Button15 As System.Windows.Forms.Button
    Friend WithEvents GroupBox7 As System.Windows.Forms.GroupBox
    Friend WithEvents ListBox1 As System.Windows.Forms.CheckedListBox
    Friend WithEvents GroupBox5 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox4 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox3 As System.Windows.Forms.GroupBox
    Friend WithEvents CheckBox12 As System.Windows.Forms.CheckBox
    Friend WithEvents GroupBox6 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox2 As System.Windows.Forms.GroupBox
    Friend WithEvents GroupBox1 As System.Windows.Forms.GroupBox
    Friend WithEvents Button1 As System.Windows.Forms.Button
    Friend WithEvents GroupBox8 As System.Windows.Forms.GroupBox
    Friend WithEvents TextBox11 As System.Windows.Forms.TextBox
    ''' <summary>
    ''' Name of the config set being processed; it is passed to LoadConfigSet, LoadTables,
    ''' SaveTables and SaveConfigSet.
    ''' </summary>
    Dim CurrentSet As String
    Dim LogUpdate As Boolean
    ''' <summary>
    ''' Set by the parse catch block; while it is set, the page is not generated and the tables are
    ''' not saved for that set.
    ''' </summary>
    Dim Errors As Boolean
    Dim OnChange As Boolean
    Dim HTMLfileName As String
    Dim AutoGen As Boolean
    Dim ProcTrd As Thread
    Dim sFileName As String
    ''' <summary>
    ''' Compared against fixed display names such as "UTF-8 Encoding"; "ANSI Encoding" means the log
    ''' is copied as is, and an unknown name falls back to UTF-8.
    ''' </summary>
    Dim sEncoding As String
    Dim Lay_out As String
    Dim HubName As String
    Dim HubAddress As String
    Dim TimeZone As String
    Dim TopStats As Integer
    Dim LP_Path As String
    Dim UpFtp As Boolean
    Dim SaveLocalHTM As Boolean
    Dim DownloadLink As Boolean
    Dim Stats_Active_Times As Boolean
    Dim Stats_Active_Nick As Boolean
    Dim Stats_Didnt_MakeTop As Boolean
    Dim Stats_Big_No As Boolean
    Dim Stats_Most_Used_Word As Boolean
    Dim Stats_Most_Ulr As Boolean
    Dim ScanMyUlr As Boolean
    Dim ScanMyAlias As Boolean
    Dim AssUlrs As Hashtable '!< Nick to homepage URL, saved as assulr.dat

    ''' <summary>
    ''' One counter per hour of the day, indexed 0 to 23 by the hour parsed from each counted line;
    ''' an hour above 23 throws and fails the set.
    ''' </summary>
    Dim ActiveTimes(23) As Long
    ''' <summary>
    ''' Maps a nick, with its angle brackets already stripped, to the nick its counts are filed
    ''' under.
    ''' </summary>
    Dim Aliases As Hashtable
    ''' <summary>
    ''' Keys are matched by IsNickBanned, either as whole nicks or as patterns with a leading and/or
    ''' trailing "*".
    ''' </summary>
    Dim Banned As Hashtable
    ''' <summary>
    ''' Nickes and the per-nick tables below it are keyed by the nick after alias mapping; they are
    ''' all reset once each config set is done.
    ''' </summary>
    Dim Nickes As New Hashtable
    Dim lastSeen As New Hashtable
    Dim LastQoute As New Hashtable
    Dim WordCount As New Hashtable
    Dim LineCount As New Hashtable
    Dim CharCount As New Hashtable
    Dim Questions As New Hashtable
    Dim Yells As New Hashtable
    Dim HSm As New Hashtable
    Dim SSm As New Hashtable
    Dim AllWords As New Hashtable
    Dim UlrNick As New Hashtable
    Dim UlrUses As New Hashtable
    Dim OrgUlr As New Hashtable
    Dim Actions As New Hashtable
    Dim ActionsCount As New Hashtable
    ''' <summary>
    ''' Counts how many five-line streaks each nick has had, as tracked through lastNick and
    ''' lastNickCount.
    ''' </summary>
    Dim InArow As New Hashtable
    Dim Slaps As New Hashtable
    Dim SlapsCount As New Hashtable
    Dim Fetish As New Hashtable
    Dim FetishCount As New Hashtable

    ''' <summary>
    ''' Nick of the previous counted line; ProcessFile compares it with the current one to detect
    ''' streaks.
    ''' </summary>
    Dim lastNick As String
    Dim lastNickCount As Integer
    Dim StartDay As String
    Dim EndDay As String
    ''' <summary>
    ''' Number of log lines already counted for the current set; in fast mode that many lines are
    ''' skipped, and the new total is stored here before SaveTables runs.
    ''' </summary>
    Dim OldlineCount As Long

    ''' <summary>
    ''' When True, LoadTables restores earlier counts and already counted lines are skipped, so each
    ''' run only adds the new part of the log.
    ''' </summary>
    Dim FastGen As Boolean = True

    ''' <summary>
    ''' Re-entry guard: ProcessFile returns at once while this is True and clears it only after
    ''' every set is done.
    ''' </summary>
    Dim AmProc As Boolean

    ''' <summary>
    ''' The nick is uppercased and stripped of angle brackets before any comparison, so a Banned key
    ''' can only match if it is stored in uppercase. Any exception, including one from a Banned
    ''' table that is Nothing, is swallowed and the nick counts as not banned.
    ''' </summary>
    Public Function IsNickBanned(ByVal Nick As String) As Boolean
        Try
            Nick = Nick.ToUpper
            Nick = Replace(Nick, "<", "")
            Nick = Replace(Nick, ">", "")
            If Banned.ContainsKey(Nick) Then
                Return True
            End If
            ' Tries each key as a pattern once no exact key has matched; the first match wins.
            For Each bKey As String In Banned.Keys
                ' "*X*" bans any nick that contains X anywhere.
                If Strings.Left(bKey, 1) = "*" AndAlso Strings.Right(bKey, 1) = "*" AndAlso InStr(Nick, Replace(bKey, "*", "")) > 0 Then
                    Return True
                End If
                ' A leading "*" compares the end of the nick. For example, key "*BOT" with nick
                ' "<MyBot>" becomes "MYBOT", Right("MYBOT", 3) is "BOT", and the nick is banned.
                If Strings.Left(bKey, 1) = "*" Then
                    If StrComp(Strings.Right(Nick, bKey.Length - 1), Replace(bKey, "*", "")) = 0 Then
                        Return True
                    End If
                ElseIf Strings.Right(bKey, 1) = "*" Then
                    If StrComp(Strings.Left(Nick, bKey.Length - 1), Replace(bKey, "*", "")) = 0 Then
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception

        End Try
        Return False
    End Function


    ''' <summary>
    ''' Processes every checked config set in turn. For each set it loads the config, prepares
    ''' temp_log.txt, parses the lines, builds the page and saves, then resets all shared counters.
    ''' Controls are re-enabled at the end unless OnChange or AutoGen is set.
    ''' </summary>
    Public Sub ProcessFile()
        ' Stops a second call from starting while a run is still processing.
        If AmProc = True Then
            Exit Sub
        End If

        AmProc = True
        LogUpdate = False

        Button1.Enabled = False
        Button15.Enabled = False

        GroupBox2.Enabled = False
        TextBox11.Enabled = False

        GroupBox6.Enabled = False
        GroupBox4.Enabled = False
        GroupBox5.Enabled = False
        GroupBox1.Enabled = False
        GroupBox8.Enabled = False
        GroupBox7.Enabled = False
        CheckBox12.Enabled = False
        GroupBox3.Enabled = False

        NotifyIcon1.Icon = ActiveIcon
        NotifyIcon1.Text = "Stats in progress!"
        Icon = ActiveIcon

        ' The log box is cleared through Invoke so the clear runs on the control's own thread.
        LogWindow.Invoke(New MethodInvoker(AddressOf LogWindow.Clear))

        If ListBox1.CheckedItems.Count = 0 Then
            DebugText(Date.Now() & " No ConfigSet is checked for generation!")
        End If

        ' Every set reuses the same field state, which is why it is all cleared at the end of each
        ' pass.
        For Each ConfigSet As Object In ListBox1.CheckedItems
            CurrentSet = ConfigSet
            Errors = False
            LoadConfigSet(CurrentSet)
            DebugText(Date.Now() & " Generator started... (" & CurrentSet & ")")


            Try
                Dim ivcInFilNum As Short = FreeFile()
                Dim lLineCount As Long = 0

                ' Whatever encoding the source uses, the log is converted into the system default
                ' encoding so that LineInput reads it the same way every time. The temp copy keeps
                ' the original log untouched while it is converted.
                If sEncoding <> "ANSI Encoding" Then
                    Dim tmpInFile As String = Path.GetTempFileName
                    File.Copy(sFileName, tmpInFile, True)

                    Select Case sEncoding
                        Case "ASCII Encoding"
                            ConvertFile(tmpInFile, Application.StartupPath & "\temp_log.txt", Encoding.ASCII, Encoding.Default)
                        Case "UTF-7 Encoding"
                            ConvertFile(tmpInFile, Application.StartupPath & "\temp_log.txt", Encoding.UTF7, Encoding.Default)
                        Case "UTF-8 Encoding"
                            ConvertFile(tmpInFile, Application.StartupPath & "\temp_log.txt", Encoding.UTF8, Encoding.Default)
                        Case "Unicode Encoding"
                            ConvertFile(tmpInFile, Application.StartupPath & "\temp_log.txt", Encoding.Unicode, Encoding.Default)
                        Case "BigEndian Unicode Encoding"
                            ConvertFile(tmpInFile, Application.StartupPath & "\temp_log.txt", Encoding.BigEndianUnicode, Encoding.Default)
                        Case Else
                            ConvertFile(tmpInFile, Application.StartupPath & "\temp_log.txt", Encoding.UTF8, Encoding.Default)
                    End Select

                    File.Delete(tmpInFile)
                Else
                    File.Copy(sFileName, Application.StartupPath & "\temp_log.txt", True)
                End If


                FileOpen(ivcInFilNum, Application.StartupPath & "\temp_log.txt", OpenMode.Input, OpenAccess.Default, OpenShare.Default)

                ' The skipped lines still add to lLineCount, so the total stored afterwards counts
                ' the whole file. If the log now holds fewer than OldlineCount lines, LineInput
                ' reads past the end and throws, and the catch block marks the set as failed.
                If FastGen Then
                    LoadTables(CurrentSet)

                    If OldlineCount > 0 Then
                        For i As Long = 1 To OldlineCount
                            lLineCount = lLineCount + 1
                            LineInput(ivcInFilNum)


                        Next
                    End If
                End If

                If EOF(ivcInFilNum) Then
                    DebugText("Nothing new in log")

                End If

                If Not EOF(ivcInFilNum) Then

                    Dim sLogLineD As String
                    Dim sNick As String
                    Dim sTime As String
                    Dim sSpokenLine As String

                    Do
                        ' Lines are expected to look like "[time] <nick> text"; action lines look
                        ' like "[time] * nick text".
                        sLogLineD = LineInput(ivcInFilNum)

                        sTime = BeforeFirst(sLogLineD, " <")


                        sNick = AfterFirst(sLogLineD, "] ")
                        sNick = BeforeFirst(sNick, " ")

                        sSpokenLine = AfterFirst(sLogLineD, "> ")
                        ' For an action line, the word after "* " becomes the nick and the rest
                        ' becomes the text, and both are passed to DoAction. The nick then has no
                        ' angle brackets, so such lines normally fail the bracket test below and
                        ' add nothing more.
                        If sNick = "*" Then
                            sNick = AfterFirst(sLogLineD, "* ")
                            sSpokenLine = AfterFirst(sNick, " ")
                            sNick = BeforeFirst(sNick, " ")
                            DoAction(sNick, sSpokenLine)
                        End If
                        ' Only lines whose time part holds brackets, a dash and a colon, and whose
                        ' nick is wrapped in angle brackets, are counted.
                        If InStr(sTime, "]") <> 0 AndAlso InStr(sTime, "[") <> 0 AndAlso InStr(sTime, "-") <> 0 AndAlso InStr(sTime, ":") <> 0 Then

                            If InStr(sNick, "<") <> 0 AndAlso InStr(sNick, ">") <> 0 Then

                                If Not IsNickBanned(sNick.ToUpper) Then
                                    If sSpokenLine.Length <> 0 Then

                                        ' Text that begins with "***" is skipped.
                                        If StrComp(Strings.Left(sSpokenLine, 3), "***") <> 0 Then
                                            If StrComp(Strings.Left(sLogLineD, 1), "[") = 0 Then
                                                sTime = Replace(sTime, "[", "")
                                                sTime = Replace(sTime, "]", "")

                                                ' StartDay keeps the first counted time of the run
                                                ' and EndDay the latest; both are cleared after each
                                                ' set.
                                                If StrComp(StartDay, "") = 0 Then
                                                    StartDay = sTime
                                                End If
                                                EndDay = sTime

                                                sNick = Replace(sNick, "<", "")
                                                sNick = Replace(sNick, ">", "")
                                                If Aliases.ContainsKey(sNick) Then
                                                    sNick = Aliases(sNick)
                                                End If

                                                ' A streak is counted each time the same nick speaks
                                                ' a fifth line in a row, and the counter then
                                                ' restarts at 1. For example, 9 lines in a row count
                                                ' 1,2,3,4,5 (streak, reset to 1) then 2,3,4,5
                                                ' (second streak), so InArow gains 2.
                                                If StrComp(sNick, lastNick) = 0 Then
                                                    lastNickCount = lastNickCount + 1

                                                    If lastNickCount >= 5 Then
                                                        If Not InArow.ContainsKey(sNick) Then
                                                            InArow.Add(sNick, 1)
                                                        Else
                                                            InArow(sNick) = InArow(sNick) + 1
                                                        End If
                                                        lastNickCount = 1
                                                    End If
                                                Else
                                                    lastNickCount = 1
                                                End If
                                                lastNick = sNick

                                                ' Takes the hour from the text after the first space
                                                ' of the time, so "14:32" gives 14, and converts it
                                                ' to Byte to index ActiveTimes.
                                                Dim iActiveHour As Byte = BeforeFirst(AfterFirst(sTime, " "), ":")
                                                ActiveTimes(iActiveHour) += 1

                                                Dim iWordsA As Integer = CountMostUsedWord(sNick, sSpokenLine)
                                                Dim iCharsA As Integer = sSpokenLine.Length

                                                Dim bIsQuestion As Boolean = False
                                                If InStr(sSpokenLine, "?") > 0 Then
                                                    bIsQuestion = True
                                                End If

                                                ' A line of more than three characters that is
                                                ' unchanged by uppercasing counts as a yell. For
                                                ' example, "HELLO" counts, but "ok!!" does not,
                                                ' because it becomes "OK!!".
                                                Dim bIsYell As Boolean = False
                                                If sSpokenLine.Length > 3 Then
                                                    If StrComp(UCase(sSpokenLine), sSpokenLine) = 0 Then
                                                        bIsYell = True
                                                    End If
                                                End If

                                                Dim bIsHSm As Boolean
                                                Dim bIsSSm As Boolean

                                                bIsHSm = CountHS(sSpokenLine)
                                                bIsSSm = CountSS(sSpokenLine)

                                                Call IsUlr(sSpokenLine, sNick)



                                                ' On a nick's first line every per-nick table gets
                                                ' its entry here, so the else branch can add to each
                                                ' of them directly.
                                                If Not Nickes.ContainsKey(sNick) Then
                                                    Nickes.Add(sNick, 1)

                                                    ' lastSeen and LastQoute are overwritten on every
                                                    ' line, so they end up holding the nick's latest
                                                    ' time and text.
                                                    lastSeen.Add(sNick, sTime)
                                                    LastQoute.Add(sNick, sSpokenLine)
                                                    WordCount.Add(sNick, iWordsA)
                                                    LineCount.Add(sNick, 1)
                                                    CharCount.Add(sNick, iCharsA)

                                                    If bIsQuestion = True Then
                                                        Questions.Add(sNick, 1)
                                                    Else
                                                        Questions.Add(sNick, 0)
                                                    End If

                                                    If bIsYell = True Then
                                                        Yells.Add(sNick, 1)
                                                    Else
                                                        Yells.Add(sNick, 0)
                                                    End If

                                                    If bIsHSm Then
                                                        HSm.Add(sNick, 1)
                                                    Else
                                                        HSm.Add(sNick, 0)
                                                    End If

                                                    If bIsSSm Then
                                                        SSm.Add(sNick, 1)
                                                    Else
                                                        SSm.Add(sNick, 0)
                                                    End If

                                                Else
                                                    Nickes(sNick) += 1
                                                    lastSeen(sNick) = sTime
                                                    LastQoute(sNick) = sSpokenLine
                                                    WordCount(sNick) += iWordsA
                                                    LineCount(sNick) += 1
                                                    CharCount(sNick) += iCharsA

                                                    If bIsQuestion = True Then
                                                        Questions(sNick) += 1
                                                    End If

                                                    If bIsYell = True Then
                                                        Yells(sNick) += 1
                                                    End If
                                                    If bIsHSm Then
                                                        HSm(sNick) += 1
                                                    End If

                                                    If bIsSSm Then
                                                        SSm(sNick) += 1
                                                    End If
                                                End If
                                            End If
                                        End If

                                    End If
                                End If
                            End If

                        End If

                        ' Every line read is counted, whether or not it passed the filters, so the
                        ' stored total matches the file position.
                        lLineCount = lLineCount + 1

                    Loop Until EOF(ivcInFilNum)

                    ' This is stored before SaveTables, which runs before OldlineCount is reset to
                    ' 0 further down. If nothing new was read, the loaded value is kept.
                    If FastGen Then
                        OldlineCount = lLineCount
                    End If
                End If

                FileClose(ivcInFilNum)
            Catch ex As Exception
                ' The log is closed here too, so the temp copy can be deleted below.
                FileClose()
                DebugText("Could not parse log file: " & ex.Message)
                Errors = True
            End Try

            ' The page is built and the tables are saved only when parsing succeeded, so a failed
            ' run leaves the saved tables and line position as they were. The config is saved
            ' either way.
            If Not Errors Then
                GenerateHTML()
            End If


            ' SaveTables runs before the tables are replaced below, so it saves this set's counts.
            DebugText(Date.Now() & " Saveing tables and cleaning up!")
            If Not Errors Then SaveTables(CurrentSet)

            SaveConfigSet(CurrentSet)
            ' Aliases, Banned and AssUlrs are not reset here; the counting tables are, so the next
            ' set starts from zero.
            Array.Clear(ActiveTimes, 0, ActiveTimes.Length)
            Nickes = New Hashtable
            lastSeen = New Hashtable
            LastQoute = New Hashtable
            WordCount = New Hashtable
            LineCount = New Hashtable
            CharCount = New Hashtable
            Questions = New Hashtable
            Yells = New Hashtable
            HSm = New Hashtable
            SSm = New Hashtable
            AllWords = New Hashtable
            AllWordsBwho = New Hashtable
            UlrNick = New Hashtable
            UlrUses = New Hashtable
            OrgUlr = New Hashtable
            Actions = New Hashtable
            ActionsCount = New Hashtable
            InArow = New Hashtable
            Slaps = New Hashtable
            SlapsCount = New Hashtable
            Fetish = New Hashtable
            FetishCount = New Hashtable
            lastNick = ""
            ' Reset to 1 rather than 0, the same value a new nick starts its streak with.
            lastNickCount = 1
            StartDay = ""
            EndDay = ""

            ' The working copy of the log and the page file named by HTMLfileName in the startup
            ' folder are removed after each set.
            File.Delete(Application.StartupPath & "\temp_log.txt")
            File.Delete(Application.StartupPath & "\" & HTMLfileName)

            GC.Collect()

            OldlineCount = 0
            DebugText(Date.Now() & " Done.. (" & CurrentSet & ")")

            Thread.Sleep(1)
        Next
        DebugText(Date.Now() & " All Done!")

        ' In OnChange or AutoGen mode the controls stay disabled after the run; otherwise they are
        ' all enabled again.
        If OnChange OrElse AutoGen Then
            Button1.Enabled = False
            Button15.Enabled = False
            GroupBox2.Enabled = False
            GroupBox6.Enabled = False
            GroupBox4.Enabled = False
            GroupBox5.Enabled = False
            GroupBox1.Enabled = False
            GroupBox8.Enabled = False
            GroupBox7.Enabled = False
            CheckBox12.Enabled = False
            GroupBox3.Enabled = False
            TextBox11.Enabled = False
        Else
            Button1.Enabled = True
            Button15.Enabled = True
            GroupBox2.Enabled = True
            GroupBox6.Enabled = True
            GroupBox4.Enabled = True
            GroupBox5.Enabled = True
            GroupBox1.Enabled = True
            GroupBox7.Enabled = True
            GroupBox8.Enabled = True
            CheckBox12.Enabled = True
            GroupBox3.Enabled = True
            TextBox11.Enabled = True

        End If
        NotifyIcon1.Icon = PassiveIcon
        NotifyIcon1.Text = "Waiting..."
        Icon = PassiveIcon

        ' AmProc is cleared only after the controls and icons are restored, so no new run can
        ' start while they are being reset.
        AmProc = False
        GC.Collect()


        ' This must stay the last statement: if this method is running on ProcTrd, the abort ends
        ' it here, and nothing placed after it would run.
        ProcTrd.Abort()
    End Sub

End Class
