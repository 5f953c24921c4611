' Stand-in for the racing game's window, which can't be had here. It is no game: a plain
' Windows Forms window titled "Ultimate Racing 2D 2" that shows only what the overlay reads,
' driven by a path file. Usage: mono GameStandIn.exe PATHFILE, where PATHFILE holds one "x y"
' line per tenth of a second of race time: the centre of the red car marker in window
' coordinates. Phases: menu (3 s, nothing that reads as racing), countdown (1 s: window pixels
' (701,82), (851,86) and (848,93) in the racing colour 193,211,255), race (one path line each
' 0.1 s, with the clock showing that race time), then the clock stops, the window stays 3 s
' and the program exits.
Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Windows.Forms

Public Class GameWindow
    Inherits Form

    Private Const MenuMilliseconds As Integer = 3000, CountdownMilliseconds As Integer = 1000, StayMilliseconds As Integer = 3000
    Private Const MenuState As Integer = -2, CountdownState As Integer = -1
    Private Shared ReadOnly RacingBlue As Color = Color.FromArgb(193, 211, 255)
    ''' <summary>
    ''' Digits 0 to 9, 8 x 16 pixels each, side by side on each row. The clock draws them in the
    ''' racing colour on a dark ground, so that the overlay finds the dot, sees the tenths digit
    ''' change at the pixels it picks, and sees pixel (848,93) leave the racing colour at 0.3 s.
    ''' </summary>
    Private Shared ReadOnly Digits() As String = {
        ".####... ...##... .#####.. .#####.. ....##.. #######. ..####.. #######. .#####.. ..#####.",
        "######.. ..###... ##...##. ##...##. ...###.. #######. .##..##. #######. ##...##. .##...##",
        "##..##.. .####... ##...##. .....##. ...###.. ##...... ##...... .....##. ##...##. ##....##",
        "##..##.. .#.##... .....##. .....##. ..#.##.. ##...... ##...... .....##. ##...##. ##....##",
        "##..##.. ...##... .....##. .....##. ..#.##.. ##...... ##...... ....##.. ##...##. ##....##",
        "##..##.. ...##... .....##. .....##. .#..##.. ##...... ##...... ....##.. ##...##. .##...##",
        "##..##.. ...##... .....##. ..####.. .#..##.. ######.. ######.. ...##... .#####.. ..######",
        "##..##.. ...##... .....##. ..####.. #...##.. #######. #######. ...##... .#####.. ......##",
        "##..##.. ...##... ....##.. .....##. #...##.. .....##. ##...##. ..##.... ##...##. ......##",
        "##..##.. ...##... ....##.. .....##. #...##.. .....##. ##...##. ..##.... ##...##. ......##",
        "##..##.. ...##... ...###.. .....##. ######## .....##. ##...##. ..##.... ##...##. ......##",
        "##..##.. ...##... ...##... .....##. ######## .....##. ##...##. ..##.... ##...##. ......##",
        "##..##.. ...##... ..##.... .....##. ....##.. .....##. ##...##. ..##.... ##...##. ......##",
        "##..##.. ...##... .##..... ##...##. ....##.. ##...##. ##...##. ..##.... ##...##. .##..##.",
        "######.. ...##... #######. .#####.. ....##.. .#####.. .#####.. ..##.... .#####.. ..####..",
        ".####... ...##... #######. ..###... ....##.. ..###... ..###... ..##.... ..###... ...##..."
}
    ''' <summary>Left edges of the clock's characters "M:SS.T"; the overlay crops from x 815, y 82.</summary>
    Private Const MinuteX As Integer = 803, ColonX As Integer = 812, SecondX As Integer = 816, DotX As Integer = 836, TenthX As Integer = 844, ClockY As Integer = 82
    Private ReadOnly tPath As New List(Of Point)
    Private ReadOnly tStopwatch As New Stopwatch()
    Private WithEvents tTimer As New Timer()
    Private iState As Integer = MenuState
    Private hDisplay As IntPtr = IntPtr.Zero
    Private bFocused As Boolean = False

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal sName As IntPtr) As IntPtr
    Private Declare Function XSetInputFocus Lib "libX11.so.6" (ByVal hDisplay As IntPtr, ByVal hWindow As IntPtr, ByVal iRevertTo As Integer, ByVal lTime As IntPtr) As Integer
    Private Declare Function XWarpPointer Lib "libX11.so.6" (ByVal hDisplay As IntPtr, ByVal hSource As IntPtr, ByVal hDestination As IntPtr, ByVal iSourceX As Integer, ByVal iSourceY As Integer, ByVal iSourceWidth As Integer, ByVal iSourceHeight As Integer, ByVal iX As Integer, ByVal iY As Integer) As Integer
    Private Declare Function XGetInputFocus Lib "libX11.so.6" (ByVal hDisplay As IntPtr, ByRef hWindow As IntPtr, ByRef iRevertTo As Integer) As Integer

    Public Shared Sub Main(ByVal sArguments() As String)
        Application.Run(New GameWindow(sArguments(0)))
    End Sub

    Public Sub New(ByVal sPathFile As String)
        For Each sLine As String In File.ReadAllLines(sPathFile)
            Dim sValues() As String = sLine.Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If sValues.Length >= 2 Then tPath.Add(New Point(CInt(sValues(0)), CInt(sValues(1))))
        Next
        Text = "Ultimate Racing 2D 2"
        FormBorderStyle = FormBorderStyle.None
        StartPosition = FormStartPosition.Manual
        Bounds = New Rectangle(200, 150, 1000, 600)
        BackColor = Color.FromArgb(70, 70, 80)
        DoubleBuffered = True
        ResizeRedraw = True
        tTimer.Interval = 5
    End Sub

    Protected Overrides Sub OnShown(ByVal e As EventArgs)
        MyBase.OnShown(e)
        tStopwatch.Start()
        tTimer.Start()
    End Sub

    ''' <summary>
    ''' As a user activating the game: the pointer goes onto the window, which takes the keyboard
    ''' focus; tried on each tick until it is there, since a window not yet shown can't take it.
    ''' </summary>
    Private Sub TakeFocus()
        Dim hFocus As IntPtr, iRevertTo As Integer
        If hDisplay = IntPtr.Zero Then hDisplay = XOpenDisplay(IntPtr.Zero)
        XGetInputFocus(hDisplay, hFocus, iRevertTo)
        bFocused = hFocus = Handle
        If bFocused Then Return
        XWarpPointer(hDisplay, IntPtr.Zero, Handle, 0, 0, 0, 0, Width \ 2, Height \ 2)
        XSetInputFocus(hDisplay, Handle, 2, IntPtr.Zero)
    End Sub

    Private Sub tTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles tTimer.Tick
        If Not bFocused Then TakeFocus()
        Dim lRaceMilliseconds As Long = tStopwatch.ElapsedMilliseconds - MenuMilliseconds - CountdownMilliseconds
        Dim iNewState As Integer
        If lRaceMilliseconds < -CountdownMilliseconds Then
            iNewState = MenuState
        ElseIf lRaceMilliseconds < 0 Then
            iNewState = CountdownState
        ElseIf lRaceMilliseconds < tPath.Count * 100L Then
            iNewState = CInt(lRaceMilliseconds \ 100)
        ElseIf lRaceMilliseconds < tPath.Count * 100L + StayMilliseconds Then
            iNewState = tPath.Count - 1
        Else
            Close()
            Return
        End If
        If iNewState <> iState Then
            iState = iNewState
            Invalidate()
            Update()
        End If
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        Dim g As Graphics = e.Graphics
        Using tMinimap As New SolidBrush(Color.FromArgb(40, 90, 40))
            g.FillRectangle(tMinimap, 980, 129, 312, 360)
        End Using
        If iState = MenuState Then Return
        Using tBlue As New SolidBrush(RacingBlue), tClockGround As New SolidBrush(Color.FromArgb(30, 30, 60))
            g.FillRectangle(tBlue, 690, 78, 40, 20)
            If iState = CountdownState Then
                g.FillRectangle(tBlue, 800, 78, 100, 22)
                DrawMarker(g, tPath(0))
                Return
            End If
            g.FillRectangle(tClockGround, 800, 78, 100, 22)
            DrawDigit(g, tBlue, MinuteX, (iState \ 600) Mod 10)
            g.FillRectangle(tBlue, ColonX, ClockY + 4, 2, 2)
            g.FillRectangle(tBlue, ColonX, ClockY + 10, 2, 2)
            DrawDigit(g, tBlue, SecondX, (iState \ 100) Mod 6)
            DrawDigit(g, tBlue, SecondX + 10, (iState \ 10) Mod 10)
            g.FillRectangle(tBlue, DotX, ClockY + 14, 2, 2)
            DrawDigit(g, tBlue, TenthX, iState Mod 10)
        End Using
        DrawMarker(g, tPath(iState))
    End Sub

    Private Shared Sub DrawDigit(ByVal g As Graphics, ByVal tBrush As Brush, ByVal iLeft As Integer, ByVal iDigit As Integer)
        For iRow As Integer = 0 To 15
            For iColumn As Integer = 0 To 7
                If Digits(iRow).Chars(iDigit * 9 + iColumn) = "#"c Then g.FillRectangle(tBrush, iLeft + iColumn, ClockY + iRow, 1, 1)
            Next
        Next
    End Sub

    ''' <summary>A pure red disc of radius 3 with a black rim, symmetric about its centre.</summary>
    Private Shared Sub DrawMarker(ByVal g As Graphics, ByVal tCentre As Point)
        For dY As Integer = -4 To 4
            For dX As Integer = -4 To 4
                Dim iSquared As Integer = dX * dX + dY * dY
                If iSquared <= 16 Then g.FillRectangle(If(iSquared <= 9, Brushes.Red, Brushes.Black), tCentre.X + dX, tCentre.Y + dY, 1, 1)
            Next
        Next
    End Sub
End Class
