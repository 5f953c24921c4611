Imports System.Collections.Generic
Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Text.RegularExpressions
Imports System.Windows.Forms
Imports Xunit

''' <summary>
''' The race job end to end: a configured start of the tool, then the game stand-in driving a
''' path of two laps over three sector lines; run twice on one folder, the second time in
''' logging mode 2. Expected times are worked out here from the path.
''' </summary>
Public Class RaceTests
    Private Const TrackID As String = "5551234"
    Private Const NoRecordVoice As Integer = 3, Volume As Integer = 70
    ' A 1600 x 1000 track gives a 184 x 115 minimap whose top-left corner is at (1108, 129).
    Private Const MinimapLeft As Integer = 1108, MinimapTop As Integer = 129, CentreX As Integer = 92, CentreY As Integer = 57, Radius As Integer = 40
    Private Const NoRecord As Long = 90000000

    ''' <summary>
    ''' A circle on the minimap: standing at -40 degrees for 0.5 s, setting off, then each sector
    ''' of 120 degrees (from 0) at its own step in degrees per tenth, and 30 degrees beyond.
    ''' </summary>
    Private Shared Function DrivePath(ParamArray iSectorSteps() As Integer) As List(Of Point)
        Dim dAngles As New List(Of Double) From {-40, -40, -40, -40, -40, -38, -34}
        Dim dAngle As Double = -34
        Dim tLegs As New List(Of Integer()) From {New Integer() {0, 6}}
        For i As Integer = 0 To iSectorSteps.Length - 1
            tLegs.Add(New Integer() {120 * (i + 1), iSectorSteps(i)})
        Next
        tLegs.Add(New Integer() {120 * iSectorSteps.Length + 30, 6})
        For Each iLeg As Integer() In tLegs
            While dAngle < iLeg(0)
                dAngle += iLeg(1)
                dAngles.Add(dAngle)
            End While
        Next
        Return dAngles.Select(Function(d) New Point(MinimapLeft + CInt(Math.Round(CentreX + Radius * Math.Cos(d * Math.PI / 180))), MinimapTop + CInt(Math.Round(CentreY + Radius * Math.Sin(d * Math.PI / 180))))).ToList()
    End Function

    ''' <summary>Radial sector lines at 0, 120 and 240 degrees, in track.png pixels.</summary>
    Private Shared Function SectorLines() As Integer()()
        Return {0, 120, 240}.Select(Function(iDegrees) {30, 50}.SelectMany(Function(r) {
            CInt(Math.Round((CentreX + r * Math.Cos(iDegrees * Math.PI / 180)) * 1600 / 184)),
            CInt(Math.Round((CentreY + r * Math.Sin(iDegrees * Math.PI / 180)) * 1000 / 115))}).ToArray()).ToArray()
    End Function

    ''' <summary>
    ''' The crossing stamps in 1/10000 s, as the tool takes them: the step from position k - 1
    ''' to k is tested against the next line only, from k = 3 (the car stands still before) to
    ''' the last step before the clock stops; a crossing at fraction f is stamped (k + f) / 10 s.
    ''' </summary>
    Private Shared Function CrossingStamps(ByVal tPath As List(Of Point)) As List(Of Long)
        Dim dLines = SectorLines().Select(Function(v) New Double() {CSng(v(0)) * 184 / 1600, CSng(v(1)) * 115 / 1000, CSng(v(2)) * 184 / 1600, CSng(v(3)) * 115 / 1000}).ToArray()
        Dim lStamps As New List(Of Long)
        Dim iNext As Integer = 0
        For k As Integer = 3 To tPath.Count - 2
            Dim x0 As Double = tPath(k - 1).X - MinimapLeft, y0 As Double = tPath(k - 1).Y - MinimapTop
            Dim dx As Double = tPath(k).X - tPath(k - 1).X, dy As Double = tPath(k).Y - tPath(k - 1).Y
            Dim l() As Double = dLines(iNext)
            Dim ex As Double = l(2) - l(0), ey As Double = l(3) - l(1)
            Dim dDenominator As Double = dx * ey - dy * ex
            Dim f As Double = ((l(0) - x0) * ey - (l(1) - y0) * ex) / dDenominator
            Dim g As Double = ((l(0) - x0) * dy - (l(1) - y0) * dx) / dDenominator
            If f >= 0 AndAlso f <= 1 AndAlso g >= 0 AndAlso g <= 1 Then
                lStamps.Add(CLng(Math.Round(10000 * (k + f) / 10)))
                iNext = (iNext + 1) Mod dLines.Length
            End If
        Next
        Return lStamps
    End Function

    Private Shared Sub AssertNear(ByVal lExpected As Long, ByVal sSeconds As String, Optional ByVal lTolerance As Long = 3)
        Dim lActual As Long = CLng(Math.Round(Double.Parse(sSeconds, Globalization.CultureInfo.InvariantCulture) * 10000))
        Assert.True(Math.Abs(lActual - lExpected) <= lTolerance, "expected " & lExpected & ", logged " & sSeconds)
    End Sub

    ''' <summary>
    ''' Checks each "+ LLL SS lap sector diff" log line against the stamps, keeping the bests as
    ''' the tool does; returns per sector time whether it was a record.
    ''' </summary>
    Private Shared Function CheckCrossingLines(ByVal sLog As String, ByVal lStamps As List(Of Long), ByVal lBests() As Long) As List(Of Boolean)
        Dim tLines As MatchCollection = Regex.Matches(sLog, "\+ (\d{3}) (\d{2}) (\d+\.\d{3}) (\d+\.\d{4}) (.*?) ?\[%CrossedSector")
        Assert.Equal(lStamps.Count - 1, tLines.Count)
        Dim bRecords As New List(Of Boolean)
        For c As Integer = 1 To lStamps.Count - 1
            Dim tLine As Match = tLines(c - 1)
            Dim iSector As Integer = (c - 1) Mod 3
            Assert.Equal((c - 1) \ 3 + 1, CInt(tLine.Groups(1).Value))
            Assert.Equal(iSector + 1, CInt(tLine.Groups(2).Value))
            AssertNear(lStamps(c) - lStamps(c - 1 - iSector), tLine.Groups(3).Value, 8)
            Dim lTime As Long = lStamps(c) - lStamps(c - 1)
            AssertNear(lTime, tLine.Groups(4).Value)
            Dim sDiff As String = tLine.Groups(5).Value
            bRecords.Add(lTime < lBests(iSector))
            If lTime >= lBests(iSector) Then
                Assert.Matches("^\+\d\.\d{4}$", sDiff)
                AssertNear(lTime - lBests(iSector), sDiff.Substring(1))
            ElseIf lBests(iSector) = NoRecord Then
                Assert.Equal("", sDiff)
            Else
                Assert.Matches("^-\d\.\d{4} PB$", sDiff)
                AssertNear(lBests(iSector) - lTime, sDiff.Substring(1, 6))
            End If
            lBests(iSector) = Math.Min(lBests(iSector), lTime)
        Next
        Return bRecords
    End Function

    ''' <summary>Each sector time reached espeak-ng in order, with its voice and the volume.</summary>
    Private Shared Sub CheckSpeech(ByVal sEspeakLog As String, ByVal lStamps As List(Of Long), ByVal bRecords As List(Of Boolean), ByVal iRecordVoice As Integer)
        Dim sLanguages() As String = StartTests.EspeakLanguages()
        Dim sCalls As New Queue(Of String)(File.ReadAllLines(sEspeakLog).Where(Function(s) s.StartsWith("-v ")))
        For i As Integer = 0 To bRecords.Count - 1
            If bRecords(i) AndAlso iRecordVoice = -1 Then Continue For
            Dim tCall As Match = Regex.Match(sCalls.Dequeue(), "^-v (\S+) -a (\d+) (\d+\.\d\d)$")
            Assert.True(tCall.Success, tCall.Value)
            Assert.Equal(sLanguages(If(bRecords(i), iRecordVoice, NoRecordVoice)), tCall.Groups(1).Value)
            Assert.Equal(Volume.ToString(), tCall.Groups(2).Value)
            AssertNear(lStamps(i + 1) - lStamps(i), tCall.Groups(3).Value, 60)
        Next
        Assert.Empty(sCalls)
    End Sub

    Private Shared Sub LayRun(ByVal h As Harness, ByVal iLoggingMode As Integer, ByVal iRecordVoice As Integer, ByVal tPath As List(Of Point))
        Directory.CreateDirectory(h.ToolFile("sectors"))
        File.WriteAllLines(h.ToolFile("config.txt"), {"#borders", "4", "6", "20", "10", "#content", Path.Combine(h.Folder, "content"),
            "#track", TrackID, "#logging", iLoggingMode.ToString(), "#voice", NoRecordVoice.ToString(), "#record voice", iRecordVoice.ToString(), "#volume", Volume.ToString()})
        File.WriteAllLines(h.ToolFile(Path.Combine("sectors", TrackID & ".txt")), SectorLines().Select(Function(v) String.Join(" ", v)))
        File.WriteAllLines(Path.Combine(h.Folder, "path.txt"), tPath.Select(Function(p) p.X & " " & p.Y))
        Harness.LayTrack(Path.Combine(h.Folder, "content"), TrackID)
        File.WriteAllText(Path.Combine(h.Folder, "espeak.log"), "")
        Dim sEspeak As String = Environment.GetEnvironmentVariable("PATH").Split(":"c).Select(Function(d) Path.Combine(d, "espeak-ng")).First(AddressOf File.Exists)
        File.WriteAllText(Path.Combine(h.Folder, "espeak-ng"), "#!/bin/sh" & vbLf & "echo ""$*"" >> '" & Path.Combine(h.Folder, "espeak.log") & "'" & vbLf & "exec '" & sEspeak & "' ""$@""" & vbLf)
        Harness.Run("chmod", "+x """ & Path.Combine(h.Folder, "espeak-ng") & """")
    End Sub

    ''' <summary>Starts the tool, then the game stand-in once the tool is up.</summary>
    Private Shared Function StartRace(ByVal h As Harness) As Process
        Dim iLogs As Integer = If(Directory.Exists(h.ToolFile("logs")), Directory.GetFiles(h.ToolFile("logs")).Length, 0)
        Harness.PointAtNoWindow()
        Dim tTool As Process = h.StartTool(h.Folder)
        Assert.True(Harness.WaitFor(Function() Directory.Exists(h.ToolFile("logs")) AndAlso Directory.GetFiles(h.ToolFile("logs")).Length > iLogs, 60))
        Threading.Thread.Sleep(1000)
        h.StartGame(Path.Combine(h.Folder, "path.txt"))
        Return tTool
    End Function

    ''' <summary>A race run; returns the log once the tool has ended.</summary>
    Private Shared Function Race(ByVal h As Harness, Optional ByVal tWhileRacing As Action = Nothing) As String
        Dim tTool As Process = StartRace(h)
        If tWhileRacing IsNot Nothing Then tWhileRacing()
        Assert.True(tTool.WaitForExit(90000), "the tool did not end when the clock stopped")
        Return File.ReadAllText(Directory.GetFiles(h.ToolFile("logs")).OrderBy(Function(s) File.GetLastWriteTime(s)).Last())
    End Function

    Private Shared Function WindowTree() As String
        Return Harness.Run("xwininfo", "-root -tree")
    End Function

    Private Shared Function Records(ByVal h As Harness) As Long()
        Return File.ReadAllLines(h.ToolFile(Path.Combine("records", "sectors", TrackID & ".txt"))).Select(Function(s) CLng(s.Trim(ChrW(&HFEFF)))).ToArray()
    End Function

    <Fact>
    Public Sub TwoRacesAreTimedAgainstTheRecordsWhichAreSavedSpokenAndUsedByTheNextStart()
        Using h As New Harness()
            ' First run: no records yet, so each sector of lap 1 sets one; lap 2 is faster in
            ' sectors 1 and 3 only.
            Dim tPath As List(Of Point) = DrivePath(6, 6, 6, 7, 5, 8)
            LayRun(h, 1, 5, tPath)
            Dim sWindows As String = ""
            Dim sLog As String = Race(h, Sub() Harness.WaitFor(Function()
                                                                   sWindows = WindowTree()
                                                                   Return sWindows.Contains("""Ultimate Racing 2D 2"": ()  1354x786+0+0") AndAlso Regex.IsMatch(sWindows, "x\d+\+21\+185 [\s\S]*x\d+\+21\+319 ")
                                                               End Function, 20))
            Assert.Contains("""Ultimate Racing 2D 2"": ()  1354x786+0+0", sWindows)
            Assert.Matches("x\d+\+21\+185 [\s\S]*x\d+\+21\+319 ", sWindows)
            Assert.Contains("- Size: 1600 x 1000", sLog)
            Assert.Contains("- 184 x 115", sLog)
            Assert.Contains("08c) Sectors loaded: 3", sLog)
            Assert.Contains("- " & String.Join(" ", SectorLines()(1)), sLog)
            Assert.Contains("- Creating sectorrecords.txt", sLog)
            Dim lStamps As List(Of Long) = CrossingStamps(tPath)
            Dim lBests() As Long = {NoRecord, NoRecord, NoRecord}
            Dim bRecords As List(Of Boolean) = CheckCrossingLines(sLog, lStamps, lBests)
            Assert.Equal({True, True, True, True, False, True}, bRecords)
            CheckSpeech(Path.Combine(h.Folder, "espeak.log"), lStamps, bRecords, 5)
            Dim lSaved() As Long = Records(h)
            Assert.Equal(3, lSaved.Length)
            For i As Integer = 0 To 2
                Assert.InRange(lSaved(i), lBests(i) - 3, lBests(i) + 3)
            Next
            Assert.True(File.Exists(h.ToolFile(Path.Combine("cropdata", "arrGameStateRacingTimeCharDotOffsetX.txt"))))

            ' Second run, in logging mode 2 with no record voice, compared with the saved
            ' records: a record in sector 1, slower in sectors 2 and 3, then records in 2 and 3.
            tPath = DrivePath(8, 5, 6, 6, 7, 9)
            LayRun(h, 2, -1, tPath)
            sLog = Race(h)
            Assert.Contains("15) Loading Crop Data...", sLog)
            For i As Integer = 0 To 2
                Assert.Contains("- Sector 0" & (i + 1) & ": " & (lSaved(i) / 10000).ToString("0.0000", Globalization.CultureInfo.InvariantCulture), sLog)
            Next
            lStamps = CrossingStamps(tPath)
            lBests = lSaved
            bRecords = CheckCrossingLines(sLog, lStamps, lBests)
            Assert.Equal({True, False, False, False, True, True}, bRecords)
            CheckSpeech(Path.Combine(h.Folder, "espeak.log"), lStamps, bRecords, -1)
            Dim lSecondSaved() As Long = Records(h)
            For i As Integer = 0 To 2
                Assert.InRange(lSecondSaved(i), lBests(i) - 3, lBests(i) + 3)
            Next
            Assert.Contains(") v=", sLog)
            Assert.Contains("24) Tool Closing", sLog)
            ' Saved under names that start with "UR2D 2 Sector Tool files\logs\", in the tool's folder.
            Dim sImages() As String = Directory.GetFiles(Path.Combine(h.Folder, "tool"), "*.png")
            Dim sClockStopped As String = TimeSpan.FromSeconds((tPath.Count - 1) / 10).ToString("m\.ss\.ff")
            Assert.Contains(sImages, Function(s) s.EndsWith(" after  cropTenth at Gameframe " & sClockStopped & ".png"))
            Assert.Contains(sImages, Function(s) s.EndsWith(" last imgCropTimeArea.png"))
            Assert.Contains(sImages, Function(s) s.EndsWith(" Tenth at Gameframe " & ((tPath.Count - 1) * 6).ToString() & ".png"))
        End Using
    End Sub

    <Fact>
    Public Sub WithoutSectorLinesTheToolWaitsThroughTheRaceForThem()
        Using h As New Harness()
            LayRun(h, 1, 5, DrivePath(6, 6, 6))
            File.Delete(h.ToolFile(Path.Combine("sectors", TrackID & ".txt")))
            Dim tTool As Process = StartRace(h)
            Assert.True(Harness.WaitFor(Function() WindowTree().Contains("""Ultimate Racing 2D 2"""), 20))
            Assert.True(Harness.WaitFor(Function() Not WindowTree().Contains("""Ultimate Racing 2D 2"""), 60))
            Assert.False(tTool.HasExited)
            Assert.False(File.Exists(h.ToolFile(Path.Combine("records", "sectors", TrackID & ".txt"))))
        End Using
    End Sub

    <Fact>
    Public Sub SpaceOnTheSectorDataListSavesAScreenshotInLoggingMode2()
        Using h As New Harness()
            LayRun(h, 2, 5, DrivePath(6, 6, 6))
            StartRace(h)
            Assert.True(Harness.WaitFor(Function() Regex.IsMatch(WindowTree(), "x\d+\+21\+319 "), 20))
            ' Before the race: the overlay raised over the game, a click on the data list, Space.
            Harness.Run("xdotool", "search --name ""^UR2D Sector Tool$"" windowraise mousemove 100 350 click 1 windowfocus sleep 0.3 key space")
            Dim sShots() As String = {}
            Assert.True(Harness.WaitFor(Function()
                                            sShots = Directory.GetFiles(Path.Combine(h.Folder, "tool"), "* screenshot.png")
                                            Return sShots.Length = 1
                                        End Function, 10))
            ' Named into the logs folder like the tool's other images (on Linux a name with backslashes).
            Assert.StartsWith("UR2D 2 Sector Tool files\logs\", sShots(0).Substring(Path.Combine(h.Folder, "tool").Length + 1))
            Threading.Thread.Sleep(2000)
            Using tShot As New Bitmap(sShots(0))
                Assert.Equal(Screen.PrimaryScreen.Bounds.Size, tShot.Size)
            End Using
        End Using
    End Sub
End Class
