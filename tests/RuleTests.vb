'The rules that counting and the page rest on
Module RuleTests
    Public Sub BanWildcards()
        Dim f As Form = Open()
        Dim b As New Hashtable
        ' The patterns cover a suffix, a prefix, a substring and an exact name. The nicks below
        ' come with angle brackets and mixed case, yet must still match.
        For Each k As String In New String() {"*BOT", "SPAM*", "*OP*", "EXACT"}
            b(k) = k
        Next
        S(f, "Banned", b)
        For Each n As String In New String() {"<HubBot>", "<spammer>", "<TheOPs>", "<exact>"}
            Check(C(f, "IsNickBanned", n), n & " banned")
        Next
        ' "robots" does not end in BOT, "nospam" does not start with SPAM, and "exact1" is not
        ' equal to EXACT.
        For Each n As String In New String() {"<robots>", "<nospam>", "<exact1>", "<alice>"}
            Check(Not C(f, "IsNickBanned", n), n & " not banned")
        Next
    End Sub

    Public Sub PercentagesAndAverages()
        ' 25 / 200 gives 12.5, and 1 / 3 is cut to two decimals, 33.33.
        Check(M("PercentOf", 25, 200) = "12.5" AndAlso M("PercentOf", 1, 3) = "33.33", "percent")
        ' A zero divisor must give "0" rather than an error or infinity.
        Check(M("PercentOf", 1, 0) = "0" AndAlso M("GennemsnitOf", 5, 0) = "0", "nothing to divide by")
        Check(M("GennemsnitOf", 120, 40) = "3", "average")
    End Sub

    Public Sub YellsQuestionsAndSmileysCountOncePerLine()
        Dim pub As String = Nothing
        ' There are seven lines; "*** skipped" is not counted, which leaves 6. Yells are lines
        ' unchanged by upper case and longer than three characters: "HEY YOU", "1234" and the two
        ' smiley lines make 4. "ABC" is too short and "Hey you" changes.
        Dim f As Form = Ready(Join(New String() {"[2026-12-01 09:05] <a> HEY YOU", "[2026-12-01 09:06] <a> 1234", "[2026-12-01 09:07] <a> ABC",
            "[2026-12-01 09:08] <a> Hey you", "[2026-12-01 09:09] <a> :) :-) =D ? ?", "[2026-12-01 09:10] <a> :( :'(", "[2026-12-01 09:11] <a> *** skipped", ""}, vbLf), pub)
        Run(f)
        Dim data As String = Path.Combine("W", "data")
        Check(Load(Path.Combine(data, "stats_LineCount.dat"))("a") = 6, "*** line not counted")
        Check(Load(Path.Combine(data, "stats_Yells.dat"))("a") = 4, "yells: unchanged by upper case and over three characters")
        ' The fifth line has three happy smileys and the sixth has two sad ones, yet each line
        ' adds just one.
        Check(Load(Path.Combine(data, "stats_HSm.dat"))("a") = 1 AndAlso Load(Path.Combine(data, "stats_SSm.dat"))("a") = 1, "smileys once a line")
        ' Two question marks on one line count once.
        Check(Load(Path.Combine(data, "stats_Questions.dat"))("a") = 1, "questions once a line")
    End Sub

    Public Sub UrlKeys()
        Dim f As Form = Open()
        ' Forbidden starts empty, so no URL is kept out.
        S(f, "Forbidden", New Hashtable)
        C(f, "IsUlr", "see www.Example.org/ or HTTP://www.example.org and http:// now", "bob")
        Check(G(f, "UlrUses")("HTTP://WWW.EXAMPLE.ORG") = 2 AndAlso G(f, "UlrUses").Count = 1, "one key for both spellings")
        Check(G(f, "OrgUlr")("HTTP://WWW.EXAMPLE.ORG") = "HTTP://www.example.org" AndAlso G(f, "UlrNick")("HTTP://WWW.EXAMPLE.ORG") = "bob", "last spelling and nick")
        ' Once a forbidden word is found in it, the new URL is not added to the tables.
        G(f, "Forbidden")("EXAMPLE") = 1
        C(f, "IsUlr", "www.example.com", "bob")
        Check(G(f, "UlrUses").Count = 1, "a forbidden word keeps a URL out")
    End Sub
End Module
