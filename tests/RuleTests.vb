Imports System.Drawing
Imports UR2D_Screen_Grab
Imports Xunit

''' <summary>The rules that sector timing rests on, called on Form1 as the tool holds them.</summary>
Public Class RuleTests
    Private ReadOnly tForm As New Form1()

    <Fact>
    Public Sub LineIntersectionGivesTheCrossingPointAndMissesSegmentsThatDoNotMeet()
        Dim x, y As Single
        Assert.True(tForm.get_line_intersection(0, 0, 10, 0, 4, -5, 4, 5, x, y))
        Assert.Equal(4.0F, x)
        Assert.Equal(0.0F, y)
        ' The step ends short of the line, and a parallel line never meets it.
        Assert.False(tForm.get_line_intersection(0, 0, 3, 0, 4, -5, 4, 5, x, y))
        Assert.False(tForm.get_line_intersection(0, 0, 10, 0, 0, 1, 10, 1, x, y))
    End Sub

    ''' <summary>A 9 x 9 bitmap: a red plus sign at (4,4) inside a black square ring, on white.</summary>
    Private Shared Function RedInBlack() As Bitmap
        Dim tImage As New Bitmap(9, 9)
        For x As Integer = 0 To 8
            For y As Integer = 0 To 8
                Dim iRing As Integer = Math.Max(Math.Abs(x - 4), Math.Abs(y - 4))
                tImage.SetPixel(x, y, If(iRing <= 1, Color.Red, If(iRing = 2, Color.Black, Color.White)))
            Next
        Next
        Return tImage
    End Function

    <Fact>
    Public Sub RedCircleClosedMarksAnAreaClosedByBlackAndRejectsOneThatLeaks()
        Dim tImage As Bitmap = RedInBlack()
        Dim iMarks(9, 9) As UShort
        Assert.True(tForm.RedCircleClosed(4, 4, iMarks, tImage))
        Assert.Equal(2US, iMarks(3, 3))
        Assert.Equal(2US, iMarks(5, 4))
        Assert.Equal(1US, iMarks(2, 4))
        Assert.Equal(1US, iMarks(2, 2))
        Assert.Equal(0US, iMarks(0, 0))
        ' A gap in the rim next to the red area lets it leak.
        tImage.SetPixel(2, 4, Color.White)
        Dim iLeakMarks(9, 9) As UShort
        Assert.False(tForm.RedCircleClosed(4, 4, iLeakMarks, tImage))
    End Sub

    <Fact>
    Public Sub RedCircleClosedRejectsAnAreaThatReachesTheBitmapEdgeAndRaisesTheBoundsFlag()
        ' A red pixel at column 0 and one at the last column, each closed by black inside the bitmap.
        For Each x As Short In {0S, 4S}
            Dim tImage As New Bitmap(5, 5)
            Using tGraphics As Graphics = Graphics.FromImage(tImage)
                tGraphics.Clear(Color.Black)
            End Using
            tImage.SetPixel(x, 2, Color.Red)
            Dim iMarks(5, 5) As UShort
            tForm.bErrorInFunctionRedCircleClosedOutOfBounds = False
            Assert.False(tForm.RedCircleClosed(x, 2, iMarks, tImage))
            Assert.True(tForm.bErrorInFunctionRedCircleClosedOutOfBounds)
        Next
    End Sub

    <Fact>
    Public Sub GameFramesFormatAsMinutesSecondsAndHundredthsInEachType()
        Assert.Equal("1:15.50", tForm.getTimeStringByGameFrame(4530, 1))
        Assert.Equal("1.15.50", tForm.getTimeStringByGameFrame(4530, 2))
        Assert.Equal("1 15 50", tForm.getTimeStringByGameFrame(4530, 3))
        Assert.Equal("0:59.98", tForm.getTimeStringByGameFrame(3599, 1))
    End Sub
End Class
