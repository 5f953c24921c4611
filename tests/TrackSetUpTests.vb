Imports System.Drawing
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports UR2D_Screen_Grab
Imports Xunit

''' <summary>
''' Track set-up branches that the race runs do not reach, run on Form1 in this process as the
''' tool runs it: tests/run starts the test runner from the tests' folder, so the tool's files
''' lie there (Application.StartupPath), and the overlay itself is the window in front.
''' </summary>
Public Class TrackSetUpTests
    Private Shared ReadOnly sFiles As String = Path.Combine(Application.StartupPath, Harness.ToolFiles)
    Private Shared ReadOnly sSectorLinesFile As String = Path.Combine(sFiles, "sectors", "77.txt")
    Private Shared ReadOnly sRecordsFile As String = Path.Combine(sFiles, "records", "sectors", "77.txt")

    ''' <summary>Fresh tool files for track 77, with records when given, and the pointer over the overlay.</summary>
    Private Shared Sub LayToolFiles(ByVal sRecords() As String)
        If Directory.Exists(sFiles) Then Directory.Delete(sFiles, True)
        Directory.CreateDirectory(Path.Combine(sFiles, "sectors"))
        Directory.CreateDirectory(Path.Combine(sFiles, "records", "sectors"))
        Harness.LayTrack(Path.Combine(sFiles, "content"), "77")
        File.WriteAllLines(Path.Combine(sFiles, "config.txt"), {"#", "8", "8", "31", "8", "#", Path.Combine(sFiles, "content"), "#", "77", "#", "1", "#", "2", "#", "1", "#", "80"})
        If sRecords IsNot Nothing Then File.WriteAllLines(sRecordsFile, sRecords)
        Harness.PointAt(Screen.PrimaryScreen.Bounds.Width \ 2, Screen.PrimaryScreen.Bounds.Height \ 2)
    End Sub

    Private Shared Sub RunTicksUntil(ByVal tCondition As Func(Of Boolean), ByVal iSeconds As Integer)
        Dim tEnd As DateTime = DateTime.Now.AddSeconds(iSeconds)
        While Not tCondition() AndAlso DateTime.Now < tEnd
            Application.DoEvents()
        End While
    End Sub

    Private Shared Function ShownRows(ByVal sRecords() As String) As String()
        Dim sRows() As String
        LayToolFiles(sRecords)
        File.WriteAllLines(sSectorLinesFile, {"100 100 200 200", "300 300 400 300", "500 500 500 600"})
        Using tForm As New Form1()
            tForm.Show()
            Dim tRecords As ListBox = CType(tForm.Controls("ListBoxSectorRecords"), ListBox)
            Dim tData As ListBox = CType(tForm.Controls("ListBoxSectorData"), ListBox)
            RunTicksUntil(Function() tData.Items.Count >= 4, 20)
            ' The overlay in front is no game window, so both lists stay hidden.
            Assert.False(tRecords.Visible)
            Assert.False(tData.Visible)
            Assert.Equal({"Lap S_ Sec_1-S_ Sec_S_ +-ToPB   ..", "--- 01 --.--- -.---", "--- 02 --.--- -.---", "--- 03 --.--- -.---"}, tData.Items.Cast(Of String)().ToArray())
            sRows = tRecords.Items.Cast(Of String)().ToArray()
        End Using
        ' Lets the window's destruction reach the X server, so that no overlay is left on screen.
        Application.DoEvents()
        Return sRows
    End Function

    <Fact>
    Public Sub RecordsShowDashesForASectorWithoutATimeAndASumOnlyWhenEverySectorHasOne()
        Assert.Equal({"S PB:", "1 1.7028", "2 -.---", "3 1.5120", "Sum = --.---"}, ShownRows({"17028", "90000000", "15120"}))
        Assert.Equal({"S PB:", "1 1.7028", "2 2.0063", "3 1.5120", "Sum = 5.2211"}, ShownRows({"17028", "20063", "15120"}))
    End Sub

    <Fact>
    Public Sub RecordsWaitForTheTracksSectorLinesFile()
        LayToolFiles(Nothing)
        Using tForm As New Form1()
            tForm.Show()
            Dim tRecords As ListBox = CType(tForm.Controls("ListBoxSectorRecords"), ListBox)
            RunTicksUntil(Function() False, 3)
            Assert.False(File.Exists(sRecordsFile))
            Assert.Equal({"S PB:"}, tRecords.Items.Cast(Of String)().ToArray())
            ' Once the user has drawn the sector lines, the next ticks load them and their records.
            File.WriteAllLines(sSectorLinesFile, {"100 100 200 200", "300 300 400 300"})
            RunTicksUntil(Function() tRecords.Items.Count >= 4, 20)
            Assert.Equal({"S PB:", "1 -.---", "2 -.---", "Sum = --.---"}, tRecords.Items.Cast(Of String)().ToArray())
            Assert.Equal({"90000000", "90000000"}, File.ReadAllLines(sRecordsFile))
        End Using
        Application.DoEvents()
    End Sub
End Class
