Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Threading
Imports Xunit

Public Class StartTests
    ''' <summary>The voices espeak-ng lists, as "ID: description" lines counted from 0.</summary>
    Public Shared Function EspeakVoices() As String()
        Dim tInfo As New ProcessStartInfo("espeak-ng", "--voices") With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using tProcess As Process = Process.Start(tInfo)
            Dim sRows() As String = tProcess.StandardOutput.ReadToEnd().Split(ControlChars.Lf).Skip(1).Where(Function(s) s.Trim() <> "").ToArray()
            Return sRows.Select(Function(s, i) i.ToString() & ": " & s.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)(3)).ToArray()
        End Using
    End Function

    <Fact>
    Public Sub FirstStartWritesReadmeConfigAndLogAndKeepsPollingWithTheRecordsListShown()
        Using h As New Harness()
            Harness.LeaveFocusNowhere()
            Dim tTool As Process = h.StartTool()
            Assert.True(Harness.WaitFor(Function() Directory.Exists(h.ToolFile("logs")) AndAlso File.Exists(h.ToolFile("config.txt")), 60))
            Thread.Sleep(5000)
            Assert.False(tTool.HasExited)

            Assert.StartsWith("Welcome to", File.ReadAllLines(h.ToolFile("readme.txt"))(0))
            Dim sConfig() As String = File.ReadAllLines(h.ToolFile("config.txt"))
            Assert.Equal({"8", "8", "31", "8"}, sConfig.Skip(1).Take(4).ToArray())
            Assert.Equal("C:\Program Files (x86)\Steam\steamapps\workshop\content\1285230", sConfig(6))
            Assert.Equal({"2948979279", "1", "2", "1", "80"}, {sConfig(8), sConfig(10), sConfig(12), sConfig(14), sConfig(16)})
            Assert.Equal(EspeakVoices(), sConfig.Skip(18).ToArray())
            Dim sLogs() As String = Directory.GetFiles(h.ToolFile("logs"))
            Assert.Single(sLogs)
            Assert.Matches("^log \d{4}( \d\d){5}\.txt$", Path.GetFileName(sLogs(0)))

            ' The "S PB:" list: dark blue with yellow text, where the designer put it.
            Dim tList As New Bitmap(218, 20)
            Graphics.FromImage(tList).CopyFromScreen(12, 60, 0, 0, tList.Size)
            Assert.Equal(Color.DarkBlue.ToArgb(), tList.GetPixel(200, 10).ToArgb())
            Assert.Contains(Enumerable.Range(0, 40).Select(Function(x) tList.GetPixel(x, 12)), Function(c) c.R > 128 AndAlso c.G > 128 AndAlso c.B < 100)
        End Using
    End Sub
End Class
