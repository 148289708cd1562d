'Upload by FTP, against a local pyftpdlib server
Module FtpTests
    ''' <summary>
    ''' The FTP server is the local pyftpdlib process started below, and the upload goes through the
    ''' program's own FTP path. Each later run changes one setting, so every failure case starts
    ''' from a working set.
    ''' </summary>
    Public Sub UploadPutsPageAndImagesAndStopsOnErrors()
        Dim root As String = TempDir()
        Directory.CreateDirectory(Path.Combine(root, "stats"))
        ' The port is drawn at random so that a port left busy by an earlier run is less likely.
        ' The last case relies on port + 1 having no listener.
        Dim port As Integer = New Random().Next(20000, 32000)
        Dim server As Process = Process.Start("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p " & port & " -w -d " & root & " -u user -P pass")
        Try
            ' This gives the Python server time to bind and listen before the first upload
            ' connects; an early connect would fail like an unreachable host.
            Pump(1500)
            Dim pub As String = Nothing
            Dim f As Form = Ready(ChatLog, pub)
            G(f, "CheckBox3").Checked = False
            G(f, "TextBox1").Text = "127.0.0.1:" & port
            G(f, "TextBox2").Text = "user"
            G(f, "TextBox3").Text = "pass"
            G(f, "TextBox4").Text = "/stats"
            G(f, "CheckBox1").Checked = True
            ' The server's closing reply in the log shows that the upload went on past every PUT
            ' to the end of the session.
            Check(Run(f).Contains("221 Goodbye."), "upload ran to its end")
            For Each n As String In New String() {"stats.html", "blue-v.png", "green-v.png", "red-v.png", "yellow-v.png", "favicon.ico"}
                Check(File.Exists(Path.Combine(root, "stats", n)), n & " uploaded")
            Next
            ' A new line makes the next run see changed content, so the page is rebuilt with 14 +
            ' 1 = 15 lines. The old stats.html must be deleted on the server before the new one is
            ' put.
            File.AppendAllText(G(f, "TextBox5").Text, "[2026-12-03 08:00] <grace> new" & vbLf)
            Check(Run(f).Contains("250 Deleted stats.html"), "old page deleted")
            Check(File.ReadAllText(Path.Combine(root, "stats", "stats.html")).Contains("Total number of lines: 15"), "and replaced")
            G(f, "TextBox4").Text = "/nosuch"
            ' The CD to a missing folder gets a 550 reply from the server, and the program stops
            ' the upload on that code.
            Check(Run(f).Contains("Aborting FTP upload: 550"), "a missing path aborts")
            ' The server root must stay empty: a PUT after the failed CD would land in the root
            ' folder.
            Check(Directory.GetFiles(root).Length = 0, "with nothing uploaded")
            G(f, "TextBox4").Text = "/stats"
            G(f, "TextBox3").Text = "wrong"
            ' With the wrong password the server refuses the login with 530, and that reply must
            ' reach the log window.
            Check(Run(f).Contains("530"), "the server's refusal is shown")
            G(f, "TextBox1").Text = "127.0.0.1:" & (port + 1)
            Dim log As String = Run(f)
            ' No one listens on port + 1, so no FTP reply exists and the exception's own message
            ' is shown. The absence of 226 (transfer complete) shows that no file was sent.
            Check(log.Contains("Aborting FTP upload: Unable to connect") AndAlso Not log.Contains("226"), "a server that can't be reached aborts")
        Finally
            ' The server is killed even when a Check throws, so no python3 process is left
            ' listening.
            server.Kill()
        End Try
    End Sub
End Module
