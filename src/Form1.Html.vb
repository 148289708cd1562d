' Builds the hub statistics web page as one HTML string from the chat tallies kept on the form,
' then saves it and, if configured, publishes it locally and uploads it by FTP. GenerateHTML reads
' a stylesheet from the layout folder and ranks nicks by line count into two parallel arrays. It
' then appends optional sections (active hours, top nicks, runners-up, big numbers, most used
' words, URLs), each switched by its own flag. Most sections copy a dictionary into a key array
' and a value array, sort the two together by value and reverse them, so index 0 holds the largest
' count. EncodeHtml and AssNickUlr escape chat text and turn nicks into links wherever a URL is
' known for them.
Imports System.Text
Imports System.Net.Sockets
Imports System.IO
Imports System.Runtime.InteropServices.Marshal
Imports Microsoft.Win32

Partial Public Class Form1
    Inherits System.Windows.Forms.Form


#Region " HTML Generate code "

    'Writes chat text as HTML text
    Private Function EncodeHtml(ByVal value As String) As String
        ' A missing value (Nothing) becomes an empty string, so callers can pass the result of a
        ' dictionary lookup that found nothing without checking for null first.
        If value Is Nothing Then Return ""
        ' The ampersand must be replaced first: replacing it later would re-escape the entities
        ' just produced, turning "<" into "&amp;lt;". Example: a<"b" becomes a&lt;&quot;b&quot;.
        ' Escaping the double quote lets the result sit inside a quoted attribute.
        Return value.Replace("&", "&amp;").Replace("<", "&lt;").Replace(">", "&gt;").Replace("""", "&quot;")
    End Function

    'Writes a nick as HTML text, linked to its URL when AssUlrs holds one
    Private Function AssNickUlr(ByVal nick As String) As String
        ' In Visual Basic a Nothing string compares equal to "", so this test also keeps a null
        ' nick away from ContainsKey.
        If nick <> "" AndAlso AssUlrs.ContainsKey(nick) Then
            ' Both the URL and the nick are escaped; any quote in the URL becomes &quot;, so it
            ' cannot end the href attribute early.
            Return "<a href=""" & EncodeHtml(AssUlrs(nick)) & """>" & EncodeHtml(nick) & "</a>"
        End If
        ' Nicks without a known URL are still escaped, so angle brackets in a nick show as text
        ' instead of being read as tags.
        Return EncodeHtml(nick)
    End Function

    'Genarate HTML file
    Public Sub GenerateHTML()

        ' With fewer than five nicks nothing is built, saved or uploaded; the method only logs a
        ' note and returns.
        If Nickes.Count < 5 Then
            DebugText("Atleast 5 different nicks has to talk in main!")
            Exit Sub
        End If


        ' The stylesheet is opened outside any Try, so a missing layout file raises out of this
        ' method before any page is built or saved.
        Dim stylesheet As New FileStream(Application.StartupPath & "\layout\" & Lay_out, FileMode.Open)
        ' Visual Basic array sizes are given as the upper index, so Length - 1 gives a buffer of
        ' exactly Length bytes.
        Dim bytestylesheet(stylesheet.Length - 1) As Byte
        Dim Bytesread As Integer = stylesheet.Read(bytestylesheet, 0, stylesheet.Length)
        stylesheet.Close()

        ' From here on Bytesread is the shared index and counter for every loop in the method, so
        ' each loop sets it before use.
        Bytesread = 0
        Dim NickesStat As String()
        Dim SortNickBistat As Long()
        Dim NickesStatTemp As String()
        Dim SortNickBistatTemp As Long()


        ' One slot per nick: these parallel arrays hold the nick names and their counts for the
        ' ranking used by the top-nick and runner-up sections.
        ReDim NickesStatTemp(Nickes.Count - 1)
        ReDim SortNickBistatTemp(Nickes.Count - 1)

        'Var Deklarationer

        Dim iCount As Integer
        Dim iDaysAgo As Long

        Dim sKeyVal As IDictionaryEnumerator
        Dim Total As Long
        Dim LastSeenText As String
        Dim Html As String
        Dim WeekDay As String


        ' Each entry pairs a nick with its line count; the top-nick table later prints that value
        ' as Number of lines.
        sKeyVal = Nickes.GetEnumerator()

        'Load into the sort arrays
        While sKeyVal.MoveNext()
            NickesStatTemp(Bytesread) = sKeyVal.Key
            SortNickBistatTemp(Bytesread) = sKeyVal.Value
            ' Total is the sum of every nick's lines. It is the denominator for the hourly
            ' percentages and the figure shown in the footer.
            Total = Total + sKeyVal.Value
            Bytesread = Bytesread + 1
        End While


        'Sort $Nickes on %Nickes values and asign highest to $_
        Array.Sort(SortNickBistatTemp, NickesStatTemp)
        'Use these two commands to reverse the result, making the first
        'element contain the /highest/ value.
        Array.Reverse(SortNickBistatTemp)
        ' After both reversals index 0 holds the nick with the most lines; for example, counts {3,
        ' 9, 5} end up as {9, 5, 3}.
        Array.Reverse(NickesStatTemp)

        ' DatePart uses Sunday as the first day of the week by default, matching the
        ' vbSunday..vbSaturday constants, so each value from 1 to 7 maps to a name.
        Select Case DatePart(DateInterval.WeekDay, Now)
            Case vbSunday
                WeekDay = "Sunday"
            Case vbMonday
                WeekDay = "Monday"
            Case vbTuesday
                WeekDay = "Tuesday"
            Case vbWednesday
                WeekDay = "Wednesday"
            Case vbThursday
                WeekDay = "Thursday"
            Case vbFriday
                WeekDay = "Friday"
            Case vbSaturday
                WeekDay = "Saturday"
        End Select


        ' The page is an XHTML 1.0 Transitional document declared as ISO-8859-1.
        Html = "<!DOCTYPE html PUBLIC ""-//W3C//DTD XHTML 1.0 Transitional//EN"" ""http://www.w3.org/TR/xhtml1/DTD/xhtml1-transitional.dtd"">" & vbCrLf
        Html &= "<html>" & vbCrLf & "<head>" & vbCrLf
        Html &= "<meta http-equiv=""Content-Type"" content=""text/html; charset=iso-8859-1"" />" & vbCrLf

        Html &= "<title>" & HubName & " - DirectConnect stats by obsalio</title>" & vbCrLf

        Html &= "<style type=""text/css"">" & vbCrLf
        ' The stylesheet bytes are decoded with the system's default ANSI code page and inlined in
        ' the style element rather than linked, so the page needs no separate CSS file.
        Html &= Encoding.Default.GetString(bytestylesheet)
        Html &= "</style></head>" & vbCrLf
        Html &= "<body>" & vbCrLf
        Html &= "<div align=""center"">" & vbCrLf

        'Down
        If DownloadLink Then Html &= "<a href=""http://www.downloads.example/"">Download BlueSTATS here</a><br /><br />"

        Html &= "<span class=""title"">" & HubName & " - stats by ObsaLio</span><br />" & vbCrLf
        Html &= "<br />" & vbCrLf
        ' CStr(Now) formats the time with the current culture, followed by the configured TimeZone
        ' text.
        Html &= "Statistics generated on " & WeekDay & " " & CStr(Now) & " " & TimeZone & vbCrLf
        ' DateDiff counts day boundaries, so the +1 makes the period inclusive: StartDay on the
        ' 1st and EndDay on the 3rd give 2 + 1, a 3-day period. Both values are parsed by CDate
        ' under the current culture.
        Html &= "<br />During this " & DateDiff(DateInterval.Day, CDate(StartDay), CDate(EndDay)) + 1 & "-day reporting period,<br />" & vbCrLf
        ' The nick count is the number of entries in Nickes, the same as the length of the ranking
        ' arrays.
        Html &= " a total of <b>" & Nickes.Count & "</b> different nicks were represented on <a href=" & """" & HubAddress & """" & ">" & HubAddress & "</a><br /><br />" & vbCrLf


        Html &= "   <br />" & vbCrLf

#Region " Active Times"
        ' Each optional section is built in a local string and appended to Html only as the last
        ' step of its Try, so an exception drops just that section while the rest of the page
        ' still renders.
        If Stats_Active_Times Then
            Dim NumTimes As String
            Dim BarImage As String
            Try

                ' Every section opens with the same two nested tables holding a headtext title, so
                ' the stylesheet styles all headings alike.
                NumTimes = "   <table width=""830"" cellpadding=""1"" cellspacing=""0"" border=""0"">" & vbCrLf

                NumTimes &= "    <tr>" & vbCrLf

                NumTimes &= "     <td class=""headlinebg"">" & vbCrLf

                NumTimes &= "      <table width=""100%"" cellpadding=""2"" cellspacing=""0"" border=""0"">" & vbCrLf

                NumTimes &= "       <tr>" & vbCrLf

                NumTimes &= "        <td class=""headtext"">Most active times (24h clock)</td>" & vbCrLf

                NumTimes &= "       </tr>" & vbCrLf

                NumTimes &= "      </table>" & vbCrLf

                NumTimes &= "     </td>" & vbCrLf

                NumTimes &= "    </tr>" & vbCrLf

                NumTimes &= "   </table>" & vbCrLf
                NumTimes &= "<table border=""0""><tr>" & vbCrLf
                NumTimes &= vbCrLf

                ' One column per hour from 0 to 23. Hours 0–4 use blue, 6–11 green, 12–17 yellow
                ' and 18–23 red. Hour 5 passes none of the tests and keeps blue from hour 4,
                ' because BarImage carries over between passes.
                For Bytesread = 0 To 23
                    If Bytesread < 5 Then BarImage = "blue-v.png"
                    If Bytesread > 5 Then BarImage = "green-v.png"
                    If Bytesread > 11 Then BarImage = "yellow-v.png"
                    If Bytesread > 17 Then BarImage = "red-v.png"
                    ' The same PercentOf result is printed as the label and used as the bar height
                    ' in pixels, so an hour at 30 percent draws a bar 30 pixels tall.
                    iCount = PercentOf(ActiveTimes(Bytesread), Total)

                    NumTimes &= "<td align=""center"" valign=""bottom"" class=""asmall"">" & PercentOf(ActiveTimes(Bytesread), Total) & "%<br /><img src=" & """" & BarImage & """" & " width=""15"" height=" & """" & CStr(iCount) & """" & " alt=" & """" & PercentOf(ActiveTimes(Bytesread), Total) & """" & " /></td>" & vbCrLf & vbCrLf

                Next
                ' The second row labels the columns: hour 0 gets its own highlighted class, and
                ' hours 1 to 23 share another.
                NumTimes &= "</tr><tr>" & vbCrLf
                NumTimes &= "<td class=""hirankc10center"" align=""center"">0</td>" & vbCrLf

                For Bytesread = 1 To 23
                    NumTimes &= "<td class=""rankc10center"" align=""center"">" & CStr(Bytesread) & "</td>" & vbCrLf
                Next

                NumTimes &= "</tr></table>" & vbCrLf
                NumTimes &= "<br />" & vbCrLf
                Html &= NumTimes
            Catch ex As Exception
                ' The partly built NumTimes is discarded; only a dated note goes to the debug log.
                DebugText(CStr(Now) & "  Could not include most active times!")
            End Try
        End If
#End Region

#Region " Most active users "

        If Stats_Active_Nick Then
            Dim NickTotals As String
            Dim maxval As Integer
            Try
                NickTotals = "   <table width=""830"" cellpadding=""1"" cellspacing=""0"" border=""0"">" & vbCrLf
                NickTotals &= "    <tr>" & vbCrLf
                NickTotals &= "     <td class=""headlinebg"">" & vbCrLf
                NickTotals &= "      <table width=""100%"" cellpadding=""2"" cellspacing=""0"" border=""0"">" & vbCrLf
                NickTotals &= "       <tr>" & vbCrLf
                NickTotals &= "        <td class=""headtext"">Most active nicks</td>" & vbCrLf
                NickTotals &= "       </tr>" & vbCrLf
                NickTotals &= "      </table>" & vbCrLf
                NickTotals &= "     </td>" & vbCrLf
                NickTotals &= "    </tr>" & vbCrLf
                NickTotals &= "   </table>" & vbCrLf
                ' The data rows below write seven cells in this header's order: rank, nick, lines,
                ' words per line, chars per line, last seen and last quote.
                NickTotals &= "<table border=""0"" width=""834""><tr>" & vbCrLf
                NickTotals &= "<td>&nbsp;</td><td class=""tdtop""><b>Nick</b></td><td class=""tdtop"" width=""79""><b>Number of lines</b></td>" & vbCrLf
                NickTotals &= "<td class=""tdtop"" width=""76""><b>Words per line</b></td>" & vbCrLf
                NickTotals &= "<td class=""tdtop"" width=""70""><b>Chars per line</b></td>" & vbCrLf
                NickTotals &= "<td class=""tdtop"" width=""80""><b>Last seen</b></td>" & vbCrLf
                NickTotals &= "<td class=""tdtop"" width=""334""><b>Last quote</b></td>" & vbCrLf
                NickTotals &= "</tr>" & vbCrLf

                ' The row count is the smaller of the number of nicks and TopStats; with 12 nicks
                ' and a TopStats of 10 the table has 10 rows.
                maxval = NickesStatTemp.Length
                If maxval > TopStats Then maxval = TopStats
                ' The loop counter is the 1-based rank shown in the first cell, so array reads use
                ' Bytesread - 1.
                For Bytesread = 1 To maxval
                    NickTotals &= "<tr><td class=""hirankc"">" & Bytesread & "</td>" & vbCrLf
                    NickTotals &= "<td class=""hicell"">" & AssNickUlr(NickesStatTemp(Bytesread - 1)) & "</td>" & vbCrLf
                    NickTotals &= "    <td class=""hicell"">" & SortNickBistatTemp(Bytesread - 1) & "</td>" & vbCrLf
                    ' Both averages pass the nick's word or character total to GennemsnitOf
                    ' together with the nick's line count from the sorted array.
                    NickTotals &= "    <td class=""hicell"">" & GennemsnitOf(WordCount(NickesStatTemp(Bytesread - 1)), SortNickBistatTemp(Bytesread - 1)) & "</td>" & vbCrLf
                    NickTotals &= "    <td class=""hicell"">" & GennemsnitOf(CharCount(NickesStatTemp(Bytesread - 1)), SortNickBistatTemp(Bytesread - 1)) & "</td>" & vbCrLf
                    ' DateDiff by day counts calendar-day boundaries, so a nick seen late
                    ' yesterday shows "1 day ago" even if less than 24 hours have passed.
                    iDaysAgo = DateDiff(DateInterval.Day, lastSeen(NickesStatTemp(Bytesread - 1)), Now)
                    If iDaysAgo = 0 Then LastSeenText = "Today"
                    If iDaysAgo = 1 Then LastSeenText = CStr(iDaysAgo) & " day ago"
                    If iDaysAgo > 1 Then LastSeenText = CStr(iDaysAgo) & " days ago"
                    NickTotals &= "    <td class=""hicell"">" & LastSeenText & "</td>" & vbCrLf
                    ' The last quote goes through StripForbiddenWords before escaping and is then
                    ' wrapped in literal quote marks.
                    NickTotals &= "    <td class=""hicell"">""" & EncodeHtml(StripForbiddenWords(CStr(LastQoute(NickesStatTemp(Bytesread - 1))))) & """" & "</td>" & vbCrLf
                    NickTotals &= "</tr>" & vbCrLf
                Next
                NickTotals &= "</table><br />" & vbCrLf
                Html &= NickTotals

            Catch ex As Exception
                DebugText(CStr(Now) & "  Could not include most active user!")
            End Try

        End If

#End Region

#Region " These didn't make it to the top ;) "
        ' Runners-up are the ranks just past the top table, indexes TopStats up to TopStats * 3 -
        ' 1. With a TopStats of 10 that is indexes 10 to 29, at most 20 nicks.
        Dim iRunnerUp As Integer = TopStats
        Dim iRunnerUpEnd As Integer = TopStats * 3
        If Stats_Didnt_MakeTop Then
            Dim Msg As String
            Try

                ' When no nick lies beyond the top table, the section is skipped entirely by
                ' jumping to the label after End If.
                If NickesStatTemp.Length <= TopStats Then GoTo out

                Msg = "<br /><b><i>These didn't make it to the top:</i></b><table><tr>" & vbCrLf
                Dim isDone As Boolean = False
                ' The inner loop writes up to five cells per row. The outer loop keeps starting
                ' rows until the end index or the last nick is reached, and there Exit While
                ' leaves both loops.
                While Not isDone
                    Bytesread = 1
                    Do While Bytesread <= 5
                        If iRunnerUp >= iRunnerUpEnd Then
                            Msg &= "</tr><tr>" & vbCrLf
                            isDone = True
                            Exit While
                        End If
                        If iRunnerUp >= NickesStatTemp.Length Then
                            Msg &= "</tr><tr>" & vbCrLf
                            isDone = True
                            Exit While
                        End If

                        Msg &= "<td class=""rankc10"">" & AssNickUlr(NickesStatTemp(iRunnerUp)) & " (" & SortNickBistatTemp(iRunnerUp) & ")</td>" & vbCrLf
                        iRunnerUp = iRunnerUp + 1
                        Bytesread = Bytesread + 1
                    Loop
                    ' This closes a full five-cell row and opens the next one before the outer
                    ' loop resumes.
                    Msg &= "</tr><tr>" & vbCrLf
                End While


                Msg &= "</table>" & vbCrLf
                ' Nicks beyond the runner-up range are only counted: 40 nicks with a TopStats of
                ' 10 give 40 - 30 = 10 others.
                If NickesStatTemp.Length - iRunnerUpEnd > 0 Then Msg &= "<b>By the way, there were " & NickesStatTemp.Length - iRunnerUpEnd & " other nicks.</b>" & vbCrLf
                Msg &= "<br />" & vbCrLf


                Html &= Msg
            Catch ex As Exception
                DebugText(CStr(Now) & "  Could not include Thease didn't make the top!")
            End Try
        End If
out:

#End Region

#Region " Rdf Players "
        If Stats_Big_No Then
            Dim RdfPlayers As String
            Dim q As Long()
            Dim t As String()
            Dim s As Long()
            Dim st As String()
            Dim N As Long()
            Dim Nt As String()
            Dim maxval As Decimal
            Dim CurKey As String
            Dim CurPercent As Decimal
            Dim OtherKey As String
            Try
                RdfPlayers = "<br />" & vbCrLf
                RdfPlayers &= "   <table width=""830"" cellpadding=""1"" cellspacing=""0"" border=""0"">" & vbCrLf
                RdfPlayers &= "    <tr>" & vbCrLf
                RdfPlayers &= "     <td class=""headlinebg"">" & vbCrLf
                RdfPlayers &= "      <table width=""100%"" cellpadding=""2"" cellspacing=""0"" border=""0"">" & vbCrLf
                RdfPlayers &= "       <tr>" & vbCrLf
                RdfPlayers &= "        <td class=""headtext"">Big numbers</td>" & vbCrLf
                RdfPlayers &= "       </tr>" & vbCrLf
                RdfPlayers &= "      </table>" & vbCrLf
                RdfPlayers &= "     </td>" & vbCrLf
                RdfPlayers &= "    </tr>" & vbCrLf
                RdfPlayers &= "   </table>" & vbCrLf
                RdfPlayers &= "<table width=""834"">" & vbCrLf
                RdfPlayers &= vbCrLf


                'Question sort keys and vals
                Array.Clear(SortNickBistatTemp, 0, SortNickBistatTemp.Length)

                'New highspeed sort
                Bytesread = 0
                ' These arrays hold one slot per nick, so no keyless slot can sort among the
                ' zero counts and reach the LineCount lookups below.
                ReDim N(Questions.Count - 1)
                ReDim Nt(Questions.Count - 1)
                sKeyVal = Questions.GetEnumerator()
                'Load into the sort arrays
                While sKeyVal.MoveNext()
                    Nt(Bytesread) = sKeyVal.Key
                    N(Bytesread) = sKeyVal.Value
                    Bytesread = Bytesread + 1
                End While
                ' Questions maps each nick to a question count; this sorts it into descending
                ' order, like the nick ranking.
                Array.Sort(N, Nt)
                Array.Reverse(Nt)
                Array.Reverse(N)

                'Rdf Players
                'Question
                If Questions.Count >= 2 Then
                    ' Because the array is in descending order, a zero at index 0 means no nick
                    ' asked a question, and no row is written.
                    If N(0) > 0 Then
                        ' The ranking is by raw count, but the text compares each nick's share of
                        ' its own lines, with LineCount as the denominator.
                        maxval = CDec(PercentOf(N(0), LineCount(Nt(0))))
                        CurKey = Nt(0)
                        CurPercent = PercentOf(N(1), LineCount(Nt(1)))
                        ' Despite their names, CurKey and OtherKey hold the nicks at indexes 0 and
                        ' 1, while maxval and CurPercent hold their shares.
                        OtherKey = Nt(1)

                        ' The higher share leads even when it belongs to the second nick. If A
                        ' asked 50 questions in 500 lines (10%) and B asked 40 in 100 (40%), B
                        ' leads and A gets the small note. On a tie the nick with the higher count
                        ' leads, and a runner-up at 0% gets no note.
                        If maxval >= CurPercent Then
                            RdfPlayers &= "<tr><td class=""hicell"">Is <b>" & AssNickUlr(CurKey) & "</b> stupid or just asking too many questions? " & Format(maxval, "##0.0") & "% lines contained a question!" & vbCrLf
                            If CurPercent <> 0 Then RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(OtherKey) & "</b> didn't know that much either. " & Format(CurPercent, "##0.0") & "% of his/her lines were questions.</span>" & vbCrLf
                            RdfPlayers &= "</td></tr>" & vbCrLf
                        ElseIf maxval < CurPercent Then
                            RdfPlayers &= "<tr><td class=""hicell"">Is <b>" & AssNickUlr(OtherKey) & "</b> stupid or just asking too many questions? " & Format(CurPercent, "##0.0") & "% lines contained a question!" & vbCrLf
                            If maxval <> 0 Then RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(CurKey) & "</b> didn't know that much either. " & Format(maxval, "##0.0") & "% of his/her lines were questions.</span>" & vbCrLf
                            RdfPlayers &= "</td></tr>" & vbCrLf
                        End If
                    End If
                End If
                Array.Clear(N, 0, N.Length)

                'Smileys
                'Happy
                If HSm.Count >= 2 Then
                    Bytesread = 0
                    ReDim q(HSm.Count - 1)
                    ReDim t(HSm.Count - 1)
                    sKeyVal = HSm.GetEnumerator()
                    'Load into the sort arrays
                    While sKeyVal.MoveNext()
                        t(Bytesread) = sKeyVal.Key
                        q(Bytesread) = sKeyVal.Value
                        Bytesread = Bytesread + 1
                    End While
                    Array.Sort(q, t)
                    Array.Reverse(t)
                    Array.Reverse(q)

                    ' A zero top count means nobody smiled, so no row is written.
                    If q(0) > 0 Then
                        maxval = CDec(PercentOf(q(0), LineCount(t(0))))
                        CurKey = t(0)
                        CurPercent = PercentOf(q(1), LineCount(t(1)))
                        OtherKey = t(1)

                        If CurPercent >= maxval Then
                            RdfPlayers &= "<tr><td class=""hicell""><b>" & AssNickUlr(OtherKey) & "</b> brings happiness to the world. " & Format(CurPercent, "##0.0") & "% lines contained smiling faces.  :)" & vbCrLf


                            If maxval <> 0 Then RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(CurKey) & "</b> isn't a sad person either, smiling " & Format(maxval, "##0.0") & "% of the time.</span>" & vbCrLf

                        ElseIf maxval > CurPercent Then
                            RdfPlayers &= "<tr><td class=""hicell""><b>" & AssNickUlr(CurKey) & "</b> brings happiness to the world. " & Format(maxval, "##0.0") & "% lines contained smiling faces.  :)" & vbCrLf
                            If CurPercent <> 0 Then RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(OtherKey) & "</b> isn't a sad person either, smiling " & Format(CurPercent, "##0.0") & "% of the time.</span>" & vbCrLf
                        End If


                        RdfPlayers &= "</td></tr>" & vbCrLf

                    End If

                    Array.Clear(q, 0, q.Length)
                End If

                'Sad
                If SSm.Count >= 2 Then
                    Bytesread = 0
                    ReDim s(SSm.Count - 1)
                    ReDim st(SSm.Count - 1)
                    sKeyVal = SSm.GetEnumerator()
                    'Load into the sort arrays
                    While sKeyVal.MoveNext()
                        st(Bytesread) = sKeyVal.Key
                        s(Bytesread) = sKeyVal.Value
                        Bytesread = Bytesread + 1
                    End While
                    Array.Sort(s, st)
                    Array.Reverse(st)
                    Array.Reverse(s)

                    ' A zero at index 0 of the descending array means no sad faces at all, so no
                    ' row is written.
                    If s(0) > 0 Then
                        maxval = CDec(PercentOf(s(0), LineCount(st(0))))
                        CurKey = st(0)
                        CurPercent = PercentOf(s(1), LineCount(st(1)))
                        OtherKey = st(1)
                        If CurPercent >= maxval Then
                            RdfPlayers &= "<tr><td class=""hicell""><b>" & AssNickUlr(OtherKey) & "</b> seems to be sad at the moment: " & Format(CurPercent, "##0.0") & "% lines contained sad faces.  :(" & vbCrLf
                            If maxval <> 0 Then RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(CurKey) & "</b> is also a sad person, crying " & Format(maxval, "##0.0") & "% of the time.</span>" & vbCrLf
                        ElseIf maxval > CurPercent Then
                            RdfPlayers &= "<tr><td class=""hicell""><b>" & AssNickUlr(CurKey) & "</b> seems to be sad at the moment: " & Format(maxval, "##0.0") & "% lines contained sad faces.  :(" & vbCrLf

                            If CurPercent <> 0 Then RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(OtherKey) & "</b> is also a sad person, crying " & Format(CurPercent, "##0.0") & "% of the time.</span>" & vbCrLf
                        End If

                        RdfPlayers &= "</td></tr>" & vbCrLf

                    End If
                    Array.Clear(s, 0, s.Length)
                End If

                'Slaps
                If SlapsCount.Count >= 2 Then
                    Bytesread = 0
                    ReDim NickesStat(SlapsCount.Count - 1)
                    ReDim SortNickBistat(SlapsCount.Count - 1)
                    sKeyVal = SlapsCount.GetEnumerator()
                    'Load into the sort arrays
                    While sKeyVal.MoveNext()
                        NickesStat(Bytesread) = sKeyVal.Key
                        SortNickBistat(Bytesread) = sKeyVal.Value
                        Bytesread = Bytesread + 1
                    End While
                    ' After the reversal index 0 is the nick with the most slaps and index 1 the
                    ' next.
                    Array.Sort(SortNickBistat, NickesStat)
                    Array.Reverse(NickesStat)
                    Array.Reverse(SortNickBistat)

                    RdfPlayers &= "<tr><td class=""hicell""><b>" & AssNickUlr(NickesStat(0)) & "</b> is a very aggressive person.  He/She attacked others <b>" & SortNickBistat(0) & "</b> times.<br /><span class=" & Chr(34) & "small" & Chr(34) & "><b>For example, like this:</b><br />&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;* " & AssNickUlr(NickesStat(0)) & " " & EncodeHtml(CStr(Slaps(NickesStat(0)))) & "</span>"

                    RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(NickesStat(1)) & "</b> can't control his/her aggressions, either.  He/She picked on others <b>" & SortNickBistat(1) & "</b> times.</span>"

                    RdfPlayers &= "</td></tr>"
                End If


                'Yelling
                If Yells.Count >= 2 Then
                    Bytesread = 0
                    ReDim NickesStat(Yells.Count - 1)
                    ReDim SortNickBistat(Yells.Count - 1)
                    sKeyVal = Yells.GetEnumerator()
                    'Load into the sort arrays
                    While sKeyVal.MoveNext()
                        NickesStat(Bytesread) = sKeyVal.Key
                        SortNickBistat(Bytesread) = sKeyVal.Value
                        Bytesread = Bytesread + 1
                    End While
                    Array.Sort(SortNickBistat, NickesStat)
                    Array.Reverse(NickesStat)
                    Array.Reverse(SortNickBistat)
                    ' Both shares are worked out first, then tested together below.
                    maxval = CDec(PercentOf(SortNickBistat(0), LineCount(NickesStat(0))))
                    CurKey = NickesStat(0)
                    CurPercent = PercentOf(SortNickBistat(1), LineCount(NickesStat(1)))
                    OtherKey = NickesStat(1)

                    ' The row is written only when both shares are above zero. When the shares are
                    ' equal, the Else branch puts the second nick first.
                    If maxval > 0 AndAlso CurPercent > 0 Then
                        If maxval > CurPercent Then
                            RdfPlayers &= "<tr><td class=""hicell"">It seems that <b>" & AssNickUlr(CurKey) & "</b>'s shift-key is hanging:  " & Format(maxval, "##0.0") & "% of the time he/she wrote UPPERCASE."
                            RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(OtherKey) & "</b> just forgot to deactivate his/her Caps-Lock.  He/She wrote UPPERCASE " & Format(CurPercent, "##0.0") & "% of the time.</span>"
                            RdfPlayers &= "</td></tr>"

                        Else
                            RdfPlayers &= "<tr><td class=""hicell"">It seems that <b>" & AssNickUlr(OtherKey) & "</b>'s shift-key is hanging:  " & Format(CurPercent, "##0.0") & "% of the time he/she wrote UPPERCASE."
                            RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(CurKey) & "</b> just forgot to deactivate his/her Caps-Lock.  He/She wrote UPPERCASE " & Format(maxval, "##0.0") & "% of the time.</span>"
                            RdfPlayers &= "</td></tr>"
                        End If
                    End If

                End If

                'In a row
                If InArow.Count >= 2 Then
                    Bytesread = 0
                    ReDim NickesStat(InArow.Count)
                    ReDim SortNickBistat(InArow.Count)
                    sKeyVal = InArow.GetEnumerator()
                    'Load into the sort arrays
                    While sKeyVal.MoveNext()
                        NickesStat(Bytesread) = sKeyVal.Key
                        SortNickBistat(Bytesread) = sKeyVal.Value
                        Bytesread = Bytesread + 1
                    End While
                    ' The streak counts are sorted with their nicks and reversed, so index 0 holds
                    ' the longest tally.
                    Array.Sort(SortNickBistat, NickesStat)
                    Array.Reverse(NickesStat)
                    Array.Reverse(SortNickBistat)
                    RdfPlayers &= "<tr><td class=""hicell""><b>" & AssNickUlr(NickesStat(0)) & "</b> talks to him/herself a lot.  He/She wrote over 5 lines in a row " & SortNickBistat(0) & " times!"
                    RdfPlayers &= "<br /><span class=""small"">Another lonely one was <b>" & AssNickUlr(NickesStat(1)) & "</b>, who managed to hit " & SortNickBistat(1) & " times.</span>"
                    RdfPlayers &= "</td></tr>"
                End If

                'Actions
                If Actions.Count >= 2 Then
                    Bytesread = 0
                    ReDim NickesStat(ActionsCount.Count)
                    ReDim SortNickBistat(ActionsCount.Count)
                    sKeyVal = ActionsCount.GetEnumerator()
                    'Load into the sort arrays
                    While sKeyVal.MoveNext()
                        NickesStat(Bytesread) = sKeyVal.Key
                        SortNickBistat(Bytesread) = sKeyVal.Value
                        Bytesread = Bytesread + 1
                    End While
                    ' After sorting and reversal, index 0 is the nick with the most actions, and
                    ' its example text is read from Actions.
                    Array.Sort(SortNickBistat, NickesStat)
                    Array.Reverse(NickesStat)
                    Array.Reverse(SortNickBistat)
                    RdfPlayers &= "<tr><td class=""hicell""><b>" & AssNickUlr(NickesStat(0)) & "</b> always lets us know what he/she's doing: " & SortNickBistat(0) & " actions!<br /><span class=" & Chr(34) & "small" & Chr(34) & "><b>For example, like this:</b><br />&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;* " & AssNickUlr(NickesStat(0)) & " " & EncodeHtml(CStr(Actions(NickesStat(0)))) & "</span>"
                    RdfPlayers &= "<br /><span class=""small"">Also, <b>" & AssNickUlr(NickesStat(1)) & "</b> tells us what's up with " & SortNickBistat(1) & " actions.</span>"
                    RdfPlayers &= "</td></tr>"
                End If
                'Word Count
                If WordCount.Count >= 2 Then
                    Bytesread = 0
                    ' These reuse the nick ranking arrays and replace their contents with word
                    ' totals.
                    ReDim SortNickBistatTemp(WordCount.Count)
                    ReDim NickesStatTemp(WordCount.Count)
                    sKeyVal = WordCount.GetEnumerator()
                    'Load into the sort arrays
                    While sKeyVal.MoveNext()
                        NickesStatTemp(Bytesread) = sKeyVal.Key
                        SortNickBistatTemp(Bytesread) = sKeyVal.Value
                        Bytesread = Bytesread + 1
                    End While
                    Array.Sort(SortNickBistatTemp, NickesStatTemp)
                    Array.Reverse(NickesStatTemp)
                    Array.Reverse(SortNickBistatTemp)
                    ' A zero top total writes no row.
                    If SortNickBistatTemp(0) > 0 Then
                        maxval = SortNickBistatTemp(0)
                        CurKey = NickesStatTemp(0)
                        CurPercent = SortNickBistatTemp(1)
                        OtherKey = NickesStatTemp(1)

                        RdfPlayers &= "<tr><td class=""hicell""><b>" & AssNickUlr(CurKey) & "</b> spoke a total of " & maxval & " words!" & vbCrLf
                        RdfPlayers &= "<br /><span class=""small"">" & AssNickUlr(CurKey) & "'s faithful follower, <b>" & AssNickUlr(OtherKey) & "</b>, didn't speak so much: " & CurPercent & " words.</span>" & vbCrLf
                        RdfPlayers &= "</td></tr>" & vbCrLf

                    End If
                End If
                'Fetish Count
                If FetishCount.Count >= 2 Then
                    Bytesread = 0
                    ReDim NickesStat(FetishCount.Count - 1)
                    ReDim SortNickBistat(FetishCount.Count - 1)
                    sKeyVal = FetishCount.GetEnumerator()
                    'Load into the sort arrays
                    While sKeyVal.MoveNext()
                        NickesStat(Bytesread) = sKeyVal.Key
                        SortNickBistat(Bytesread) = sKeyVal.Value
                        Bytesread = Bytesread + 1
                    End While
                    Array.Sort(SortNickBistat, NickesStat)
                    Array.Reverse(NickesStat)
                    Array.Reverse(SortNickBistat)

                    RdfPlayers &= "<tr><td class=""hicell""><b>" & AssNickUlr(NickesStat(0)) & "</b> has a strange fetish. He/She touched others <b>" & SortNickBistat(0) & "</b> times.<br /><span class=" & Chr(34) & "small" & Chr(34) & "><b>For example, like this:</b><br />&nbsp;&nbsp;&nbsp;&nbsp;&nbsp;* " & AssNickUlr(NickesStat(0)) & " " & EncodeHtml(CStr(Fetish(NickesStat(0)))) & "</span>"

                    RdfPlayers &= "<br /><span class=""small""><b>" & AssNickUlr(NickesStat(1)) & "</b> can't control his/her desires, either.  He/She touched on others <b>" & SortNickBistat(1) & "</b> times.</span>"

                    RdfPlayers &= "</td></tr>"

                End If


                ' The Big numbers table is closed and appended only after every sub-block has run
                ' without an exception.
                RdfPlayers &= "</table>" & vbCrLf
                Html &= RdfPlayers
            Catch ex As Exception
                DebugText(CStr(Now) & "  Could not include other numbers!")
            End Try
        End If
#End Region

#Region " Most used words "
        If Stats_Most_Used_Word Then
            Dim MostUsedWord As String
            Dim TempNickes As String()
            Dim TempSort As Long()
            Dim maxval As Integer
            Dim CurKey As String
            Try
                Bytesread = 0
                ' ReDim takes an upper index, so these arrays have one slot more than AllWords has
                ' entries.
                ReDim TempNickes(AllWords.Count)
                ReDim TempSort(AllWords.Count)
                sKeyVal = AllWords.GetEnumerator()
                While sKeyVal.MoveNext()
                    TempNickes(Bytesread) = sKeyVal.Key
                    TempSort(Bytesread) = sKeyVal.Value
                    Bytesread = Bytesread + 1
                End While
                ' The word counts are sorted with their words and reversed, so the most used word
                ' is first.
                Array.Sort(TempSort, TempNickes)
                Array.Reverse(TempSort)
                Array.Reverse(TempNickes)

                MostUsedWord = "   <br />"
                MostUsedWord &= "<table width=""830"" cellpadding=""1"" cellspacing=""0"" border=""0"">" & vbCrLf
                MostUsedWord &= "    <tr>" & vbCrLf
                MostUsedWord &= "     <td class=""headlinebg"">" & vbCrLf
                MostUsedWord &= "      <table width=""100%"" cellpadding=""2"" cellspacing=""0"" border=""0"">" & vbCrLf
                MostUsedWord &= "       <tr>" & vbCrLf
                MostUsedWord &= "        <td class=""headtext"">Most used words</td>" & vbCrLf
                MostUsedWord &= "       </tr>" & vbCrLf
                MostUsedWord &= "      </table>" & vbCrLf
                MostUsedWord &= "     </td>" & vbCrLf
                MostUsedWord &= "    </tr>" & vbCrLf
                MostUsedWord &= "   </table>" & vbCrLf
                ' After a blank cell come three header columns; each row below writes the rank,
                ' the word, its use count and the nick who last used it.
                MostUsedWord &= "<table border=""0"" width=""834""><tr>" & vbCrLf
                MostUsedWord &= "<td>&nbsp;</td><td class=""tdtop""><b>Word</b></td>" & vbCrLf
                MostUsedWord &= "<td class=""tdtop""><b>Number of Uses</b></td>" & vbCrLf
                MostUsedWord &= "<td class=""tdtop""><b>Last Used by</b></td>" & vbCrLf

                ' maxval starts at Length - 1, which equals AllWords.Count, and is then capped at
                ' TopStats.
                maxval = TempNickes.Length - 1
                If maxval > TopStats Then maxval = TopStats
                For Bytesread = 1 To maxval
                    ' The display form keeps the first character and lowercases the rest, so
                    ' "HELLO" shows as "Hello"; a one-character word is shown unchanged.
                    If TempNickes(Bytesread - 1).Length > 1 Then
                        CurKey = Strings.Left(TempNickes(Bytesread - 1), 1)
                        CurKey &= TempNickes(Bytesread - 1).Substring(1).ToLower()
                    Else
                        CurKey = TempNickes(Bytesread - 1)
                    End If
                    MostUsedWord &= "<tr><td class=""hirankc"">" & Bytesread & "</td>" & vbCrLf
                    MostUsedWord &= "<td class=""hicell"">" & EncodeHtml(CurKey) & "</td>" & vbCrLf
                    MostUsedWord &= "<td class=""hicell"">" & TempSort(Bytesread - 1) & "</td>" & vbCrLf
                    ' The lookup uses the stored word, not the display form, so AllWordsBwho
                    ' receives its exact key.
                    MostUsedWord &= "<td class=""hicell"">" & AssNickUlr(CStr(AllWordsBwho(TempNickes(Bytesread - 1)))) & "</td>" & vbCrLf
                    MostUsedWord &= "</tr>" & vbCrLf
                Next
                MostUsedWord &= "</table>" & vbCrLf
                MostUsedWord &= "   <br />" & vbCrLf
                Html &= MostUsedWord
            Catch ex As Exception
                DebugText(CStr(Now) & "  Could not include most used word!")
            End Try
        End If
#End Region

#Region " Most used urls "
        If Stats_Most_Ulr Then
            Dim MostUsedUrl As String
            Dim TempNickes As String()
            Dim TempSort As Long()
            Try
                ' Nothing is written when no URL has been seen.
                If UlrNick.Count > 0 Then
                    Bytesread = 0
                    ' UlrUses maps a URL key to its use count, sorted below into descending order.
                    ReDim TempNickes(UlrUses.Count - 1)
                    ReDim TempSort(UlrUses.Count - 1)
                    sKeyVal = UlrUses.GetEnumerator()
                    While sKeyVal.MoveNext()
                        TempNickes(Bytesread) = sKeyVal.Key
                        TempSort(Bytesread) = sKeyVal.Value
                        Bytesread = Bytesread + 1
                    End While
                    Array.Sort(TempSort, TempNickes)
                    Array.Reverse(TempSort)
                    Array.Reverse(TempNickes)

                    'Hash top referenced URLs
                    MostUsedUrl = "   <table width=""830"" cellpadding=""1"" cellspacing=""0"" border=""0"">"
                    MostUsedUrl &= "    <tr>"
                    MostUsedUrl &= "     <td class=""headlinebg"">"
                    MostUsedUrl &= "      <table width=""100%"" cellpadding=""2"" cellspacing=""0"" border=""0"">"
                    MostUsedUrl &= "       <tr>"
                    MostUsedUrl &= "        <td class=""headtext"">Most referenced URLs</td>"
                    MostUsedUrl &= "       </tr>"
                    MostUsedUrl &= "      </table>"
                    MostUsedUrl &= "     </td>"
                    MostUsedUrl &= "    </tr>"
                    MostUsedUrl &= "   </table>"
                    MostUsedUrl &= "<table border=""0"" width=""834""><tr>"
                    MostUsedUrl &= "<td>&nbsp;</td><td class=""tdtop""><b>URL</b></td>"
                    MostUsedUrl &= "<td class=""tdtop""><b>Number of Uses</b></td>"
                    MostUsedUrl &= "<td class=""tdtop""><b>Last Used by</b></td></tr>"


                    For Bytesread = 0 To TempNickes.Length - 1
                        ' At most TopStats rows are written; the printed rank is the zero-based
                        ' index plus one.
                        If Bytesread >= TopStats Then Exit For

                        MostUsedUrl &= "<tr><td class=""hirankc"">" & Bytesread + 1 & "</td>"
                        ' OrgUlr maps the key to the URL text, which is escaped and used both as
                        ' the link target and as the link text.
                        MostUsedUrl &= "<td class=""hicell""><a href=" & Chr(34) & EncodeHtml(CStr(OrgUlr(TempNickes(Bytesread)))) & Chr(34) & ">" & EncodeHtml(CStr(OrgUlr(TempNickes(Bytesread)))) & "</a></td>"
                        MostUsedUrl &= "<td class=""hicell"">" & CStr(TempSort(Bytesread)) & "</td>"
                        ' UlrNick gives the nick stored for this URL key, shown linked when that
                        ' nick has a URL of its own.
                        MostUsedUrl &= "<td class=""hicell"">" & AssNickUlr(CStr(UlrNick(TempNickes(Bytesread)))) & "</td>"
                        MostUsedUrl &= "</tr>"
                    Next

                    MostUsedUrl &= "</table>"

                    MostUsedUrl &= "   <br />"
                    Html &= MostUsedUrl
                End If
            Catch ex As Exception
                ' Unlike the other sections, this one also logs the exception message and stack
                ' trace.
                DebugText(CStr(Now) & "  Could not include most refered ulr! " & ex.Message & ex.StackTrace)
            End Try
        End If
#End Region

#Region " Save HTML File "

        ' Total is the sum taken at the start, so the reuse of the ranking arrays in later
        ' sections does not affect it.
        Html &= "   &nbsp;<p>Total number of lines: " & Total & "<br /><br />" & vbCrLf
        Html &= "<span class=""small"">" & vbCrLf
        Html &= "Stats generated by <a href=""http://dcstats.example/"">ObsaLio DC Stats</a>" & vbCrLf
        Html &= "v2.3.1 Beta<br />" & vbCrLf
        Html &= "written in vb.net by ObsaLio.<br />" & vbCrLf
        Html &= "This program originates from <a href=""http://pisg.sourceforge.net/"">pisg</a>, a IRC stats generator by <a href=""http://pisg-author.example/"">Lars Holmgaard</a>.</span></div>" & vbCrLf
        Html &= "</body>" & vbCrLf
        Html &= "</html>"


        ' The page is saved first. Local publishing and the FTP upload run afterwards, each only
        ' when its flag is set.
        SaveFile(Html)
        If SaveLocalHTM Then LocalPublishHtml()

        If UpFtp Then UploadFTP()

        ' This note is reached only if saving, publishing and uploading did not raise, since none
        ' of them is inside a Try here.
        DebugText(CStr(Now) & " Stats generation finished!")

#End Region

    End Sub


#End Region

End Class
