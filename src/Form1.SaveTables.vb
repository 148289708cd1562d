' Writes the form's collected statistics to disk as binary files, one per table, in a data folder
' under the program's startup directory that is named by the caller. SaveTables first makes sure
' that folder exists. It then packs five single values into one Hashtable and serializes it, and
' after that serializes 23 further form fields one at a time. Every step sits in its own Try
' block, so a failure shows a modal error box and the method goes on to the next file. The fields
' it reads are form state shared with the rest of the class, and each must hold a serializable
' object when this runs, or BinaryFormatter throws and that file is reported as not saved.
Imports System.IO
Imports System.Runtime.Serialization.Formatters.Binary

Partial Public Class Form1
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Word table saved as stats_AllWordsBwho.dat. It starts as an empty Hashtable with each form
    ''' instance, so if nothing adds entries before SaveTables runs, the file holds an empty table
    ''' rather than being skipped.
    ''' </summary>
    Dim AllWordsBwho As New Hashtable

    ''' <summary>
    ''' name picks the subfolder, so each name keeps its own set of files. For example, name "chan"
    ''' puts every file in StartupPath\chan\data\stats_*.dat. Every save step's exceptions are
    ''' caught inside, so callers learn of failures only through the message boxes, and a call can
    ''' end with some files rewritten and others not.
    ''' </summary>
    Public Sub SaveTables(ByVal name As String)

        '---------------------------vars-------------------------
        Try
            If Not Directory.Exists(Application.StartupPath & "\" & name & "\" & "data") Then
                ' Directory.CreateDirectory also creates the name folder if it is missing, so this
                ' one call builds the whole StartupPath\name\data path.
                Directory.CreateDirectory(Application.StartupPath & "\" & name & "\" & "data")
            End If
        Catch e As Exception
            ' Processing continues after this box. Each later save then targets a folder that may
            ' not exist, and each shows its own error if its file cannot be created.
            MessageBox.Show("Could not create data directory!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        Try
            ' The five single values are bundled into one table so they share one file. The string
            ' keys are the only way to find each value inside the saved table, so renaming a key
            ' changes what anyone reading stats_vars.dat must look up.
            Dim StatsVars As New Hashtable
            ' Hashtable.Add throws on a duplicate key. The five keys here are distinct, so a sixth
            ' value needs a new key or the whole stats_vars.dat save fails into the catch below.
            StatsVars.Add("lastNick", lastNick)
            StatsVars.Add("lastNickCount", lastNickCount)
            StatsVars.Add("StartDay", StartDay)
            StatsVars.Add("EndDay", EndDay)
            StatsVars.Add("OldlineCount", OldlineCount)

            ' The old file is removed first because FileMode.CreateNew on the next line throws
            ' IOException when the file already exists. The delete runs before serialization, so
            ' if writing then fails, the previous stats_vars.dat is already gone and cannot be
            ' recovered from here.
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_vars.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_vars.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_vars.dat", FileMode.CreateNew)
            ' BinaryFormatter writes the whole object graph reachable from StatsVars. Every value
            ' stored in it must therefore be of a serializable type, or Serialize throws
            ' SerializationException and the catch reports this file as not saved.
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, StatsVars)
            ' Close flushes buffered bytes and releases the file handle, so the next save can
            ' delete the file and a reader can open it.
            Stream.Close()
        Catch e As Exception
            ' Any exception from the delete, open, serialize or close steps lands here, such as a
            ' locked file or a missing folder. Only this one file is skipped; the remaining tables
            ' are still attempted.
            MessageBox.Show("Could not save stats_vars.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- ActiveTimes -------------------------
        Try
            ' Same delete-then-CreateNew pattern as stats_vars.dat. Every table below repeats it
            ' with its own file name: stats_ followed by the field name.
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_ActiveTimes.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_ActiveTimes.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_ActiveTimes.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            ' The field is written as whatever object it holds at the moment of the call, so later
            ' changes to ActiveTimes do not reach this file until SaveTables runs again.
            Formatter.Serialize(Stream, ActiveTimes)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_ActiveTimes.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- AllWordsBwho -------------------------
        Try
            ' This path is built with an extra separate "\" piece, but it joins to the same
            ' StartupPath\name\data\ folder and file naming as the other tables.
            If File.Exists(Application.StartupPath & "\" & name & "\" & "data\" & "stats_AllWordsBwho.dat") Then File.Delete(Application.StartupPath & "\" & name & "\" & "data\" & "stats_AllWordsBwho.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\" & "data\" & "stats_AllWordsBwho.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            ' Unlike the other tables, this one is the field declared at the top of this file.
            Formatter.Serialize(Stream, AllWordsBwho)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_AllWordsBwho.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- Nickes -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_Nickes.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_Nickes.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_Nickes.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            ' Nickes is serialized whole in one call, so every entry it holds must be serializable
            ' or the entire file fails, not just the bad entry.
            Formatter.Serialize(Stream, Nickes)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_Nickes.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- lastSeen -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_lastSeen.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_lastSeen.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_lastSeen.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, lastSeen)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_lastSeen.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- LastQoute -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_LastQoute.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_LastQoute.dat")
            ' The file name keeps the field's spelling, LastQoute, so any code that reads the file
            ' back must use that exact name.
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_LastQoute.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, LastQoute)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_LastQoute.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- WordCount -------------------------
        Try
            ' WordCount, LineCount and CharCount each go to a separate file. A failure on one
            ' leaves the other two written by this call.
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_WordCount.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_WordCount.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_WordCount.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, WordCount)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_WordCount.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- LineCount -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_LineCount.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_LineCount.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_LineCount.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, LineCount)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_LineCount.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- CharCount -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_CharCount.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_CharCount.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_CharCount.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, CharCount)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_CharCount.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- Questions -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_Questions.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_Questions.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_Questions.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            ' Every Serialize call writes a complete new file. Nothing is appended, so each file
            ' reflects only the table's contents at this moment.
            Formatter.Serialize(Stream, Questions)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_Questions.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- Yells -------------------------
        Try
            ' Example of partial saving: if stats_Yells.dat is locked by another process,
            ' File.Delete throws and this box appears. HSm through FetishCount are still written,
            ' so stats_Yells.dat keeps its contents from an earlier save while the files after it
            ' are current.
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_Yells.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_Yells.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_Yells.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, Yells)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_Yells.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- HSm -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_HSm.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_HSm.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_HSm.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            ' HSm and SSm are saved in separate Try blocks, so either one can fail without
            ' affecting the other.
            Formatter.Serialize(Stream, HSm)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_HSm.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- SSm -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_SSm.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_SSm.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_SSm.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, SSm)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_SSm.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- AllWords -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_AllWords.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_AllWords.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_AllWords.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, AllWords)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_AllWords.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- UlrNick -------------------------
        Try
            ' UlrNick, UlrUses and OrgUlr are written back to back but in separate Try blocks.
            ' After a failure, one may be missing or older while the other two are current.
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_UlrNick.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_UlrNick.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_UlrNick.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, UlrNick)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_UlrNick.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- UlrUses -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_UlrUses.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_UlrUses.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_UlrUses.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, UlrUses)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_UlrUses.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- OrgUlr -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_OrgUlr.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_OrgUlr.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_OrgUlr.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, OrgUlr)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_OrgUlr.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- Actions -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_Actions.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_Actions.dat")
            ' If the delete above succeeded but this open fails, stats_Actions.dat is left absent,
            ' not old. The message box looks the same in both cases.
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_Actions.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, Actions)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_Actions.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- ActionsCount -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_ActionsCount.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_ActionsCount.dat")
            ' Actions and ActionsCount are written as two independent files, so nothing here keeps
            ' them consistent with each other if only one save succeeds.
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_ActionsCount.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, ActionsCount)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_ActionsCount.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- InArow -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_InArow.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_InArow.dat")
            ' FileMode.CreateNew needs the data folder to exist. If the directory step at the top
            ' failed, this open throws DirectoryNotFoundException and falls to the catch below.
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_InArow.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, InArow)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_InArow.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- Slaps -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_Slaps.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_Slaps.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_Slaps.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            ' Slaps and SlapsCount, like the other paired tables, each get their own file and
            ' their own failure message.
            Formatter.Serialize(Stream, Slaps)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_Slaps.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- SlapsCount -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_SlapsCount.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_SlapsCount.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_SlapsCount.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, SlapsCount)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_SlapsCount.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- Fetish -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_Fetish.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_Fetish.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_Fetish.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            ' The tables are always attempted in this fixed order, so when several fail, the error
            ' boxes appear in the same order as the blocks in this method.
            Formatter.Serialize(Stream, Fetish)
            Stream.Close()
        Catch e As Exception
            MessageBox.Show("Could not save stats_Fetish.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
        '--------------------------- FetishCount -------------------------
        Try
            If File.Exists(Application.StartupPath & "\" & name & "\data\" & "stats_FetishCount.dat") Then File.Delete(Application.StartupPath & "\" & name & "\data\" & "stats_FetishCount.dat")
            Dim Stream As New FileStream(Application.StartupPath & "\" & name & "\data\" & "stats_FetishCount.dat", FileMode.CreateNew)
            Dim Formatter As New BinaryFormatter
            Formatter.Serialize(Stream, FetishCount)
            Stream.Close()
        Catch e As Exception
            ' This is the last step. After it, the method returns normally whether every file was
            ' saved or all failed; the dismissed message boxes are the only record of which tables
            ' were not written.
            MessageBox.Show("Could not save stats_FetishCount.dat!", "Error", MessageBoxButtons.OK, MessageBoxIcon.Stop)
        End Try
    End Sub

End Class
