Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

''' <summary>
''' Starts the tool as its own process through Harness and checks what a first start leaves behind:
''' the readme, the config file, one log file and the records list on screen. The config is checked
''' by line position, and its voice lines are compared against espeak-ng's own voice list.
''' </summary>
Public Class StartTests
    ''' <summary>The columns of espeak-ng's voice list, one array per voice.</summary>
    Private Shared Function EspeakVoiceRows() As String()()
        ' Splits the voice list on line feeds, skips the header row and blank lines, then splits
        ' each row on runs of spaces. A name that contains a space would therefore spread over
        ' several columns.
        Return Harness.Run("espeak-ng", "--voices").Split(ControlChars.Lf).Skip(1).Where(Function(s) s.Trim() <> "").Select(Function(s) s.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)).ToArray()
    End Function

    ''' <summary>The language each voice ID stands for, as espeak-ng -v takes it.</summary>
    Public Shared Function EspeakLanguages() As String()
        ' Column 1 follows the priority column, so the row " 5  en  --/M  English  gmw/en" gives
        ' "en".
        Return EspeakVoiceRows().Select(Function(r) r(1)).ToArray()
    End Function

    <Fact>
    Public Sub FirstStartWritesReadmeConfigAndLogAndKeepsPollingWithTheRecordsListShown()
        Using h As New Harness()
            Harness.PointAtNoWindow()
            Dim tTool As Process = h.StartTool()
            ' Waits up to a minute for the files. The sleep after it then shows that the tool
            ' keeps running, rather than exiting once the files are written.
            Assert.True(Harness.WaitFor(Function() Directory.Exists(h.ToolFile("logs")) AndAlso File.Exists(h.ToolFile("config.txt")), 60))
            Thread.Sleep(5000)
            Assert.False(tTool.HasExited)

            Assert.StartsWith("Welcome to", File.ReadAllLines(h.ToolFile("readme.txt"))(0))
            Dim sConfig() As String = File.ReadAllLines(h.ToolFile("config.txt"))
            ' Values sit between "#" lines, so the defaults are read at indexes 1 to 4 and at
            ' every second line from 6 to 16.
            Assert.Equal({"8", "8", "31", "8"}, sConfig.Skip(1).Take(4).ToArray())
            Assert.Equal("C:\Program Files (x86)\Steam\steamapps\workshop\content\1285230", sConfig(6))
            Assert.Equal({"2948979279", "1", "2", "1", "80"}, {sConfig(8), sConfig(10), sConfig(12), sConfig(14), sConfig(16)})
            Assert.Equal(EspeakVoiceRows().Select(Function(r, i) i.ToString() & ": " & r(3)).ToArray(), sConfig.Skip(18).ToArray())
            Dim sLogs() As String = Directory.GetFiles(h.ToolFile("logs"))
            Assert.Single(sLogs)
            Assert.Matches("^log \d{4}( \d\d){5}\.txt$", Path.GetFileName(sLogs(0)))

            ' The "S PB:" list: dark blue with yellow text, where the designer put it.
            Dim tList As New Bitmap(218, 20)
            ' Copies the screen area starting at (12, 60). Pixel (200, 10) must be the list's
            ' background. Among the first 40 pixels of row 12 there must be a yellowish text pixel
            ' (R and G above 128, B below 100).
            Graphics.FromImage(tList).CopyFromScreen(12, 60, 0, 0, tList.Size)
            Assert.Equal(Color.DarkBlue.ToArgb(), tList.GetPixel(200, 10).ToArgb())
            Assert.Contains(Enumerable.Range(0, 40).Select(Function(x) tList.GetPixel(x, 12)), Function(c) c.R > 128 AndAlso c.G > 128 AndAlso c.B < 100)
        End Using
    End Sub

    <Fact>
    Public Sub FirstStartWithOneVoiceStartsAndNamesThatVoiceForBothAnnouncements()
        Using h As New Harness()
            ' An espeak-ng whose voice list holds one voice.
            File.WriteAllText(Path.Combine(h.Folder, "espeak-ng"), "#!/bin/sh" & vbLf & "echo 'Pty Language Age/Gender VoiceName File Other Languages'" & vbLf & "echo ' 5  en  --/M  English  gmw/en'" & vbLf)
            Harness.Run("chmod", "+x """ & Path.Combine(h.Folder, "espeak-ng") & """")
            Harness.PointAtNoWindow()
            Dim tTool As Process = h.StartTool(h.Folder)
            ' Also stops waiting if the tool exits, so a crash with one voice fails on the
            ' HasExited check without waiting the full minute.
            Assert.True(Harness.WaitFor(Function() tTool.HasExited OrElse File.Exists(h.ToolFile("config.txt")), 60))
            Thread.Sleep(3000)
            Assert.False(tTool.HasExited)
            Dim sConfig() As String = File.ReadAllLines(h.ToolFile("config.txt"))
            ' With one voice, both voice settings fall to index 0, the only valid one, down from
            ' the 1 and 2 seen in the first test.
            Assert.Equal({"0", "0", "80", "0: English"}, {sConfig(12), sConfig(14), sConfig(16), sConfig(18)})
        End Using
    End Sub
End Class
