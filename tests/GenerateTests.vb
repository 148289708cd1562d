'Generating the page from a log: runs, saved tables, lists and the local folder
Module GenerateTests
    Public Sub GenerateBuildsAndPublishesPage()
        Dim pub As String = Nothing
        Dim f As Form = Ready(ChatLog, pub)
        ' The check at 149 expects rank 3, but no rank-4 row, in the top table when this value is
        ' 3.
        G(f, "NumericUpDown2").Value = 3
        Run(f)
        For Each n As String In New String() {"stats.html", "blue-v.png", "green-v.png", "red-v.png", "yellow-v.png", "favicon.ico"}
            Check(File.Exists(Path.Combine(pub, n)), n & " published")
        Next
        Dim p As String = Page(pub)
        ' ChatLog has 18 lines. The 4 "*" action lines are not counted, which leaves 14.
        Check(p.Contains("Total number of lines: 14"), "14 lines counted")
        ' Hour 9 has four spoken lines (09:05 to 09:08; 09:09 is an action). 4 / 14 = 28.57%.
        Check(p.Contains(">28.57%<"), "hour 9 holds 4 of 14 lines")
        Check(p.Contains(">3</td>") AndAlso Not p.Contains(">4</td><td class=""hicell"">"), "three top nicks")
        ' Six "rankc10" cells split the page into seven pieces. Nine nicks minus the three top
        ' ones leaves six runners-up.
        Check(Split(p, "class=""rankc10""").Length = 7 AndAlso p.Contains("grace (1)"), "the six runners-up")
        Check(p.Contains("50.0% lines contained a question!") AndAlso p.Contains("attacked others <b>1</b> times"), "big numbers")
        ' "hello" occurs once in one line and three times in another, so four uses merge under one
        ' capitalised word.
        Check(p.Contains("<td class=""hicell"">Hello</td>" & vbCrLf & "<td class=""hicell"">4</td>"), "most used word")
        Check(p.Contains("http://example.com/page</a></td><td class=""hicell"">2</td>"), "URL count")
        Check(G(f, "NotifyIcon1").Text = "Waiting...", "tray says waiting")
    End Sub

    Public Sub SecondRunReadsOnlyNewLines()
        Dim pub As String = Nothing
        Dim f As Form = Ready(ChatLog, pub)
        Run(f)
        ' A second run over the unchanged log must find nothing new and leave the page at 14
        ' lines. This shows that the run remembers how far it read.
        Check(Run(f).Contains("Nothing new in log") AndAlso Page(pub).Contains("Total number of lines: 14"), "nothing new")
        File.AppendAllText(G(f, "TextBox5").Text, "[2026-12-03 08:00] <grace> new" & vbLf & "[2026-12-03 08:01] <grace> more" & vbLf)
        Run(f)
        ' Two appended lines give 14 + 2 = 16.
        Check(Page(pub).Contains("Total number of lines: 16"), "two new lines added")
        ' Button15 cleans the saved tables, so the next run rereads the whole log. A total of 16
        ' rather than 32 shows that the old counts were wiped.
        Click(f, "Button15_Click")
        Run(f)
        Check(Page(pub).Contains("Total number of lines: 16"), "after cleaning the whole log counts once")
        ' Dave's words are "is this the stats channel?" (5) plus "ouch darn :(" (3), which gives
        ' 8.
        Check(Page(pub).Contains("<b>dave</b> spoke a total of 8 words!"), "words counted again after cleaning")
    End Sub

    Public Sub CleanTablesNeedsASet()
        ' The form is new and no set is selected. The dialog this opens is answered by the harness
        ' timer, and its text lands in Seen.
        Click(Open(), "Button15_Click")
        Check(Seen.Exists(Function(s) s.Contains("Select a ConfigSet first")), "asks for a set")
    End Sub

    Public Sub ListsChangeWhatIsCounted()
        Dim pub As String = Nothing
        Dim f As Form = Ready(ChatLog, pub)
        ' Each row holds a handler followed by the InputBox answers it will ask for, in order.
        ' They are queued before the click because the dialog blocks inside the handler. Button6
        ' takes two answers: the alias and then the nick it stands for.
        For Each todo As String() In New String()() {New String() {"Button3_Click", "*bot"}, New String() {"Button6_Click", "ali", "alice"}, New String() {"Button9_Click", "darn"}}
            For i As Integer = 1 To todo.Length - 1
                Replies.Enqueue(todo(i))
            Next
            Click(f, todo(0))
        Next
        Click(f, "Button5_Click")
        Check(G(f, "LogWindow").Text.Contains("*BOT"), "ban list shown")
        Click(f, "Button8_Click")
        Check(G(f, "LogWindow").Text.Contains("ali is a alias for: alice"), "alias list shown")
        Click(f, "Button11_Click")
        Check(G(f, "LogWindow").Text.Contains("DARN"), "forbidden list shown")
        Run(f)
        Dim p As String = Page(pub)
        ' "*bot" bans HubBot by wildcard, so 14 - 1 = 13 lines.
        Check(Not p.Contains("HubBot") AndAlso p.Contains("Total number of lines: 13"), "banned by wildcard")
        Dim top As String = p.Substring(p.IndexOf("Most active nicks"))
        ' Nine nicks, minus the banned HubBot and minus "ali" folded into alice, leaves seven.
        ' Seven "hirankc" cells split the table into 8 pieces.
        Check(Split(top.Substring(0, top.IndexOf("</table><br />")), "hirankc").Length = 8, "all seven nicks in the top table")
        ' Alice's two lines plus ali's one give 3.
        Check(p.Contains("<td class=""hicell"">alice</td>" & vbCrLf & "    <td class=""hicell"">3</td>") AndAlso Not p.Contains(">ali<"), "alias counts under alice")
        Check(p.Contains("""ouch *CENSORED* :(""") AndAlso Not p.ToUpper.Contains(">DARN<"), "forbidden word censored")
        ' Each remove handler takes one answer: the entry to remove.
        For Each todo As String() In New String()() {New String() {"Button4_Click", "*BOT"}, New String() {"Button7_Click", "ali"}, New String() {"Button10_Click", "darn"}}
            Replies.Enqueue(todo(1))
            Click(f, todo(0))
        Next
        Check(G(f, "Banned").Count + G(f, "Aliases").Count + G(f, "Forbidden").Count = 0, "removed again")
    End Sub

    Public Sub MessagesWhenNothingToDo()
        Check(Run(Open()).Contains("No ConfigSet is checked for generation!"), "no set checked")
        Close(Application.OpenForms(0))
        Dim pub As String = Nothing
        ' The log has four distinct nicks, one below the five the program requires, so no page may
        ' be written.
        Dim f As Form = Ready("[2026-12-01 09:05] <a> x" & vbLf & "[2026-12-01 09:06] <b> x" & vbLf & "[2026-12-01 09:07] <c> x" & vbLf & "[2026-12-01 09:08] <d> x" & vbLf, pub)
        Check(Run(f).Contains("Atleast 5 different nicks has to talk in main!") AndAlso Not File.Exists(Path.Combine(pub, "stats.html")), "four nicks")
    End Sub

    Public Sub BadLineReportsParseError()
        Dim pub As String = Nothing
        ' "xx" cannot be read as an hour, so parsing fails on the appended line.
        Dim f As Form = Ready(ChatLog & "[2026-12-03 xx:05] <bob> hi" & vbLf, pub)
        Check(Run(f).Contains("Could not parse log file"), "parse error")
        ' Listing /proc/<pid>/fd shows the files this process still holds open. The failed run
        ' must not keep its temp copy of the log open.
        Dim fds As Process = Process.Start(New ProcessStartInfo("ls", "-l /proc/" & Process.GetCurrentProcess().Id & "/fd") With {.UseShellExecute = False, .RedirectStandardOutput = True})
        Check(Not fds.StandardOutput.ReadToEnd.Contains("temp_log.txt"), "the log's copy is closed")
        File.WriteAllText(G(f, "TextBox5").Text, ChatLog)
        Run(f)
        ' After the log is rewritten without the bad line, the total is 14. This shows that the
        ' lines read before the failure were not kept from the failed run and counted again.
        Check(Page(pub).Contains("Total number of lines: 14"), "the lines before the bad one count once")
    End Sub

    'The log is converted in chunks of 65535 bytes
    Public Sub LongUtf8LogKeepsItsLetters()
        Dim log As String = ChatLog
        ' ChatLog and the filler are ASCII, so up to the é the string length equals the UTF-8 byte
        ' count. That lets the padding below place the é's two bytes exactly.
        Do While log.Length < 65400
            log &= "[2026-12-04 10:00] <grace> filler" & vbLf
        Loop
        log &= "[2026-12-04 10:01] <erin> "
        'The é takes bytes 65534 and 65535, the last of the first chunk and the first of the next
        log &= Space(65531 - log.Length) & "café au lait" & vbLf
        Dim pub As String = Nothing
        Run(Ready(log, pub))
        ' A split multi-byte character would break the é; the phrase must come through whole.
        Check(Page(pub).Contains(" café au lait""</td>"), "the letter on the border")
    End Sub
End Module
