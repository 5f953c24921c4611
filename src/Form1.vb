' Runs a transparent overlay over a racing game window found by its title and resizes that window
' once. Timer ticks load config.txt, the track image size, scaled sector lines and sector records
' from files. Once a racing-state pixel appears, a tick enters an endless UI-thread loop: it
' flood-fills screen captures to find the red minimap marker, waits for the on-screen tenth digit
' to change, advances a 60 fps frame counter by 6 and tests the marker's move against the next
' sector line. Crossings update list boxes and records and are spoken on worker threads.
' ToolClosing saves records and ends the process.
Imports System.Text
Imports System.Runtime.InteropServices
Imports System.Drawing.Color
Imports System.IO
Imports System.Threading

Public Class Form1
    Public fLogPath As String
    ''' <summary>
    ''' Opened by CreateLogFile, which runs in Form1_Load before config.txt is read and so always
    ''' sees the initial mode of 1. Log, ToolClosing and Form1_FormClosed touch it only at mode 1 or
    ''' higher, judged by the mode read later from config.txt.
    ''' </summary>
    Public fLog As StreamWriter
    ''' <summary>
    ''' Logging level from config.txt: 0 writes nothing, 1 enables Log and TLog, 2 adds TLog2 lines
    ''' and the PNG captures saved into the logs folder, and 3 also echoes each logged line to the
    ''' debug output.
    ''' </summary>
    Public iLoggingMode As SByte = 1
    ''' <summary>
    ''' Set just before ToolClosing in the lost-marker branch of the tracking loop, so the capture
    ''' of the failing crop is saved at most once.
    ''' </summary>
    Public bOneTimeScreenshotDone As Boolean = False
    ''' <summary>
    ''' DateTime tick count (100 ns units) taken by StopWatchStart at the top of every tracking
    ''' iteration. The two timeouts in the tenth-digit methods measure from it: 10^6 ticks are 0.1 s
    ''' and 1.5 * 10^6 ticks are 0.15 s.
    ''' </summary>
    Public lStopWatchLogTimeStampStart As Long
    ''' <summary>
    ''' Chooses Timer1's interval in Form1_Load: 1 gives 1 ms, 2 gives 1000 ms, and any other value
    ''' keeps the designer's interval.
    ''' </summary>
    Public bOptionDebugMode As Byte = 1
    ''' <summary>
    ''' Per-step timing of one tracking iteration, indexes 0 to 6. lTimeStamp(0) is set directly at
    ''' the iteration start, and updateTimeStamp(i) fills slot i from the difference to slot i - 1.
    ''' The maxima start at 0.
    ''' </summary>
    Public lTimeStamp(6) As Long, lTimeStampDuration(6) As Long, lTimeStampDurationMin(6) As Long, lTimeStampDurationMax(6) As Long
    ''' <summary>
    ''' Indexes into the SAPI voice list, one for sector times that set no record and one for new
    ''' records; -1 turns that spoken output off. They are read from config.txt, or probed when that
    ''' file is created.
    ''' </summary>
    Public iTTSVoiceIDSectorNoPB As SByte
    Public iTTSVoiceIDSectorPB As SByte
    ''' <summary>
    ''' First voice index whose test speak call succeeded while config.txt was being created; it
    ''' replaces a sector voice that failed the probe.
    ''' </summary>
    Public iTTSVoiceIDBackup As SByte = -1
    Public lTimerTicksCount As Long = 0
    Private Const SWP_NOZORDER As Long = &H4
    Private Const SM_CYBORDER As Integer = 6
    Private Const SM_CYCAPTION As Integer = 4
    ''' <summary>
    ''' Primary screen size. A game window of exactly this outer size counts as fullscreen and is
    ''' never resized, and the overlay form is sized just under it.
    ''' </summary>
    Public iScreenWidth As Integer = Screen.PrimaryScreen.Bounds.Width
    Public iScreenHeight As Integer = Screen.PrimaryScreen.Bounds.Height
    ''' <summary>
    ''' Outer border widths of the game window, read from config.txt as Byte. Added to the 1344 x
    ''' 756 client size, they give the outer size the window is resized to.
    ''' </summary>
    Public iSystemMetricBorderLeft As Byte
    Public iSystemMetricBorderRight As Byte
    Public iSystemMetricBorderTop As Byte
    Public iSystemMetricBorderBottom As Byte
    Public bWindowIsFullscreen As Boolean
    ''' <summary>
    ''' Handle of the game window, kept from the first tick whose window title matched. While it is
    ''' nonzero it is used instead of the foreground window, and the window-relative pixel reads
    ''' target it.
    ''' </summary>
    Public hwndRacing As IntPtr = IntPtr.Zero
    ''' <summary>
    ''' Set after the one resize to the target size; after that, a size mismatch no longer resizes
    ''' the window.
    ''' </summary>
    Public bWindowHasBeenResized As Boolean
    ''' <summary>
    ''' iScreenBigWidth and iScreenBigHeight give the client size the game window is resized to;
    ''' iScreenBigWidth also scales the minimap width by 1344 / 1280.
    ''' </summary>
    Private Const iScreenBigWidth As Integer = 1344, iScreenBigHeight As Integer = 756, iScreenDefaultWidth As Integer = 1152, iScreenDefaultHeight As Integer = 648, iTaskBarHeight As Integer = 95
    Public iScreenCustomWidth As Integer = iScreenBigWidth, iScreenCustomHeight As Integer = iScreenBigHeight
    Public bLandenoWidth As Boolean = False
    Private Const iScreenLandenoWidth As Integer = 1920, iScreenLandenoHeight As Integer = 1200, iScreenRenvevikWidth As Integer = 1600, iScreenRenvevikHeight As Integer = 900
    Public iGameScreenWidth As Short
    Public iGameScreenHeight As Short
    Public iRacingWindowLeft As Short
    Public iRacingWindowTop As Short
    ''' <summary>
    ''' Tested before the racing-state pixel check on each tick, and that check runs only while it
    ''' is False. ThSubCropTimeArea keeps looping while it is True.
    ''' </summary>
    Public bGameStateRacingIndicatorFound As Boolean = False
    ''' <summary>
    ''' Becomes True once track.png has been read, which unlocks the minimap size and sector loading
    ''' steps later in the same tick.
    ''' </summary>
    Public bTrackDetected As Boolean = False
    Public iTrackWidth As Short
    Public iTrackHeight As Short
    ''' <summary>
    ''' Selects the fixed 380 x 380 minimap size; the track loading step sets it to False.
    ''' </summary>
    Public bTrackIsBaseTrack As Boolean
    Public sTrackID As String
    ''' <summary>
    ''' Folder holding one subfolder per track ID, each with the track.png whose pixel size scales
    ''' the sector lines.
    ''' </summary>
    Public sContentFolderPath As String
    Public penYellow As Pen = New Pen(Color.Yellow, 1)
    Public cCropGameStateRacingIndicatorPixel As Drawing.Color
    ''' <summary>
    ''' Game time in frames at 60 per second. The tracking loop starts it at 18 (0.3 s) when the
    ''' timer first moves and adds 6 per tracked tenth; ThSubCropTimeArea also increments it, with
    ''' no locking.
    ''' </summary>
    Public lGameFrame As Long
    ''' <summary>
    ''' Six frames at 60 frames per second make the 0.1 s step of the on-screen tenth digit; both
    ''' the recording step and the sector check use it.
    ''' </summary>
    Private Const iGameFrameRecordingInterval As Byte = 6
    Private Const iGameFrameSectorCheckInterval As Byte = 6
    Private Const iGameFramesPerSecond As Byte = 60
    Public thCropTimeArea As Thread
    Public cCropHundredth As Drawing.Color
    Public cCropTimeAreaPixel As Drawing.Color
    ''' <summary>
    ''' Minimap crop size in screen pixels, derived from the track width in a tick before tracking
    ''' can start. The crop's left edge is 1291 - width + 1, so a width of 239 starts at x 1053.
    ''' </summary>
    Public bMinimapSizeDetected As Boolean = False
    Public iMinimapWidth As Integer = 0
    Public iMinimapHeight As Integer = 0
    ''' <summary>
    ''' Set once the sector file is read and scaled. The racing-state check waits for it, so
    ''' tracking never starts without sector lines.
    ''' </summary>
    Public bSectorsLoaded As Boolean = False
    ''' <summary>
    ''' Sector lines in crossing order, held in track.png pixels as read and in minimap pixels after
    ''' scaling. Index 0 is the line whose first crossing starts timing without closing a sector.
    ''' </summary>
    Public tSectorLine() As CHECKLINE
    ''' <summary>
    ''' Format strings for the records list, the sector data list and speech. Speech keeps two
    ''' decimals, so 12.3456 s is spoken as 12.35.
    ''' </summary>
    Public sSectorRecordsDisplayFormat As String = "0.0000"
    Public sSectorTimeDisplayFormat As String = "0.0000"
    Public sSectorTimeTTSOutputFormat As String = "0.00"
    Public bSectorRecordsLoaded As Boolean = False
    Public sFileNameSectorRecords As String
    ''' <summary>
    ''' Side length of the square crop around the marker, and radius of the point disc built by
    ''' CreateOvalLoopPoints.
    ''' </summary>
    Private Const iCropWidth As Integer = 23
    ''' <summary>
    ''' pOvalLoop has indexes 0 to 1666. CreateOvalLoopPoints writes from index 1 up, so the count
    ''' of integer points with x*x + y*y &lt;= 23*23 must not exceed 1666.
    ''' </summary>
    Private Const iOvalLoopIterations As Integer = 1666
    Public pOvalLoop(iOvalLoopIterations) As POINTOVALLOOP
    ''' <summary>
    ''' Whole-minimap capture used once to find the marker before tracking starts; it is sized from
    ''' iMinimapWidth and iMinimapHeight at that moment.
    ''' </summary>
    Public imgCropMinimapArea As Bitmap
    Public grCropMinimapArea As Drawing.Graphics
    Public imgCompareArea(3) As Bitmap
    Public grCompareArea(3) As Drawing.Graphics
    ''' <summary>
    ''' 23 x 23 capture around the last marker centre, refilled in every tracking iteration and
    ''' searched for the red area.
    ''' </summary>
    Public imgCropRedCircleArea As Bitmap
    Public grCropRedCircleArea As Drawing.Graphics
    Public imgCropTimeHundredthOfASecond As New Drawing.Bitmap(14, 16)
    Public grCropTimeHundredthOfASecond As Drawing.Graphics = Drawing.Graphics.FromImage(imgCropTimeHundredthOfASecond)
    Public lScreenUpdateCount As Long = 0
    ''' <summary>
    ''' Raised by RedCircleClosed when a flood step would leave the bitmap. The tracking loop clears
    ''' it before each fill and closes the tool when it is set afterwards.
    ''' </summary>
    Public bErrorInFunctionRedCircleClosedOutOfBounds As Boolean = False
    Public bRedCircleDetected As Boolean = False
    Public iRedCircleUpdateCropWidth As Byte = iCropWidth
    ''' <summary>
    ''' Marker centre in minimap pixels, measured from the minimap crop's top-left corner. It is a
    ''' weighted mean of the flooded pixels, and the next crop is centred on it.
    ''' </summary>
    Public dRedCircleWeightedMidX As Single
    Public dRedCircleWeightedMidY As Single
    ''' <summary>
    ''' Centre from the previous tenth; together with the current centre it forms the movement
    ''' segment tested against the next sector line.
    ''' </summary>
    Public dRedCircleWeightedMidOldX As Single
    Public dRedCircleWeightedMidOldY As Single
    ''' <summary>
    ''' Sum of the weights of all flooded pixels, with red pixels counting 2 and black rim pixels 1;
    ''' it divides the weighted coordinate sums.
    ''' </summary>
    Public dRedCircleWeightedPixels As Short
    ''' <summary>
    ''' Movement over the last tenth, in minimap pixels.
    ''' </summary>
    Public dRedCircleWeightedMidUpdateX As Single
    Public dRedCircleWeightedMidUpdateY As Single
    ''' <summary>
    ''' Speed in minimap pixels per second: the move is scaled by 10^7 ticks per second over
    ''' lTicksBetweenSyncStarts. A move of 3 pixels with 10^6 ticks gives 30 pixels per second.
    ''' </summary>
    Public dRedCircleWeightedMidSpeedX As Single
    Public dRedCircleWeightedMidSpeedY As Single
    Public dRedCircleWeightedMidSpeed As Single
    ''' <summary>
    ''' One speed per tracked tenth, appended after three zero entries set at sync start.
    ''' </summary>
    Public dRedCircleWeightedMidSpeedAtSyncStart() As Single
    Public dRedCircleWeightedMidSpeedAverageLastSecond As Single
    Public bEndOfLoopTookTooLongScreenshotTaken As Boolean = False
    Public iGameTimeCharWidth(10) As Byte
    Public bDetectGameStateRacingTimeTenthChangingCroppedSaved As Boolean
    ''' <summary>
    ''' 1 x 1 capture of the tenth-digit indicator pixel, refilled while
    ''' DetectGameStateRacingTimeTenthChanging waits for the digit to change.
    ''' </summary>
    Public imgCropTimeExpectedTenthIndicatorPixelArea As New Bitmap(4, 1)
    Public grCropTimeExpectedTenthIndicatorPixelArea As Drawing.Graphics = Drawing.Graphics.FromImage(imgCropTimeExpectedTenthIndicatorPixelArea)
    Public imgCropTimeTenthIndicatorPixel As New Bitmap(1, 1)
    Public grCropTimeTenthIndicatorPixel As Drawing.Graphics = Drawing.Graphics.FromImage(imgCropTimeTenthIndicatorPixel)
    ''' <summary>
    ''' Highest column of the time crop searched for the decimal dot; it is set to 72 in every case,
    ''' inside the 75-pixel-wide crop.
    ''' </summary>
    Public iGameStateRacingTimeCharDotOffsetMaxX As Byte
    ''' <summary>
    ''' Column of the decimal dot within the time crop, or -1 when no column matched.
    ''' </summary>
    Public iGameStateRacingTimeCharDotOffsetX As SByte
    Private Const iGameStateRacingTimeCharDotOffsetMaxXMax As Byte = 72
    ''' <summary>
    ''' Screen position of the 75 x 16 time crop searched for the decimal dot. These are screen
    ''' coordinates, not window coordinates.
    ''' </summary>
    Public iCropTimeAreaStartX As Short = 815
    Public iCropTimeAreaStartY As Short = 82
    Public iCropTimeAreaHeight As Byte = 16
    ''' <summary>
    ''' Distance in pixels from the dot column to the left edge of the tenth digit.
    ''' </summary>
    Public iDotXDiffToNextChar As Byte = 8
    Public imgCropTimeArea As New Bitmap(75, iCropTimeAreaHeight)
    Public grCropTimeArea As Drawing.Graphics = Drawing.Graphics.FromImage(imgCropTimeArea)
    ''' <summary>
    ''' Pixel of the expected tenth digit, relative to that digit's left edge and the crop top.
    ''' getGameStateRacingTimeTenthChangingIndicatorPixel chooses it from the current tenth.
    ''' </summary>
    Public iGameStateRacingTimeTenthIndicatorPixelOffsetX As Byte
    Public iGameStateRacingTimeTenthIndicatorPixelOffsetY As Byte
    ''' <summary>
    ''' Form1_Load makes indexes 0 to 2, LoadCropData appends one entry per file line after them,
    ''' and SaveCropData writes back from index 3. The file therefore round-trips without the three
    ''' leading slots.
    ''' </summary>
    Public arrGameStateRacingTimeCharDotOffsetX() As Byte
    ''' <summary>
    ''' Tenths of game time since sync start, equal to lGameFrame / 6, so frame 24 gives 4.
    ''' </summary>
    Public iTenthsPassed As UInteger
    Public lTickCountStartTicks As Long
    ''' <summary>
    ''' Index into tSectorLine of the one line the next movement is tested against; it equals the
    ''' crossing count modulo the number of lines.
    ''' </summary>
    Public iNextSectorLine As Integer = 0
    ''' <summary>
    ''' Number of crossings so far. It is also the last used index of the sector arrays, whose index
    ''' 0 is a zero placeholder set in Form1_Load.
    ''' </summary>
    Public lSectorLinesCrossedCount As Long = 0
    ''' <summary>
    ''' Per crossing: the time since the previous crossing and the crossing's game-time stamp, both
    ''' in 1/10000 s.
    ''' </summary>
    Public lSectorTime() As Long
    Public lSectorTimeStamp() As Long
    Public lSectorTimeType() As Byte 'is using values SectorTimeType_NORMAL...SectorTimeType_WR
    Const SectorTimeType_NORMAL = 0
    Const SectorTimeType_FASTEST = 1
    Const SectorTimeType_PB = 2
    Const SectorTimeType_WR = 3
    ''' <summary>
    ''' Record per sector in 1/10000 s, with index 0 for sector 1. 90000000 (9000 s) marks a sector
    ''' without a record, so any real time beats it.
    ''' </summary>
    Public lSectorTimeFastest() As Long
    Public lLapNumber As Long
    Public lLapTime() As Long
    Public lLapTimeStamp() As Long
    Public lLapTimeType() As Byte 'is using values LapTimeType_NORMAL...LapTimeType_WR
    Const LapTimeType_NORMAL = 0 'usual lap time
    Const LapTimeType_FASTEST = 1 'new fastest lap (not a record)
    Const LapTimeType_PB = 2 'new personal best
    Const LapTimeType_WR = 3 'new world record
    ''' <summary>
    ''' The lap arrays start like the sector data, with index 0 as a placeholder and 9 * 10^7 as the
    ''' no-record value.
    ''' </summary>
    Public lLapTimeFastest As Long
    Public sListBoxTitlePart1 As String
    Public sListBoxTitlePart2 As String
    Public sListBoxTitlePart3 As String
    ''' <summary>
    ''' Assumed time between two marker samples for the speed figures: 10^6 ticks, one tenth of a
    ''' second.
    ''' </summary>
    Public lTicksBetweenSyncStarts As Long = 1000000
    ''' <summary>
    ''' Shared SAPI voice object, used late-bound. voice, volume and speak are resolved at run time,
    ''' so a wrong member name fails only when that line is reached.
    ''' </summary>
    Public tts As Object = CreateObject("SAPI.spvoice")
    Public thTTS As Thread
    ''' <summary>
    ''' Text for ThSubTTS, set by the UI thread just before each speech thread starts; a later
    ''' crossing overwrites it.
    ''' </summary>
    Public sTTS As String
    ''' <summary>
    ''' Marker centre per tenth. Entries 0 to 2 hold the first centre found, and each tracked update
    ''' appends one, so index n is the sample taken at game frame 6 * n.
    ''' </summary>
    Public tGameFrame() As GAME_FRAME
    ''' <summary>
    ''' Crop data file in the cropdata folder under the startup path. LoadCropData reads it at start
    ''' and SaveCropData rewrites it on close.
    ''' </summary>
    Public sFileNameCropData As String = Application.StartupPath & "\UR2D 2 Sector Tool files\cropdata\arrGameStateRacingTimeCharDotOffsetX.txt"

    <DllImport("user32.dll")>
    Private Shared Function GetWindowThreadProcessId(<[In]()> ByVal hWnd As IntPtr, ByRef lpdwProcessId As Integer) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetForegroundWindow() As IntPtr
    End Function

    <DllImport("user32.dll", CharSet:=CharSet.Auto, SetLastError:=True)>
    Private Shared Function GetWindowTextLength(ByVal hwnd As IntPtr) As Integer
    End Function

    <DllImport("user32.dll")>
    Private Shared Function GetWindowTextW(<[In]()> ByVal hWnd As IntPtr, <Out(), MarshalAs(UnmanagedType.LPWStr)> ByVal lpString As StringBuilder, ByVal nMaxCount As Integer) As Integer
    End Function

    ''' <summary>
    ''' Used by GetForegroundWindowInfo: the RECT comes back ByRef holding the window's outer screen
    ''' rectangle, borders included.
    ''' </summary>
    Private Declare Function GetWindowRect Lib "user32" (ByVal hwnd As IntPtr, ByRef lpRect As RECT) As Integer
    ''' <summary>
    ''' Called with SWP_NOZORDER, so the zero insert-after handle is ignored and the window keeps
    ''' its place in the Z order.
    ''' </summary>
    Public Declare Function SetWindowPos Lib "user32" Alias "SetWindowPos" (ByVal hWnd As IntPtr, ByVal hWndInsertAfter As IntPtr, ByVal X As Integer, ByVal Y As Integer, ByVal cx As Integer, ByVal cy As Integer, ByVal uFlags As Integer) As Boolean
    Private Declare Function FindWindow Lib "user32.dll" Alias "FindWindowA" (ByVal lpClassName As String, ByVal lpWindowName As String) As IntPtr
    Private Declare Function GetWindowRect Lib "user32" Alias "GetWindowRect" (ByVal hWnd As Long, ByVal lpRect As RECT) As Long

    <DllImport("user32", EntryPoint:="GetClientRect", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function GetClientRect(ByVal hwnd As Long, ByVal lpRect As RECTLONG) As Long
    End Function

    <DllImport("user32.dll", EntryPoint:="GetSystemMetrics", ExactSpelling:=True, CharSet:=CharSet.Ansi, SetLastError:=True)>
    Public Shared Function GetSystemMetrics(ByVal nIndex As Long) As Long
    End Function

    Private Declare Function ClientToScreen Lib "user32" Alias "ClientToScreen" (ByVal hWnd As Long, ByVal lpPoint As POINTAPI) As Long
    ''' <summary>
    ''' Returns a COLORREF with red in the low byte; getPixelColor turns it into a Color.
    ''' </summary>
    Public Declare Function GetPixel Lib "gdi32" Alias "GetPixel" (ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Integer

    Public Sub CreateLogFile()
        ' Directory.CreateDirectory also creates a missing parent folder, so this call provides
        ' the tool folder that readme.txt and config.txt are written into next.
        If Not Directory.Exists(Application.StartupPath & "\UR2D 2 Sector Tool files\logs") Then
            Directory.CreateDirectory(Application.StartupPath & "\UR2D 2 Sector Tool files\logs")
        End If
        If iLoggingMode >= 1 Then
            fLogPath = Application.StartupPath & "\UR2D 2 Sector Tool files\logs\log " & getLogDateFileName() & ".txt"
            ' The file name holds the date and time to the second. True opens the file for
            ' appending, so a start within the same second adds to the existing file.
            fLog = My.Computer.FileSystem.OpenTextFileWriter(fLogPath, True)
        End If
    End Sub

    ''' <summary>
    ''' Writes one line at mode 1 or higher and, at mode 3, first echoes it to the debug output.
    ''' </summary>
    Sub Log(ByVal sText As String)
        If iLoggingMode >= 1 Then
            If iLoggingMode >= 3 Then
                D(sText)
            End If
            ' With the extra argument this is the format overload WriteLine(format, arg), so sText
            ' is parsed as a format string: a {0} in it prints True, and a lone brace makes the
            ' call throw.
            fLog.WriteLine(sText, True)
        End If
    End Sub

    Sub TLog(ByVal sText As String)
        'Timestamp check
        Dim sTicks As String = System.DateTime.Now.Ticks.ToString
        ' Turns the 100 ns tick count into seconds with seven decimals, assuming 18 digits:
        ' 123456789012345678 becomes 12345678901.2345678.
        sTicks = Strings.Left(sTicks, 11) & "." & Strings.Right(sTicks, 7)
        Log(sTicks & " " & sText)
    End Sub

    ''' <summary>
    ''' Timestamped line, written only at logging mode 2 or higher, for the detailed trace.
    ''' </summary>
    Sub TLog2(ByVal sText As String) 'Timestamp Loggen
        If iLoggingMode >= 2 Then
            TLog(sText)
        End If
    End Sub

    Sub D(ByVal sText As String)
        Debug.Print(sText)
    End Sub

    Sub debugTest()
        Dim bTest As Boolean = False
        Dim pictureBox1 As Bitmap
        Dim graphics1 As Drawing.Graphics
        Dim PictureBoxBounds As Boolean
        Dim current As DateTime
    End Sub

    ''' <summary>
    ''' Resets the reference that both tenth-digit timeouts and the "ticks passed" log lines measure
    ''' from.
    ''' </summary>
    Sub StopWatchStart()
        lStopWatchLogTimeStampStart = System.DateTime.Now.Ticks
    End Sub

    Sub StopWatchLogRoundTime(Optional ByVal sTextYouSearchInLog As String = "")
        If sTextYouSearchInLog = "" Then
            TLog2(CStr(System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart) & " ticks passed!")
        Else
            TLog2(CStr(System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart) & " ticks passed! (" & sTextYouSearchInLog & ")")
        End If
    End Sub

    ''' <summary>
    ''' Pressing Space in the sector list captures the whole primary screen; the PNG is kept only at
    ''' logging mode 2 or higher. Its relative path resolves against the current directory, not
    ''' Application.StartupPath.
    ''' </summary>
    Private Sub ListBoxSectorData_KeyUp(sender As Object, e As KeyEventArgs) Handles ListBoxSectorData.KeyUp
        If e.KeyCode = Keys.Space Then
            Dim bounds As Rectangle = Screen.PrimaryScreen.Bounds
            Dim screenshot As New Bitmap(bounds.Width, bounds.Height)
            Dim curGraphics As Graphics = Drawing.Graphics.FromImage(screenshot)
            ' make the screen shot
            curGraphics.CopyFromScreen(bounds.Location, New Point(0, 0), bounds.Size)
            If iLoggingMode >= 2 Then
                screenshot.Save("UR2D 2 Sector Tool files\logs\" & CStr(System.DateTime.Now.Ticks) & " screenshot.png")
            End If
            curGraphics.Dispose()
            screenshot.Dispose()
        End If
    End Sub

    ''' <summary>
    ''' Splits a frame count at 60 frames per second into minutes, seconds and truncated hundredths.
    ''' Example: 4321 frames give 1 minute with 721 frames left, then 12 seconds with 1 frame left,
    ''' then 1 * 100 / 60 = 1.67 floored to 1, so "1:12.01". Type 2 gives "1.12.01", type 3 gives "1
    ''' 12 01", and any other value gives the colon form.
    ''' </summary>
    Function getTimeStringByGameFrame(ByVal iGameFrame As UInt32, ByVal iFormatType As Byte) As String
        Dim iMinutes As UInt16
        Dim iSeconds As Short
        Dim iHundredth As Byte
        iMinutes = Math.Floor(iGameFrame / (iGameFramesPerSecond * 60))
        iGameFrame = iGameFrame - (iMinutes * (iGameFramesPerSecond * 60))
        iSeconds = Math.Floor((iGameFrame) / (iGameFramesPerSecond))
        iGameFrame = iGameFrame - (iSeconds * (iGameFramesPerSecond))
        iHundredth = Math.Floor(((iGameFrame) * 100) / (iGameFramesPerSecond))
        Select Case iFormatType
            Case 2 'Split Record output
                getTimeStringByGameFrame = iMinutes.ToString & "." & iSeconds.ToString("00") & "." & iHundredth.ToString("00")
            Case 3 'Split Current Lap output
                getTimeStringByGameFrame = iMinutes.ToString & " " & iSeconds.ToString("00") & " " & iHundredth.ToString("00")
            Case Else
                getTimeStringByGameFrame = iMinutes.ToString & ":" & iSeconds.ToString("00") & "." & iHundredth.ToString("00")
        End Select
    End Function

    ''' <summary>
    ''' Stores the current tick count in slot iTimeStampIndex and the ticks since slot
    ''' iTimeStampIndex - 1. The index must therefore be 1 to 6, and the slot before it must already
    ''' hold this iteration's stamp. Because of the ElseIf, a call that sets a new maximum leaves
    ''' the minimum alone.
    ''' </summary>
    Sub updateTimeStamp(ByVal iTimeStampIndex As Byte)
        lTimeStamp(iTimeStampIndex) = System.DateTime.Now.Ticks
        lTimeStampDuration(iTimeStampIndex) = lTimeStamp(iTimeStampIndex) - lTimeStamp(iTimeStampIndex - 1)
        If lTimeStampDuration(iTimeStampIndex) > lTimeStampDurationMax(iTimeStampIndex) Then
            lTimeStampDurationMax(iTimeStampIndex) = lTimeStampDuration(iTimeStampIndex)
        ElseIf lTimeStampDuration(iTimeStampIndex) < lTimeStampDurationMin(iTimeStampIndex) Then
            lTimeStampDurationMin(iTimeStampIndex) = lTimeStampDuration(iTimeStampIndex)
        End If
        TLog2("               o " & lTimeStampDuration(iTimeStampIndex).ToString & " ticks passed from TimeStamp " & CStr(iTimeStampIndex - 1) & "-" & CStr(iTimeStampIndex) & "!")
    End Sub

    ''' <summary>
    ''' Date and time as year.month.day hours:minutes:seconds.milliseconds. Each field reads
    ''' DateTime.Now anew, so a call at a second boundary can mix two moments.
    ''' </summary>
    Function getLogDate() As String
        getLogDate = DateTime.Now.Year.ToString & "." & DateTime.Now.Month.ToString("00") & "." & DateTime.Now.Day.ToString("00") & " " & DateTime.Now.Hour.ToString("00") & ":" & DateTime.Now.Minute.ToString("00") & ":" & DateTime.Now.Second.ToString("00") & "." & DateTime.Now.Millisecond.ToString("000")
    End Function

    ''' <summary>
    ''' Same fields separated by spaces and without colons, so the result can be part of a file
    ''' name.
    ''' </summary>
    Function getLogDateFileName() As String
        getLogDateFileName = DateTime.Now.Year.ToString & " " & DateTime.Now.Month.ToString("00") & " " & DateTime.Now.Day.ToString("00") & " " & DateTime.Now.Hour.ToString("00") & " " & DateTime.Now.Minute.ToString("00") & " " & DateTime.Now.Second.ToString("00")
    End Function

    ''' <summary>
    ''' Order matters: the log file and its folders come first, then readme.txt and config.txt, the
    ''' crop data, the overlay layout and the sector placeholders. The timer that drives all
    ''' detection is enabled last.
    ''' </summary>
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ' Separate local voice object, which selects voice index 1 when more than one voice is
        ' installed; the shared tts object is set up further down.
        Dim oTTS = CreateObject("SAPI.spvoice")
        If oTTS.getvoices.count > 1 Then oTTS.voice = oTTS.getvoices.item(1)
        CreateLogFile()

        Select Case bOptionDebugMode
            Case 1
                Timer1.Interval = 1
            Case 2
                Timer1.Interval = 1000
            Case Else

        End Select

        ' Minimum durations start high (10^8 ticks, 10 s) so the first measured duration can
        ' replace them; index 0 has no duration.
        For i As Integer = 1 To 6
            lTimeStampDurationMin(i) = 100000000
        Next

        ' readme.txt is written only when absent, so edits to it survive restarts.
        If Not System.IO.File.Exists(Application.StartupPath & "\UR2D 2 Sector Tool files\readme.txt") Then
            Dim tSW As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Application.StartupPath & "\UR2D 2 Sector Tool files\readme.txt", True)
            tSW.WriteLine("Welcome to Sam Rowe's UR2D 2 Sector Tool v0.3!")
            tSW.WriteLine("Currently this tool can be only run in MS Windows, 50-100% UR2D 2 zoom (75% tested mainly), windowed 1344 x 756 + borders")
            tSW.WriteLine("How to set up the tool for the first time:")
            tSW.WriteLine("Recommended: if the track.png of the track you are driving on has small true red (RGB matching 255,0,0) uniquely colored areas that are completely surrounded by true black (RGB 0,0,0) uniquely colored border pixels (in nondiagonal direction to the red pixels), the sector tool might accidentally miscalculate the car position when it is in the area of the minimap - especially when trying to find the red dot on the minimap for the first time -> then it is recommended to recolor these circles to a slight different shape of red - 1 value different in R, G or B should be enough")
            tSW.WriteLine("Part 1: open the tool and close it again - this creates a config.txt")
            tSW.WriteLine("Part 2: open config.txt in the tool folder")
            tSW.WriteLine("     a: change values of border sizes to match your current operation systems border settings for windows - even if they are invisible")
            tSW.WriteLine("     b: change the Steam UR2D 2 content folder path to match yours")
            tSW.WriteLine("     c: change the track ID to the one you want to load, drive and save sector records later")
            tSW.WriteLine("     optional: change Logging to 0, if you do not want to generate huge files everytime you use the tool")
            tSW.WriteLine("Part 3: if you do not have sectorlines for your track yet (in sectors\trackid.txt), you can create your own ones:")
            tSW.WriteLine("     a: open the track.png of your nondefault track (base tracks have usually at least 2 track.png files) in Paint.net or any tool that can create layers and save png files, if possible")
            tSW.WriteLine("     b: create a new layer")
            tSW.WriteLine("     c: draw sector lines ~1.5-2 car lengths before a braking/steering point orthogonal to the driving direction in a way that cutting is reduced to a minimum - usually in fullspeed parts")
            tSW.WriteLine("        note: there might be a tool update that recommends 3 car lengths because 0.1s recording interval might be changed to 0.2s")
            tSW.WriteLine("Part 4: start UR2D, go to options and change Display mode to windowed")
            tSW.WriteLine("Part 5: go to Time Trial, select fastest lap, choose Formula eSports or a car that is not much faster and choose the track you entered in config.txt by its ID")
            tSW.WriteLine("Part 6: start the tool (it might take 2-5 seconds to run), then activate your UR2D 2 window - it should now automatically resize to a size of 1344x756 + borders")
            tSW.WriteLine("Part 7: select a ghost if you wish, but keep in mind to always have the minimap located at the right side - otherwise the tool will shut down")
            tSW.WriteLine("        note: newly driven sector records should still be saved, but it's not guaranteed - feel free to send a message with the latest log and png file (in subfolder logs)")
            tSW.WriteLine("Optional: (but maybe not supported yet:) move (but not resize) the window to a fully visible position you like")
            tSW.WriteLine("Part 8: start the race and keep in mind that hitting escape or moving a window over the red circle in the minimap area will shut down the tool")
            tSW.WriteLine("Finally: Enjoy! :D")
            tSW.Close()
        End If
        ' A new config.txt gets 17 fixed lines: a header, four borders, a header, the content
        ' path, a header, the track ID, a header, the logging mode, a header, the non-record voice
        ' at index 12, a header, the record voice at index 14, a header and the volume. The usable
        ' voice list follows and is not read back.
        If Not System.IO.File.Exists(Application.StartupPath & "\UR2D 2 Sector Tool files\config.txt") Then
            Dim tSW As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(Application.StartupPath & "\UR2D 2 Sector Tool files\config.txt", False)
            tSW.WriteLine("#Border sizes Left/Right/Top/Bottom")
            tSW.WriteLine("8") '0
            tSW.WriteLine("8") '1
            tSW.WriteLine("31") '2
            tSW.WriteLine("8") '3
            tSW.WriteLine("#Steam workshop UR2D 2 content folder path")
            tSW.WriteLine("C:\Program Files (x86)\Steam\steamapps\workshop\content\1285230")
            tSW.WriteLine("#Track ID (current default is Machtangart: 2948979279; its AI version is 2956758901; next UL track, Mosport, has 2 versions: 2740718152 and the one we drive in UL is: 2904890369)")
            tSW.WriteLine("2948979279")
            tSW.WriteLine("#Logging [0 = no logging]; [1 = basic logging]; [2 = bugreport logging]; [3 = debug mode - only visible for developer]")
            tSW.WriteLine("1")
            tSW.WriteLine("#TTS Voice ID for accoustic output of sector/lap time/diff slower or equal to sector/lap record [-1 = none]")
            tSW.WriteLine("2")
            tSW.WriteLine("#TTS Voice ID for new sector/lap record [-1 = none]")
            tSW.WriteLine("1")
            tSW.WriteLine("#TTS Volume %")
            tSW.WriteLine("80")
            tSW.WriteLine("#TTS voice IDs useable")
            Dim j As Object
            ' Probes each installed voice with an empty speak call; a voice that throws is left
            ' out of the list. Voices 1 and 2 become the default record and non-record voices when
            ' they pass, and -1 when they fail.
            For j = 0 To (tts.getvoices.count - 1)
                Try
                    tts.voice = tts.getvoices.item(j)
                    tts.speak("")
                    TLog2("TTS voice ID " + j.ToString + " is useable: " + tts.voice.getdescription)
                    tSW.WriteLine(j.ToString + ": " + tts.voice.getdescription)
                    If iTTSVoiceIDBackup = -1 Then
                        iTTSVoiceIDBackup = j
                    End If
                    Select Case j
                        Case 1
                            iTTSVoiceIDSectorPB = 1
                        Case 2
                            iTTSVoiceIDSectorNoPB = 2
                    End Select

                Catch ex As Exception
                    Select Case j
                        Case 1
                            iTTSVoiceIDSectorPB = -1
                        Case 2
                            iTTSVoiceIDSectorNoPB = -1
                    End Select
                End Try
            Next j
            ' The fallback applies only when voice 1 or 2 exists and fails; with fewer voices
            ' the IDs keep their start value 0.
            If iTTSVoiceIDSectorNoPB = -1 Then iTTSVoiceIDSectorNoPB = iTTSVoiceIDBackup
            If iTTSVoiceIDSectorPB = -1 Then iTTSVoiceIDSectorPB = iTTSVoiceIDBackup
            tSW.Close()
            ' The two voice lines were written before the probe, so they now get the IDs it found.
            Dim sConfigLines() As String = File.ReadAllLines(Application.StartupPath & "\UR2D 2 Sector Tool files\config.txt")
            ' Indexes 12 and 14 are the two voice value lines of the layout written above.
            sConfigLines(12) = iTTSVoiceIDSectorNoPB.ToString
            sConfigLines(14) = iTTSVoiceIDSectorPB.ToString
            File.WriteAllLines(Application.StartupPath & "\UR2D 2 Sector Tool files\config.txt", sConfigLines)

            ' The values just written to the file are applied directly, because this branch does
            ' not read the file back.
            iSystemMetricBorderLeft = 8
            iSystemMetricBorderRight = 8
            iSystemMetricBorderTop = 31
            iSystemMetricBorderBottom = 8
            sContentFolderPath = "C:\Program Files (x86)\Steam\steamapps\workshop\content\1285230"
            sTrackID = "2948979279"
            iLoggingMode = 1
            tts.volume = 80
        Else
            ' Reads config.txt in the fixed order written above, skipping each header line. The
            ' implicit conversions throw on text that is not a number or is out of range, such as
            ' a border above 255 or a voice ID outside -128 to 127.
            Dim tSR As StreamReader = My.Computer.FileSystem.OpenTextFileReader(Application.StartupPath & "\UR2D 2 Sector Tool files\config.txt")
            tSR.ReadLine()
            iSystemMetricBorderLeft = tSR.ReadLine
            iSystemMetricBorderRight = tSR.ReadLine
            iSystemMetricBorderTop = tSR.ReadLine
            iSystemMetricBorderBottom = tSR.ReadLine
            tSR.ReadLine() '#Steam workshop UR2D 2 content folder path
            sContentFolderPath = tSR.ReadLine
            tSR.ReadLine()
            sTrackID = tSR.ReadLine
            tSR.ReadLine()
            iLoggingMode = tSR.ReadLine
            tSR.ReadLine()
            'TTS IDs
            iTTSVoiceIDSectorNoPB = tSR.ReadLine
            tSR.ReadLine() '#TTS Voice ID for new sector/lap record [-1 = none]
            iTTSVoiceIDSectorPB = tSR.ReadLine
            tSR.ReadLine() '#TTS Volume %
            ' tts.volume is late-bound, and SAPI takes a value from 0 to 100.
            tts.volume = tSR.ReadLine
            tSR.Close()
        End If

        ' Creates the three leading slots that SaveCropData skips; LoadCropData appends after
        ' them.
        ReDim arrGameStateRacingTimeCharDotOffsetX(2)
        LoadCropData()

        bWindowHasBeenResized = False
        ' Black is the transparency key, so the black form and the black PictureBox show the game
        ' through. The yellow-on-blue list boxes stay visible at 75% opacity.
        BackColor = Black
        TransparencyKey = Black
        Opacity = 0.75
        Me.Show()
        Me.TopMost = True
        Me.FormBorderStyle = FormBorderStyle.None
        ListBoxSectorData.BorderStyle = BorderStyle.None
        ListBoxSectorData.BackColor = Drawing.Color.DarkBlue
        ListBoxSectorData.ForeColor = Drawing.Color.Yellow

        ListBoxSectorRecords.BorderStyle = BorderStyle.None
        ListBoxSectorRecords.BackColor = Drawing.Color.DarkBlue
        ListBoxSectorRecords.ForeColor = Drawing.Color.Yellow

        ListBoxSectorRecords.Items.Add("S PB:")

        PictureBox1.Visible = True
        PictureBox1.BorderStyle = BorderStyle.None
        PictureBox1.BackColor = Drawing.Color.Black
        ' PictureBox1 covers the game's client area, using 8 and 31 as the left and top borders
        ' rather than the config values.
        PictureBox1.Left = 8
        PictureBox1.Width = iScreenCustomWidth
        PictureBox1.Top = 31
        PictureBox1.Height = iScreenCustomHeight
        PictureBox1.SendToBack()
        Me.Left = 0
        Me.Top = 0
        ' The borderless form sits at 0, 0 and spans the primary screen minus 5 pixels each way.
        ' Its client coordinates therefore match screen coordinates, and the controls are placed
        ' from the game window's screen rectangle on each tick.
        Me.Width = iScreenWidth - 5
        Me.Height = iScreenHeight - 5
        ListBoxSectorData.Width = 218
        ListBoxSectorData.Height = 119
        ListBoxSectorRecords.Width = 218
        ListBoxSectorRecords.Height = 119

        ' Index 0 of every lap and sector array is a zero placeholder, so the first crossing's
        ' time is its stamp minus 0, which is the game time since sync start.
        lLapNumber = 0
        ReDim lLapTime(0), lLapTimeStamp(0), lLapTimeType(0)
        lLapTime(0) = 0
        ReDim lSectorTime(0), lSectorTimeStamp(0), lSectorTimeType(0), lSectorTimeFastest(0)
        lSectorTime(0) = 0

        lLapTimeStamp(0) = 0
        ' lSectorTimeFastest is sized again when the sector lines load; this single entry only
        ' serves until then.
        lLapTimeFastest = 9 * 10 ^ 7
        lLapTimeType(0) = LapTimeType_FASTEST
        lSectorTimeStamp(0) = 0
        lSectorTimeFastest(0) = 9 * 10 ^ 7
        lSectorTimeType(0) = SectorTimeType_FASTEST
        iNextSectorLine = 0

        imgCropRedCircleArea = New Bitmap(iRedCircleUpdateCropWidth, iRedCircleUpdateCropWidth)
        grCropRedCircleArea = Drawing.Graphics.FromImage(imgCropRedCircleArea)

        ' Fills pOvalLoop once; iCropWidth fixes its size.
        CreateOvalLoopPoints(pOvalLoop)
        lTickCountStartTicks = System.DateTime.Now.Ticks
        ' Enabled last, so the first tick sees all of the state set above.
        Timer1.Enabled = True
    End Sub

    ''' <summary>
    ''' The timer stays stopped while GetForegroundWindowInfo runs. Once that call enters the
    ''' tracking loop, which has no exit statement and is left only by ToolClosing ending the
    ''' process or by an exception, Start is not reached again.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        lTimerTicksCount = lTimerTicksCount + 1
        Timer1.Stop()
        GetForegroundWindowInfo(True)
        Timer1.Start()
    End Sub

    Sub GetWindowSize(ByVal handleWnd As Long, ByVal width As Integer, ByVal height As Integer)
        Dim lpRect As RECT
        GetWindowRect(handleWnd, lpRect)
        width = lpRect.Right - lpRect.Left
        height = lpRect.Bottom - lpRect.Top
    End Sub

    ''' <summary>
    ''' Runs once per tick. It picks the window, reads its title and outer rectangle, resizes it
    ''' once, places the overlay controls and tests for the racing state, which starts the blocking
    ''' tracking loop. Otherwise it loads the track size, minimap size, sector lines and records,
    ''' each step guarded by its own flag so it runs until it succeeds.
    ''' </summary>
    Private Sub GetForegroundWindowInfo(Optional bSetWindowSize As Boolean = False)
        ' Once hwndRacing is set, the stored handle replaces the foreground window, so the overlay
        ' keeps following the game while another window is active.
        Dim frgndWindow1 As IntPtr = GetForegroundWindow()
        If Not hwndRacing.Equals(IntPtr.Zero) Then
            frgndWindow1 = hwndRacing
        End If

        If Not frgndWindow1.Equals(IntPtr.Zero) Then
            Dim length As Integer = GetWindowTextLength(frgndWindow1)
            ' The capacity is the title length plus one for the terminating null that
            ' GetWindowTextW writes.
            Dim sbWindowTitle As New StringBuilder("", length + 1)

            If length > 0 Then
                GetWindowTextW(frgndWindow1, sbWindowTitle, sbWindowTitle.Capacity)
            End If

            Dim tRect As RECT = New RECT
            GetWindowRect(frgndWindow1, tRect)
            Dim iWindowWidth As Integer = tRect.Right - tRect.Left
            Dim iWindowHeight As Integer = tRect.Bottom - tRect.Top

            ' A window equal to the primary screen in both directions counts as fullscreen, and
            ' such a window is not resized.
            If iWindowWidth = iScreenWidth And iWindowHeight = iScreenHeight Then
                bWindowIsFullscreen = True
            Else
                bWindowIsFullscreen = False
            End If

            Dim bWindowNameIsUR2D2 As Boolean
            ' Exact match against three window titles; a match also stores the handle for all
            ' later ticks.
            If sbWindowTitle.ToString() = "Ultimate Racing 2D" Or sbWindowTitle.ToString() = "Ultimate Racing 2D 2" Or sbWindowTitle.ToString() = "Turbo Sliders" Then
                bWindowNameIsUR2D2 = True
                hwndRacing = frgndWindow1
            Else
                bWindowNameIsUR2D2 = False
            End If

            If bSetWindowSize Then
                If bWindowNameIsUR2D2 Then
                    If Not (bWindowIsFullscreen) Then
                        ' The target outer size is the client size plus the configured borders:
                        ' 1344 + 8 + 8 = 1360 by 756 + 31 + 8 = 795 with the default config.
                        If (iWindowWidth <> iScreenCustomWidth + iSystemMetricBorderLeft + iSystemMetricBorderRight) Or iWindowHeight <> iSystemMetricBorderTop + iSystemMetricBorderBottom + iScreenCustomHeight Then
                            If Not (bWindowHasBeenResized) Then
                                ' The first resize also moves the window to 0, 0. The minimap and
                                ' time crops use fixed screen coordinates and do not follow a
                                ' later move.
                                SetWindowPos(frgndWindow1, IntPtr.Zero, 0, 0, iSystemMetricBorderLeft + iSystemMetricBorderRight + iScreenCustomWidth, iSystemMetricBorderTop + iSystemMetricBorderBottom + iScreenCustomHeight, SWP_NOZORDER)
                                bWindowHasBeenResized = True
                            Else
                                ' After the first resize, a mismatch reapplies the window's own
                                ' position and size, so the user's size is kept.
                                SetWindowPos(frgndWindow1, IntPtr.Zero, tRect.Left, tRect.Top, iWindowWidth, iWindowHeight, SWP_NOZORDER)
                            End If
                        End If
                    End If
                End If
            End If

            If bWindowNameIsUR2D2 Then
                'Show Sectordata when needed
                ListBoxSectorData.Visible = True
                ' The overlay controls follow the window's outer rectangle: with the window at 0,
                ' 0, the data list sits at 21, 319 and the records list at 21, 185.
                iRacingWindowLeft = tRect.Left + 14
                iRacingWindowTop = tRect.Top + 102
                ListBoxSectorData.Left = iRacingWindowLeft + 7
                ListBoxSectorData.Top = iRacingWindowTop + 17 + 200

                ListBoxSectorRecords.Visible = True
                iRacingWindowLeft = tRect.Left + 14
                iRacingWindowTop = tRect.Top + 102
                ListBoxSectorRecords.Left = iRacingWindowLeft + 7
                ListBoxSectorRecords.Top = iRacingWindowTop + 17 + 32 + 34

                PictureBox1.Visible = True
                ' Aligned to the client area with the fixed 8 and 31 borders; lScreenUpdateCount
                ' counts the ticks that found the game window.
                PictureBox1.Left = tRect.Left + 8
                PictureBox1.Top = tRect.Top + 31
                PictureBox1.SendToBack()
                lScreenUpdateCount += 1
            Else
                ListBoxSectorData.Visible = False
                ListBoxSectorRecords.Visible = False
                PictureBox1.Visible = False
            End If

            ' The racing state is recognised when window pixel (701, 82) has RGB 193, 211,
            ' 255, once the sector lines the tracking loop tests are loaded.
            If Not bGameStateRacingIndicatorFound Then
                'Autodetect Racing Game State
                cCropGameStateRacingIndicatorPixel = getPixelOfWindow(frgndWindow1, 701, 82)

                If cCropGameStateRacingIndicatorPixel.R = 193 And cCropGameStateRacingIndicatorPixel.G = 211 And cCropGameStateRacingIndicatorPixel.B = 255 And bSectorsLoaded Then
                    Dim bTimeAreaPixelChanged As Boolean = False
                    ' Busy-waits on the UI thread, with no timeout, until the pixel at 851,
                    ' 86 leaves that colour.
                    Do
                        cCropTimeAreaPixel = getPixelOfWindow(hwndRacing, 851, 86)
                        If cCropTimeAreaPixel.R = 193 And cCropTimeAreaPixel.G = 211 And cCropTimeAreaPixel.B = 255 Then
                        Else
                            bTimeAreaPixelChanged = True
                        End If
                    Loop Until bTimeAreaPixelChanged
                    GC.Collect()

                    TLog2("14) Detection of RedCircle Position in Minimap Area")
                    StopWatchStart()

                    ' The minimap size is set in the tick that loads the sector lines, before
                    ' bSectorsLoaded turns True, so both sizes are nonzero here.
                    imgCropMinimapArea = New Bitmap(iMinimapWidth, iMinimapHeight)

                    grCropMinimapArea = Drawing.Graphics.FromImage(imgCropMinimapArea)

                    ' CopyFromScreen reads screen coordinates, unlike the window-relative pixel
                    ' reads above, so this crop stays at a fixed place if the window moves.
                    grCropMinimapArea.CopyFromScreen(New Point((1291 - iMinimapWidth + 1), 129), Point.Empty, imgCropMinimapArea.Size)
                    TLog("    - " & (CStr(System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart) & " ticks passed! (First Red ScreenCopy)"))
                    Dim cCropMinimapAreaPixel As Drawing.Color
                    cCropMinimapAreaPixel = New Drawing.Color

                    ' The bounds are upper indexes, so the mark array has one spare column and
                    ' row. RedCircleClosed marks red pixels with 2 and black rim pixels with 1.
                    Dim pixels(iMinimapWidth, iMinimapHeight) As UInt16

                    Dim bRedCircleFound As Boolean = False

                    ' Seeds are sought on a 4-pixel grid, column by column, and the first seed
                    ' whose red area is closed wins.
                    For i As Integer = 0 To iMinimapWidth - 1 Step 4

                        For j As Integer = 0 To iMinimapHeight - 1 Step 4
                            cCropMinimapAreaPixel = imgCropMinimapArea.GetPixel(i, j)

                            If cCropMinimapAreaPixel.R = 255 And cCropMinimapAreaPixel.G = 0 And cCropMinimapAreaPixel.B = 0 Then

                                ' A failed fill leaves its marks behind, so the mark array is
                                ' zeroed before each new seed.
                                For k As Integer = 0 To iMinimapWidth - 1
                                    For k2 As Integer = 0 To iMinimapHeight - 1
                                        pixels(k, k2) = 0
                                    Next
                                Next

                                If RedCircleClosed(i, j, pixels, imgCropMinimapArea) Then
                                    dRedCircleWeightedMidX = 0
                                    dRedCircleWeightedMidY = 0
                                    dRedCircleWeightedPixels = 0

                                    ' Weighted mean over the marked pixels, with red counting 2
                                    ' and black rim 1. Example: red at x 10 and a rim pixel at x
                                    ' 12 give (10 * 2 + 12 * 1) / 3 = 10.67.
                                    For j1 As Integer = 0 To iMinimapWidth - 1
                                        For j2 As Integer = 0 To iMinimapHeight - 1
                                            If pixels(j1, j2) > 0 Then
                                                dRedCircleWeightedMidX += j1 * pixels(j1, j2)
                                                dRedCircleWeightedMidY += j2 * pixels(j1, j2)
                                                dRedCircleWeightedPixels += pixels(j1, j2)
                                            End If
                                        Next
                                    Next

                                    dRedCircleWeightedMidX = dRedCircleWeightedMidX / dRedCircleWeightedPixels
                                    dRedCircleWeightedMidY = dRedCircleWeightedMidY / dRedCircleWeightedPixels

                                    TLog2("    - Red circle found: " & dRedCircleWeightedMidX.ToString & " , " & dRedCircleWeightedMidY.ToString)
                                    bRedCircleFound = True
                                    bRedCircleDetected = True
                                    ' Exit For only leaves the j loop; bRedCircleFound ends the
                                    ' i loop below.
                                    Exit For
                                Else
                                    TLog2(" - Red pixel found that was not part of a circle!")
                                    Continue For
                                End If
                            End If

                        Next
                        If bRedCircleFound Then Exit For
                    Next

                    TLog("    - " & (CStr(System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart) & " ticks passed! (First Red ScreenCopy + Find Red Pixel that is part of a Red Circle (differs from track to track))"))
                    GC.Collect()

                    ' Second busy-wait: when the pixel at 848, 93 leaves the colour, the code
                    ' treats that moment as frame 18, so lGameFrame starts at 18 and three tenths
                    ' count as passed.
                    Dim bTimeChanged As Boolean = False
                    Do
                        cCropTimeAreaPixel = getPixelOfWindow(hwndRacing, 848, 93)
                        If cCropTimeAreaPixel.R = 193 And cCropTimeAreaPixel.G = 211 And cCropTimeAreaPixel.B = 255 Then
                        Else
                            bTimeChanged = True
                        End If
                    Loop Until bTimeChanged
                    GC.Collect()
                    lGameFrame = 18
                    iTenthsPassed = 3
                    ' ReDim Preserve on an empty array creates the three leading entries. Frames
                    ' 0, 6 and 12 all get the first centre and speed 0, which keeps index n at
                    ' frame 6 * n.
                    ReDim Preserve dRedCircleWeightedMidSpeedAtSyncStart(2)
                    ReDim Preserve tGameFrame(2)

                    For iCount As Integer = 0 To 2
                        dRedCircleWeightedMidSpeedAtSyncStart(iCount) = 0
                        tGameFrame(iCount).dRedCircleWeightedMidX = dRedCircleWeightedMidX
                        tGameFrame(iCount).dRedCircleWeightedMidY = dRedCircleWeightedMidY
                    Next
                    TLog2("STEP 15) Detection of Game Frame changing frequently each 0.1sec ..........................")
                    ' One iteration per tenth of game time: capture around the marker, refit its
                    ' centre, locate the tenth-digit pixel, wait until it changes, advance 6
                    ' frames, then test the move against the next sector line. The loop has no
                    ' exit statement; ToolClosing ends the process.
                    Do
                        StopWatchStart()
                        lTimeStamp(0) = System.DateTime.Now.Ticks
                        ' Crop origin in minimap pixels, centred on the floored last centre. The
                        ' offset is (23 - 1) / 2 = 11, so a centre of 120.6 gives 109, and the
                        ' crop covers columns 109 to 131.
                        Dim iCropRedCircleAreaX As Short = Math.Floor(dRedCircleWeightedMidX) - (iRedCircleUpdateCropWidth - 1) / 2
                        Dim iCropRedCircleAreaY As Short = Math.Floor(dRedCircleWeightedMidY) - (iRedCircleUpdateCropWidth - 1) / 2
                        grCropRedCircleArea.CopyFromScreen(New Point(1291 - iMinimapWidth + 1 + iCropRedCircleAreaX, 129 + iCropRedCircleAreaY), Point.Empty, imgCropRedCircleArea.Size)
                        '1291 Black+White Right      Screen-X coordinate of the right border pixel of the black AND white folder in the minimap area
                        '129 White Top                Screen-Y coordinate of the top of the white folder in the minimap area

                        updateTimeStamp(1)
                        GC.Collect()
                        ' 17 * 10000 ticks is 17 ms; a slower capture is only logged.
                        If lTimeStampDuration(1) > 17 * 10000 Then
                            TLog2("                 o grCropRedCircleArea.CopyFromScreen 23x23 took weirdly long: " & (lTimeStamp(1) - lTimeStamp(0)).ToString)
                        End If

                        Dim cCropRedCircleAreaPixel As New Drawing.Color
                        Dim pixelsRedCircle(iRedCircleUpdateCropWidth, iRedCircleUpdateCropWidth) As UInt16
                        Dim bCircleUpdated As Boolean = False
                        ' Seed probes cover the central 17 x 17 pixels in steps of 2 (offsets 3 to
                        ' 19), which is at most 81 probes, in column order; the first closed area
                        ' wins.
                        For k As Integer = (iRedCircleUpdateCropWidth - 1) / 2 - 8 To (iRedCircleUpdateCropWidth - 1) / 2 + 8 Step 2
                            For k2 As Integer = (iRedCircleUpdateCropWidth - 1) / 2 - 8 To (iRedCircleUpdateCropWidth - 1) / 2 + 8 Step 2
                                cCropRedCircleAreaPixel = imgCropRedCircleArea.GetPixel(k, k2)

                                If cCropRedCircleAreaPixel.R = 255 And cCropRedCircleAreaPixel.G = 0 And cCropRedCircleAreaPixel.B = 0 Then
                                    ReDim pixelsRedCircle(iRedCircleUpdateCropWidth, iRedCircleUpdateCropWidth)
                                    ' Cleared first, since a seed at the minimap edge in the
                                    ' first search may have raised it.
                                    bErrorInFunctionRedCircleClosedOutOfBounds = False
                                    Dim bRedCircleClosed As Boolean = RedCircleClosed(k, k2, pixelsRedCircle, imgCropRedCircleArea)

                                    ' This is checked before bRedCircleClosed, so a fill that
                                    ' touched the crop edge closes the tool with the bounds message.
                                    If bErrorInFunctionRedCircleClosedOutOfBounds Then
                                        TLog2("iX=" & k.ToString & " iY=" & k2.ToString)
                                        TLog2("Error: Red circle cropping area too small - please expand the area by at least 2x2 pixels!")
                                        If iLoggingMode >= 2 Then
                                            imgCropRedCircleArea.Save("UR2D 2 Sector Tool files\logs\" & System.DateTime.Now.Ticks & "16a failed bounds limit reached - " & dRedCircleWeightedMidOldX.ToString & " " & dRedCircleWeightedMidOldY.ToString & " iX " & k.ToString & " iY " & k2.ToString & " Px " & cCropRedCircleAreaPixel.ToString & ".png")
                                        End If
                                        ToolClosing()
                                    End If

                                    ' The old centre is saved before the new fit, because the
                                    ' sector test needs both.
                                    If bRedCircleClosed Then
                                        'Red Circle found
                                        dRedCircleWeightedMidOldX = dRedCircleWeightedMidX
                                        dRedCircleWeightedMidOldY = dRedCircleWeightedMidY
                                        dRedCircleWeightedMidX = 0
                                        dRedCircleWeightedMidY = 0
                                        dRedCircleWeightedPixels = 0

                                        For j1 As SByte = 0 To iRedCircleUpdateCropWidth - 1
                                            For j2 As SByte = 0 To iRedCircleUpdateCropWidth - 1
                                                If pixelsRedCircle(j1, j2) > 0 Then
                                                    dRedCircleWeightedMidX += j1 * pixelsRedCircle(j1, j2)
                                                    dRedCircleWeightedMidY += j2 * pixelsRedCircle(j1, j2)
                                                    dRedCircleWeightedPixels += pixelsRedCircle(j1, j2)
                                                End If
                                            Next
                                        Next

                                        dRedCircleWeightedMidX = dRedCircleWeightedMidX / dRedCircleWeightedPixels
                                        dRedCircleWeightedMidY = dRedCircleWeightedMidY / dRedCircleWeightedPixels

                                        ' The fit is in crop pixels, and adding the crop origin
                                        ' turns it back into minimap pixels. Example: 11.5 in a
                                        ' crop starting at 109 gives 120.5.
                                        dRedCircleWeightedMidX = iCropRedCircleAreaX + dRedCircleWeightedMidX
                                        dRedCircleWeightedMidY = iCropRedCircleAreaY + dRedCircleWeightedMidY

                                        ' Appending one entry per update keeps index n at the
                                        ' sample of frame 6 * n.
                                        ReDim Preserve tGameFrame(tGameFrame.Length)
                                        tGameFrame(tGameFrame.Length - 1).dRedCircleWeightedMidX = dRedCircleWeightedMidX
                                        tGameFrame(tGameFrame.Length - 1).dRedCircleWeightedMidY = dRedCircleWeightedMidY
                                        dRedCircleWeightedMidUpdateX = dRedCircleWeightedMidX - dRedCircleWeightedMidOldX
                                        dRedCircleWeightedMidUpdateY = dRedCircleWeightedMidY - dRedCircleWeightedMidOldY

                                        dRedCircleWeightedMidSpeedX = dRedCircleWeightedMidUpdateX * 10000000.0F / lTicksBetweenSyncStarts
                                        dRedCircleWeightedMidSpeedY = dRedCircleWeightedMidUpdateY * 10000000.0F / lTicksBetweenSyncStarts
                                        dRedCircleWeightedMidSpeed = Math.Abs(Math.Sqrt(dRedCircleWeightedMidSpeedX * dRedCircleWeightedMidSpeedX + dRedCircleWeightedMidSpeedY * dRedCircleWeightedMidSpeedY))

                                        ReDim Preserve dRedCircleWeightedMidSpeedAtSyncStart(dRedCircleWeightedMidSpeedAtSyncStart.Length)
                                        dRedCircleWeightedMidSpeedAtSyncStart(dRedCircleWeightedMidSpeedAtSyncStart.Count - 1) = dRedCircleWeightedMidSpeed

                                        TLog2("    - GF=" & lGameFrame.ToString("0000") & " RCwmXY=(" & dRedCircleWeightedMidX.ToString("000.000") & "|" & dRedCircleWeightedMidY.ToString("000.000") & ") v=" & dRedCircleWeightedMidSpeed.ToString("00.0000"))

                                        Try
                                            ' Refresh repaints PictureBox1 synchronously on this
                                            ' thread; an exception is logged and tracking
                                            ' continues.
                                            PictureBox1.Refresh()
                                        Catch ex As Exception
                                            TLog("Call PictureBox1.Refresh() failed!")
                                            TLog2("Call PictureBox1.Refresh() failed!")
                                        End Try

                                        bCircleUpdated = True
                                        ' Exit For leaves only the k2 loop; bCircleUpdated then
                                        ' ends the k loop.
                                        Exit For
                                    Else
                                        ' A red probe whose area is not closed, for example
                                        ' because a non-black pixel touches it orthogonally, ends
                                        ' the tool the first time it happens. One fresh capture of
                                        ' the crop is taken first and saved at logging mode 2 or
                                        ' higher.
                                        TLog2("16a) failed: " & dRedCircleWeightedMidOldX.ToString & "," & dRedCircleWeightedMidOldY.ToString & " iX " & k.ToString & " iY " & k2.ToString & " Px " & cCropRedCircleAreaPixel.ToString)
                                        'Problem: RedCircle is lost now!
                                        If Not bOneTimeScreenshotDone Then
                                            Try
                                                grCropRedCircleArea.CopyFromScreen(New Point(1291 - iMinimapWidth + 1 + iCropRedCircleAreaX, 129 + iCropRedCircleAreaY), Point.Empty, imgCropRedCircleArea.Size)
                                            Catch
                                                TLog2("16a) failed really badly")
                                            End Try
                                            If iLoggingMode >= 2 Then
                                                imgCropRedCircleArea.Save("UR2D 2 Sector Tool files\logs\" & System.DateTime.Now.Ticks & "16a failed" & dRedCircleWeightedMidOldX.ToString & " " & dRedCircleWeightedMidOldY.ToString & " iX " & k.ToString & " iY " & k2.ToString & " Px " & cCropRedCircleAreaPixel.ToString & ".png")
                                            End If
                                            bOneTimeScreenshotDone = True
                                            ToolClosing()
                                        End If
                                        TLog("5")
                                    End If
                                End If
                            Next k2

                            If bCircleUpdated Then
                                Exit For
                            End If
                        Next

                        ' No probe produced a closed red area, so the marker counts as lost and
                        ' the tool ends.
                        If Not bCircleUpdated Then
                            TLog2("24) Red circle not found: probably due to escape key hit! Tool closing...")
                            ToolClosing()
                        End If
                        updateTimeStamp(2)
                        GC.Collect()

                        ' 60 * 10^4 ticks is 60 ms from stamp 1, the end of the capture, to stamp
                        ' 2; a slower marker search ends the tool.
                        If lTimeStampDuration(2) > 60 * 10 ^ 4 Then
                            TLog2("screenshot at UR2D 2 Sector Tool files\logs\" & System.DateTime.Now.Ticks & "getpixel search for RC took too long.png has been saved!")
                            If iLoggingMode >= 2 Then
                                imgCropRedCircleArea.Save("UR2D 2 Sector Tool files\logs\" & System.DateTime.Now.Ticks & "getpixel search for RC took too long.png")
                            End If
                            ToolClosing()
                        End If
                        ' The indicator pixel is located from a fresh time crop, then
                        ' DetectGameStateRacingTimeTenthChanging blocks until it changes. This
                        ' wait paces the loop to the game's tenths.
                        Dim tTenthIndicatorPixel As SCREEN_POSITION = getGameStateRacingTimeTenthChangingIndicatorPixel()
                        updateTimeStamp(3)
                        GC.Collect()
                        DetectGameStateRacingTimeTenthChanging(tTenthIndicatorPixel)
                        updateTimeStamp(4)

                        ' Each completed wait is one tenth, or 6 frames. Example: 18 becomes 24,
                        ' and iTenthsPassed becomes 4.
                        lGameFrame += iGameFrameRecordingInterval

                        iTenthsPassed = Math.Floor(lGameFrame / iGameFrameRecordingInterval)

                        Dim intersection_x As Single
                        Dim intersection_y As Single

                        ' lGameFrame starts at 18 and grows by 6, so with both intervals at 6 this
                        ' test passes in every iteration.
                        If lGameFrame Mod iGameFrameSectorCheckInterval = 0 Then

                            ' Tests the segment from the previous to the current centre against
                            ' the next expected line only, so lines are crossed in file order. An
                            ' intersection at either end of either segment counts.
                            If get_line_intersection(dRedCircleWeightedMidOldX, dRedCircleWeightedMidOldY, dRedCircleWeightedMidX, dRedCircleWeightedMidY, tSectorLine(iNextSectorLine).x1, tSectorLine(iNextSectorLine).y1, tSectorLine(iNextSectorLine).x2, tSectorLine(iNextSectorLine).y2, intersection_x, intersection_y) Then
                                Dim sngCrossedFraction As Single 'passed fraction of the check interval when the sector line was crossed

                                ' sngCrossedFraction is the fraction of the step at which the
                                ' line was crossed. Example: old x 100, new x 110 and
                                ' intersection x 104 give 0.4. The y form is used when the
                                ' intersection lies at the old x, which covers a move with no
                                ' change in x.
                                If intersection_x <> dRedCircleWeightedMidOldX Then
                                    sngCrossedFraction = (intersection_x - dRedCircleWeightedMidOldX) / (dRedCircleWeightedMidX - dRedCircleWeightedMidOldX)
                                Else
                                    sngCrossedFraction = (intersection_y - dRedCircleWeightedMidOldY) / (dRedCircleWeightedMidY - dRedCircleWeightedMidOldY)
                                End If

                                lSectorLinesCrossedCount += 1

                                ' With 3 lines, the 1st, 2nd and 3rd crossings set the next index
                                ' to 1, 2 and 0, so line k is crossed at counts k + 1, k + 4 and
                                ' so on.
                                iNextSectorLine = lSectorLinesCrossedCount Mod tSectorLine.Count
                                ' The arrays grow by one per crossing, and index 0 keeps the
                                ' placeholder.
                                ReDim Preserve lSectorTime(lSectorLinesCrossedCount), lSectorTimeStamp(lSectorLinesCrossedCount), lSectorTimeType(lSectorLinesCrossedCount)

                                ' The stamp is in 1/10000 s. The previous position is at
                                ' lGameFrame - 6 frames, and the crossing adds sngCrossedFraction
                                ' of the 0.1 s step. Example: lGameFrame 606 and
                                ' sngCrossedFraction 0.4 give (600 / 60 + 0.04) * 10000 = 100400.
                                lSectorTimeStamp(lSectorLinesCrossedCount) = Math.Round(10000 * ((lGameFrame - iGameFrameSectorCheckInterval) / iGameFramesPerSecond + (1 / 10) * sngCrossedFraction))
                                ' For the first crossing this subtracts the placeholder 0, giving
                                ' the game time since sync start.
                                lSectorTime(lSectorLinesCrossedCount) = lSectorTimeStamp(lSectorLinesCrossedCount) - lSectorTimeStamp(lSectorLinesCrossedCount - 1)
                                lSectorTimeType(lSectorLinesCrossedCount) = SectorTimeType_NORMAL

                                '#Calculate PB / Audio Announcement:

                                If lSectorLinesCrossedCount >= 2 Then
                                    ' Sector k runs from line k - 1 to line k, modulo the line
                                    ' count. With 3 lines, crossing 2 closes sector 1, crossing 4
                                    ' closes sector 3, and crossing 5 closes sector 1 again.
                                    Dim iActualSectorNumber As Byte = (lSectorLinesCrossedCount - 2) Mod tSectorLine.Count + 1
                                    ' A negative value means faster than the record: the record is
                                    ' replaced, the record voice speaks and the records list is
                                    ' redrawn. Zero or a positive value shows a "+" difference and
                                    ' uses the non-record voice.
                                    Dim lSectorTimeRecordDiff As Long = lSectorTime(lSectorLinesCrossedCount) - lSectorTimeFastest(iActualSectorNumber - 1)
                                    Dim sSectorTimeRecordDiffBox As String

                                    sSectorTimeRecordDiffBox = ""
                                    If lSectorTimeRecordDiff < 0 Then
                                        If iTTSVoiceIDSectorPB <> -1 Then
                                            tts.voice = tts.getvoices.item(iTTSVoiceIDSectorPB)
                                        End If

                                        ' A record still at the no-record value shows no
                                        ' difference, since 9000 s minus the time is no real gain.
                                        If lSectorTimeFastest(iActualSectorNumber - 1) >= 90000000 Then
                                            sSectorTimeRecordDiffBox = ""
                                        Else
                                            sSectorTimeRecordDiffBox = "-" & Math.Round(Math.Abs(lSectorTimeRecordDiff) / 10000, 4).ToString(sSectorTimeDisplayFormat) & " PB"
                                        End If

                                        ' Kept in memory; SaveSectorRecords writes it to the
                                        ' records file when ToolClosing runs.
                                        lSectorTimeFastest(iActualSectorNumber - 1) = lSectorTime(lSectorLinesCrossedCount)
                                        lSectorTimeType(lSectorLinesCrossedCount) = SectorTimeType_FASTEST

                                        ' In the records list, item 0 is the "S PB:" header, items
                                        ' 1 to n are the sectors and item n + 1 is the sum, as
                                        ' built when the records load.
                                        For i As Integer = 0 To tSectorLine.Count - 1
                                            If lSectorTimeFastest(i) >= 90000000 Then
                                                ListBoxSectorRecords.Items.Item(i + 1) = (i + 1).ToString & " -.---"
                                            Else
                                                ListBoxSectorRecords.Items.Item(i + 1) = (i + 1).ToString & " " & Math.Round(lSectorTimeFastest(i) / 10000, 4).ToString(sSectorRecordsDisplayFormat)
                                            End If
                                        Next i

                                        Dim lSectorTimeFastestSum As Long = 0
                                        For i As Integer = 0 To tSectorLine.Count - 1
                                            lSectorTimeFastestSum += lSectorTimeFastest(i)
                                        Next i
                                        ' The sum is shown only when every sector has a record,
                                        ' because any sector still at 9 * 10^7 pushes the sum to
                                        ' at least that value.
                                        If lSectorTimeFastestSum < 90000000 Then
                                            ListBoxSectorRecords.Items.Item(tSectorLine.Count + 1) = "Sum = " & Math.Round(lSectorTimeFastestSum / 10000, 4).ToString(sSectorRecordsDisplayFormat)
                                        End If

                                        ListBoxSectorRecords.Refresh()
                                    Else
                                        If iTTSVoiceIDSectorNoPB <> -1 Then
                                            tts.voice = tts.getvoices.item(iTTSVoiceIDSectorNoPB)
                                        End If
                                        ' Equal times show "+0.0000".
                                        sSectorTimeRecordDiffBox = "+" & Math.Round(Math.Abs(lSectorTimeRecordDiff) / 10000, 4).ToString(sSectorTimeDisplayFormat)
                                    End If

                                    Dim sLapAndSectorNumber As String
                                    ' Lap number from the crossing count: with 3 lines, crossing 5
                                    ' gives floor(3 / 3) + 1 = lap 2.
                                    sLapAndSectorNumber = (Math.Floor((lSectorLinesCrossedCount - 2) / tSectorLine.Count) + 1).ToString("000")
                                    sLapAndSectorNumber = sLapAndSectorNumber & " " & iActualSectorNumber.ToString("00")
                                    Dim sSectorTime As String
                                    sSectorTime = sLapAndSectorNumber & " " & Math.Round((lSectorTimeStamp(lSectorLinesCrossedCount) - lSectorTimeStamp(lSectorLinesCrossedCount - ((lSectorLinesCrossedCount - 2) Mod tSectorLine.Count + 1))) / 10000, 4).ToString("00.000")

                                    Dim sTimeUsedForTTS As String = Math.Round((lSectorTime(lSectorLinesCrossedCount)) / 10000, 4).ToString(sSectorTimeDisplayFormat)
                                    TLog("         + " & sSectorTime & " " & sTimeUsedForTTS & " " & sSectorTimeRecordDiffBox & " [%CrossedSector: " & (sngCrossedFraction * 100).ToString("00") & "]")
                                    ' Data list item k is sector k, since item 0 holds the column
                                    ' header added when the records load.
                                    ListBoxSectorData.Items.Item(iActualSectorNumber) = sSectorTime & " " & sTimeUsedForTTS & " " & sSectorTimeRecordDiffBox
                                    ListBoxSectorData.Refresh()

                                    'Audio Announcement
                                    Dim iTTSOutputType As Byte = 1
                                    ' iTTSOutputType is fixed at 1, so the spoken text is the
                                    ' sector time with two decimals: 123456 becomes 12.3456 s and
                                    ' is spoken as 12.35.
                                    Select Case iTTSOutputType
                                        Case 1
                                            sTTS = (Math.Round(lSectorTime(lSectorLinesCrossedCount) / 10000, 4)).ToString(sSectorTimeTTSOutputFormat)
                                        Case 2
                                            Dim lSectorTimeRecordDiffRounded As Long = Math.Round((Math.Round(Math.Abs(lSectorTimeRecordDiff) / 10000, 4)))
                                            If lSectorTimeRecordDiffRounded < 0 Then
                                                sTTS = "-"
                                            End If
                                            If Math.Abs(lSectorTimeRecordDiffRounded) > 10000 Then
                                                sTTS = sTTS & lSectorTimeRecordDiffRounded.ToString(sSectorTimeDisplayFormat)
                                            Else
                                                sTTS = sTTS & Strings.Right(lSectorTimeRecordDiffRounded.ToString(sSectorTimeDisplayFormat), 2)
                                            End If
                                        Case 3
                                        Case 4
                                        Case 5

                                        Case Else
                                            sTTS = (Math.Round(lSectorTime(lSectorLinesCrossedCount) / 10000, 4)).ToString(sSectorTimeTTSOutputFormat)
                                    End Select

                                    ' Each crossing starts a new thread because SAPI's default
                                    ' speak call blocks until speech ends; a voice set to -1 stays
                                    ' silent.
                                    If lSectorTimeRecordDiff < 0 Then
                                        If iTTSVoiceIDSectorPB <> -1 Then
                                            thTTS = New Thread(AddressOf ThSubTTS)
                                            thTTS.Start()
                                        End If
                                    Else
                                        If iTTSVoiceIDSectorNoPB <> -1 Then
                                            thTTS = New Thread(AddressOf ThSubTTS)
                                            thTTS.Start()
                                        End If
                                    End If
                                End If
                            End If
                        End If

                        GC.Collect()
                        updateTimeStamp(5)

                        ' GetTotalMemory(True) runs a full collection before it reports the heap
                        ' size.
                        TLog2("Mem=" & GC.GetTotalMemory(True).ToString)

                        GC.Collect()
                    Loop
                End If

                Dim bTempMM As Boolean = False

                If bTempMM And Not bTrackDetected Then
                    grCropMinimapArea.CopyFromScreen(New Point(1003, 98), Point.Empty, imgCropMinimapArea.Size)
                    Dim cCropMinimapPixel As Drawing.Color
                    cCropMinimapPixel = New Drawing.Color
                    Dim bBW(280, 50) As Boolean

                    For x As Integer = 0 To 279
                        For y As Integer = 0 To 49
                            cCropMinimapPixel = imgCropMinimapArea.GetPixel(x, y)
                            If cCropMinimapPixel.R > 200 And cCropMinimapPixel.G > 200 And cCropMinimapPixel.B > 200 Then
                                bBW(x, y) = True
                            Else
                                bBW(x, y) = False
                            End If
                        Next y
                    Next x

                    Dim files() As String = Directory.GetFiles("C:\Program Files (x86)\Steam\steamapps\workshop\content\1285230", "*.*", SearchOption.AllDirectories)

                    Dim iTrackFiles As Integer = 0
                    Dim iCarFiles As Integer = 0
                    Dim iGhostSavFiles As Integer = 0
                    Dim sFileName As String
                    For k As Integer = 0 To files.Count - 1
                        sFileName = System.IO.Path.GetFileName(files(k))
                        Select Case sFileName
                            Case "ghost_lap.sav"
                                iGhostSavFiles += 1
                            Case "minimap.png"
                                iTrackFiles += 1
                            Case "car_base.png"
                                iCarFiles += 1
                            Case Else
                                Continue For
                        End Select
                    Next k
                    TLog("Files found: " & files.Count.ToString)
                    TLog(" - Tracks: " & iTrackFiles.ToString)
                    TLog(" - Cars: " & iCarFiles.ToString)
                    TLog(" - ghost_lap.sav files (from deleted tracks): " & iGhostSavFiles.ToString)

                    bTrackDetected = True
                End If

                If bTrackDetected = False Then
                    ' Reads the track's pixel size from track.png in the track ID subfolder of the
                    ' content folder. A missing file makes the Bitmap constructor throw, and
                    ' nothing here catches it. The ID "base Malaysia" gets a fixed size instead of
                    ' the image's.
                    Dim imgTrack As New Bitmap(Path.Combine(sContentFolderPath, sTrackID, "track.png"))
                    iTrackWidth = imgTrack.Width
                    iTrackHeight = imgTrack.Height
                    bTrackIsBaseTrack = False
                    bTrackDetected = True
                    TLog("08) Track detected: ")
                    TLog("    - ID: " & sTrackID)
                    TLog("    - Size: " & iTrackWidth.ToString & " x " & iTrackHeight.ToString)
                    If sTrackID = "base Malaysia" Then
                        iTrackWidth = 3586
                        iTrackHeight = 1793
                    End If
                    bTrackDetected = True
                End If

                If bTrackDetected And Not (bMinimapSizeDetected) Then
                    If bTrackIsBaseTrack Then
                        iMinimapWidth = 380
                        iMinimapHeight = 380
                    Else
                        ' The minimap width grows linearly from 175 at track width 1812 to 280 at
                        ' 6144 and is clamped outside that range. Example: 3978 gives 175 + 105 *
                        ' 2166 / 4332 = 227.5, rounded away from zero to 228.
                        If iTrackWidth < 1812 Then
                            iMinimapWidth = 175
                        ElseIf iTrackWidth > 6 * 1024 Then
                            iMinimapWidth = 280 '6144
                        Else
                            iMinimapWidth = Math.Round((175 + 105 * (iTrackWidth - 1812) / (6144 - 1812)), MidpointRounding.AwayFromZero)
                        End If

                        ' Scales by iScreenBigWidth / 1280, a factor of 1.05, then keeps the
                        ' track's aspect ratio. Example: 228 gives 239.4, rounded to 239, and
                        ' a 3978 x 1989 track then gets a height of 120.
                        iMinimapWidth = Math.Round(iMinimapWidth * iScreenBigWidth / 1280, MidpointRounding.AwayFromZero)
                        iMinimapHeight = Math.Round(iMinimapWidth * iTrackHeight / iTrackWidth, MidpointRounding.AwayFromZero)
                    End If
                    TLog("08b) Minimap size detected:")
                    TLog("     - " & iMinimapWidth.ToString & " x " & iMinimapHeight.ToString)
                    bMinimapSizeDetected = True
                End If

                ' The sector file has one line per sector line, with four numbers x1 y1 x2 y2 in
                ' track.png pixels separated by single spaces. A blank or malformed line throws in
                ' CShort; a missing file is logged and tried again on the next tick.
                If bTrackDetected And Not (bSectorsLoaded) Then
                    If Not Directory.Exists(Application.StartupPath & "\UR2D 2 Sector Tool files\sectors") Then
                        Directory.CreateDirectory(Application.StartupPath & "\UR2D 2 Sector Tool files\sectors")
                    End If
                    Dim sSectorLinesFile As String = Application.StartupPath & "\UR2D 2 Sector Tool files\sectors\" & sTrackID & ".txt"
                    If System.IO.File.Exists(sSectorLinesFile) Then

                        Dim tSRSectorLine As StreamReader = My.Computer.FileSystem.OpenTextFileReader(sSectorLinesFile)

                        Dim sLineText As String
                        Dim iSectorNumber As Int16 = 0
                        While Not (tSRSectorLine.EndOfStream)
                            sLineText = tSRSectorLine.ReadLine
                            Dim sLineValues As String() = Split(sLineText, " ")
                            iSectorNumber = iSectorNumber + 1
                            ReDim Preserve tSectorLine(iSectorNumber - 1)
                            tSectorLine(iSectorNumber - 1).x1 = CShort(sLineValues(0))
                            tSectorLine(iSectorNumber - 1).y1 = CShort(sLineValues(1))
                            tSectorLine(iSectorNumber - 1).x2 = CShort(sLineValues(2))
                            tSectorLine(iSectorNumber - 1).y2 = CShort(sLineValues(3))
                        End While

                        TLog("08c) Sectors loaded: " & tSectorLine.Count.ToString)
                        ' Records start at the no-record value, and the records file then replaces
                        ' them.
                        ReDim lSectorTimeFastest(tSectorLine.Count - 1)
                        Dim iCount As Int16
                        For iCount = 0 To tSectorLine.Count - 1
                            TLog("     - " & tSectorLine(iCount).x1.ToString & " " & tSectorLine(iCount).y1.ToString & " " & tSectorLine(iCount).x2.ToString & " " & tSectorLine(iCount).y2.ToString)
                            lSectorTimeFastest(iCount) = 90000000
                        Next

                        'Multiply the track coordinates with the scale from its size to the minimap size
                        For iCount = 0 To tSectorLine.Count - 1
                            ' Example: x1 of 1989 on a 3978-wide track with a 239-wide minimap
                            ' becomes 1989 * 239 / 3978 = 119.5.
                            tSectorLine(iCount).x1 = tSectorLine(iCount).x1 * iMinimapWidth / iTrackWidth
                            tSectorLine(iCount).y1 = tSectorLine(iCount).y1 * iMinimapHeight / iTrackHeight
                            tSectorLine(iCount).x2 = tSectorLine(iCount).x2 * iMinimapWidth / iTrackWidth
                            tSectorLine(iCount).y2 = tSectorLine(iCount).y2 * iMinimapHeight / iTrackHeight
                        Next
                        TLog2("08c) Sectors Position in Minimap:")

                        For iCount = 0 To tSectorLine.Count - 1
                            TLog2("     - " & tSectorLine(iCount).x1.ToString("000.00") & " " & tSectorLine(iCount).y1.ToString("000.00") & " " & tSectorLine(iCount).x2.ToString("000.00") & " " & tSectorLine(iCount).y2.ToString("000.00"))
                        Next

                        tSRSectorLine.Close()

                        ' From here on, the racing-state check can pass on a later tick.
                        bSectorsLoaded = True
                        'Redraw image immediately - especially on pixelsize changes
                        PictureBox1.Refresh()
                    Else
                        TLog("08c) Sectors file not found: " & sSectorLinesFile)
                    End If
                End If

                If Not Directory.Exists(Application.StartupPath & "\UR2D 2 Sector Tool files\records\sectors") Then
                    Directory.CreateDirectory(Application.StartupPath & "\UR2D 2 Sector Tool files\records\sectors")
                End If
                ' Records live in records\sectors under the track ID. The folder is ensured and
                ' the name is set on every tick, before the one-time load.
                sFileNameSectorRecords = Application.StartupPath & "\UR2D 2 Sector Tool files\records\sectors\" & sTrackID & ".txt"

                ' The records file has one line per sector in 1/10000 s, with 9*10^7 meaning
                ' none. Its line count sets the length of lSectorTimeFastest, while the
                ' display and save loops use tSectorLine.Count. Both files must therefore list
                ' the same number of sectors, and the records wait until the sector lines are
                ' loaded.
                If bTrackDetected And bSectorsLoaded And Not (bSectorRecordsLoaded) Then
                    If System.IO.File.Exists(sFileNameSectorRecords) Then
                        Dim tSRSectorRecords As StreamReader = My.Computer.FileSystem.OpenTextFileReader(sFileNameSectorRecords)

                        Dim iSectorNumber As Int16 = 0
                        Dim lSectorTimeFastestSum As Long = 0
                        ' Each line is converted implicitly to Long. Values at or above 9 * 10^7
                        ' show as "-.---" and still add to the sum, which then shows "--.---".
                        While Not (tSRSectorRecords.EndOfStream)
                            ReDim Preserve lSectorTimeFastest(iSectorNumber)
                            lSectorTimeFastest(iSectorNumber) = tSRSectorRecords.ReadLine
                            If lSectorTimeFastest(iSectorNumber) >= 9 * 10 ^ 7 Then
                                ListBoxSectorRecords.Items.Add((iSectorNumber + 1).ToString & " -.---")
                            Else
                                ListBoxSectorRecords.Items.Add((iSectorNumber + 1).ToString & " " & Math.Round(lSectorTimeFastest(iSectorNumber) / 10 ^ 4, 4).ToString(sSectorRecordsDisplayFormat))
                            End If

                            lSectorTimeFastestSum = lSectorTimeFastestSum + lSectorTimeFastest(iSectorNumber)
                            'Array index stays 0-based, only the displayed sector number starts at 1
                            iSectorNumber = iSectorNumber + 1
                        End While
                        If lSectorTimeFastestSum < 9 * 10 ^ 7 Then
                            ListBoxSectorRecords.Items.Add("Sum = " & Math.Round(lSectorTimeFastestSum / 10 ^ 4, 4).ToString(sSectorRecordsDisplayFormat))
                        Else
                            ListBoxSectorRecords.Items.Add("Sum = --.---")
                        End If

                        ' The logged count and the loop below use tSectorLine.Count, so the
                        ' records file needs at least that many lines.
                        TLog("08c2) Sector Records loaded: " & tSectorLine.Count.ToString)
                        Dim iCount As Int16
                        For iCount = 0 To tSectorLine.Count - 1
                            TLog("      - Sector " & (iCount + 1).ToString("00") & ": " & Math.Round(lSectorTimeFastest(iCount) / 10 ^ 4, 4).ToString("0.0000"))
                        Next
                        tSRSectorRecords.Close()

                    Else
                        TLog("08c2) Sector Records file not found: " & sFileNameSectorRecords)
                        TLog("      - Creating sectorrecords.txt")
                        ' A new records file gets one no-record line per sector line.
                        Dim tSWSectorRecords As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(sFileNameSectorRecords, True)
                        ReDim lSectorTimeFastest(tSectorLine.Count - 1)
                        For iCount As Integer = 0 To tSectorLine.Count - 1
                            lSectorTimeFastest(iCount) = 90000000
                            tSWSectorRecords.WriteLine(lSectorTimeFastest(iCount).ToString)
                            ListBoxSectorRecords.Items.Add((iCount + 1).ToString & " -.---")
                        Next
                        ListBoxSectorRecords.Items.Add("Sum = --.---")
                        tSWSectorRecords.Close()
                    End If

                    ' The data list gets a header line at item 0, then one placeholder per sector
                    ' at items 1 to n, which are overwritten as sectors close.
                    ListBoxSectorData.Items.Clear()
                    ListBoxSectorData.Items.Add("Lap S_ Sec_1-S_ Sec_S_ +-ToPB   ..")
                    For iCount2 As Integer = 0 To tSectorLine.Count - 1
                        ListBoxSectorData.Items.Add("--- " & (iCount2 + 1).ToString("00") & " --.--- -.---")
                    Next

                    bSectorRecordsLoaded = True
                    ListBoxSectorData.Refresh()
                End If
            End If

            If bGameStateRacingIndicatorFound Then
                If bWindowNameIsUR2D2 Then
                    If bRedCircleDetected Then
                    End If
                End If
            End If
        End If
        GC.Collect()
    End Sub

    Private Sub PictureBox1_Paint(sender As Object, e As PaintEventArgs) Handles PictureBox1.Paint
        Dim bTestDot As Integer = 1

        If bTestDot = 1 Then
            Dim ga As Graphics = e.Graphics
            Dim bTestLap As Boolean = False
            Dim bTestDotSquare As Boolean = False
            Dim iTest As Integer
        Else

        End If

        Dim darkBlueBrush As System.Drawing.SolidBrush
    End Sub

    Public Sub TestSubToCallThread()
        Dim iTest As Boolean = 0
    End Sub

    ''' <summary>
    ''' Frame counter for a worker thread: it polls one of six window pixels, chosen by lGameFrame
    ''' mod 6, and adds a frame whenever that pixel's blue channel is below 255. It shares
    ''' lGameFrame with the tracking loop without locking and repeats while
    ''' bGameStateRacingIndicatorFound is True.
    ''' </summary>
    Public Sub ThSubCropTimeArea() 'Thread 1
        Do
            Select Case lGameFrame Mod 6
                Case 0
                    cCropTimeAreaPixel = getPixelOfWindow(hwndRacing, 878, 92)
                Case 1
                    cCropTimeAreaPixel = getPixelOfWindow(hwndRacing, 867, 93)
                Case 2
                    cCropTimeAreaPixel = getPixelOfWindow(hwndRacing, 877, 86)
                Case 3
                    cCropTimeAreaPixel = getPixelOfWindow(hwndRacing, 878, 93)
                Case 4
                    cCropTimeAreaPixel = getPixelOfWindow(hwndRacing, 871, 93)
                Case 5
                    cCropTimeAreaPixel = getPixelOfWindow(hwndRacing, 701, 82)
                    Dim lGameFrame2 As Long = lGameFrame + 1
                    If lGameFrame2 Mod 100 = 0 Then
                        If lGameFrame2 Mod 1000 = 0 Then
                            If lGameFrame2 Mod 6000 = 0 Then

                            Else

                            End If
                        Else

                        End If
                    Else

                    End If

                Case Else

            End Select

            If cCropTimeAreaPixel.B <> 255 Then 'B = blue
                lGameFrame += 1
            End If
        Loop Until bGameStateRacingIndicatorFound = False
    End Sub

    ''' <summary>
    ''' Overwrites the records file with one line per sector line, in the format the loader reads.
    ''' It is called from ToolClosing, whose callers all run inside the tracking loop, after the
    ''' sector lines and the file name are set.
    ''' </summary>
    Sub SaveSectorRecords()
        TLog2("    - Saving Sector Records...")
        Dim sTW1 As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(sFileNameSectorRecords, False)
        For i As Integer = 0 To tSectorLine.Count - 1
            sTW1.WriteLine(lSectorTimeFastest(i).ToString)
        Next
        sTW1.Close()
    End Sub

    ''' <summary>
    ''' FromOle reads the COLORREF's low byte as red, then green, then blue.
    ''' </summary>
    Public Shared Function getPixelColor(ByVal hdc As IntPtr, ByVal X As Integer, ByVal Y As Integer) As Color
        Dim rgb As Integer = GetPixel(hdc, X, Y)
        Return ColorTranslator.FromOle(rgb)
    End Function

    ''' <summary>
    ''' The window DC includes the non-client area, so x and y count from the window's outer
    ''' top-left corner, borders included. A DC is taken and released on each call.
    ''' </summary>
    Public Function getPixelOfWindow(ByRef hwnd As IntPtr, ByVal x As Integer, ByVal y As Integer) As Drawing.Color
        Dim hdc As IntPtr = User32.GetWindowDC(hwnd)
        getPixelOfWindow = getPixelColor(hdc, x, y)
        User32.ReleaseDC(hwnd, hdc)
    End Function

    ''' <summary>
    ''' Reads a w by h block through one window DC. The array's upper bounds are w and h, so it has
    ''' a spare column and row.
    ''' </summary>
    Public Function getPixelsOfWindow(ByRef hwnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal w As UInt16, ByVal h As UInt16) As Color(,)
        Dim hdc As IntPtr = User32.GetWindowDC(hwnd)

        Dim cPix(w, h) As Color
        For dX As Int16 = 0 To w - 1
            For dY As Int16 = 0 To h - 1
                cPix(dX, dY) = getPixelColor(hdc, x + dX, y + dY)
            Next dY
        Next dX
        User32.ReleaseDC(hwnd, hdc)
        getPixelsOfWindow = cPix
    End Function

    ''' <summary>
    ''' Gives the same result, but each pixel takes and releases its own DC through
    ''' getPixelOfWindow.
    ''' </summary>
    Public Function getPixelsOfWindowSlow(ByRef hwnd As IntPtr, ByVal x As Integer, ByVal y As Integer, ByVal w As UInt16, ByVal h As UInt16) As Color(,)
        Dim hdc As IntPtr = User32.GetWindowDC(hwnd)

        Dim cPix(w, h) As Color
        For dX As Int16 = 0 To w - 1
            For dY As Int16 = 0 To h - 1
                cPix(dX, dY) = getPixelOfWindow(hwnd, x + dX, y + dY)
            Next dY
        Next dX
        User32.ReleaseDC(hwnd, hdc)
        getPixelsOfWindowSlow = cPix
    End Function

    ''' <summary>
    ''' Lists every integer offset within radius 23 of the centre, from index 1 up, sorted by
    ''' squared radius through insertion as each point is added. A swap happens only on a strictly
    ''' smaller radius, so equal radii keep scan order. pOvalLoop(1) ends as 0, 0, and index 0 is
    ''' never written.
    ''' </summary>
    Private Sub CreateOvalLoopPoints(ByRef pOvalLoop() As POINTOVALLOOP)
        Dim iOvalPointsCount As Integer = 0

        Dim iX2 As Integer
        Dim iY2 As Integer
        Dim iRadiusSquared As Integer
        Dim iiX As Integer
        Dim iiY As Integer
        Dim iiRadiusSquared As Integer

        For iX As Integer = 0 To iCropWidth * 2
            For iY As Integer = 0 To iCropWidth * 2

                iX2 = iX - iCropWidth
                iY2 = iY - iCropWidth

                iRadiusSquared = iX2 * iX2 + iY2 * iY2
                If iRadiusSquared <= iCropWidth * iCropWidth Then
                    iOvalPointsCount += 1
                    pOvalLoop(iOvalPointsCount).x = iX2
                    pOvalLoop(iOvalPointsCount).y = iY2
                    pOvalLoop(iOvalPointsCount).iRadiusSquared = iRadiusSquared
                    ' Check if pixel radius is smaller by sorting itself into the already found points
                    For j As Integer = iOvalPointsCount - 1 To 1 Step -1
                        ' if squared radius is smaller than the one of the point before, then swap both points
                        If pOvalLoop(j + 1).iRadiusSquared < pOvalLoop(j).iRadiusSquared Then
                            iiX = pOvalLoop(j + 1).x
                            iiY = pOvalLoop(j + 1).y
                            iiRadiusSquared = pOvalLoop(j + 1).iRadiusSquared
                            pOvalLoop(j + 1).x = pOvalLoop(j).x
                            pOvalLoop(j + 1).y = pOvalLoop(j).y
                            pOvalLoop(j + 1).iRadiusSquared = pOvalLoop(j).iRadiusSquared
                            pOvalLoop(j).x = iiX
                            pOvalLoop(j).y = iiY
                            pOvalLoop(j).iRadiusSquared = iiRadiusSquared
                        Else
                            ' all further points in the loop are not bigger, so we can exit here
                            Exit For
                        End If
                    Next
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' Recursive flood fill from a red seed over the 8-neighbourhood, marking red pixels reached
    ''' with 2 and pure black pixels next to them with 1. An orthogonal neighbour that is neither
    ''' black nor red (255, 0, 0) makes the area open and returns False; a diagonal neighbour that
    ''' is not black is ignored. True means every red pixel reached is closed off orthogonally by
    ''' black. Example: a single red pixel with black above, below, left and right returns True.
    ''' </summary>
    Public Function RedCircleClosed(ByVal x As Short, ByVal y As Short, ByRef iPixelType As UShort(,), ByRef imgCompareAreaBitmap As Bitmap) As Boolean
        Dim cPixel As Drawing.Color
        Dim cNeighbourPixel As Drawing.Color
        Dim bStrictBorder As Boolean = False
        ' Marking the seed first stops the recursion from returning to it; the dX = dY = 0 case
        ' then finds it marked and skips it.
        iPixelType(x, y) = 2
        Dim dX, dY As Short
        Dim iWidth As Short = imgCompareAreaBitmap.Width
        Dim iHeight As Short = imgCompareAreaBitmap.Height
        For dX = -1 To 1
            For dY = -1 To 1
                ' The red area and its rim must lie inside the bitmap. A neighbour outside
                ' raises bErrorInFunctionRedCircleClosedOutOfBounds, which the caller checks
                ' after the call returns, and the area counts as not closed.
                If x + dX < 0 Or x + dX >= iWidth Or y + dY < 0 Or y + dY >= iHeight Then
                    TLog2("Error: Bounds: " & x.ToString & " " & dX.ToString & " " & y.ToString & " " & dY.ToString)
                    bErrorInFunctionRedCircleClosedOutOfBounds = True
                    Return False
                End If
                ' Marked pixels are skipped, which ends the recursion on red pixels already
                ' visited.
                If iPixelType(x + dX, y + dY) > 0 Then
                Else
                    cPixel = imgCompareAreaBitmap.GetPixel(x + dX, y + dY)
                    If cPixel.R = 0 And cPixel.G = 0 And cPixel.B = 0 Then
                        If bStrictBorder Then
                            If dX * dY = 0 Then
                                iPixelType(x + dX, y + dY) = 1
                            Else
                                Dim bWhiteFound As Boolean = False
                                For n As Integer = -1 To 1
                                    For o As Integer = -1 To 1
                                        If n = 0 And o = 0 Then
                                        Else
                                            If iPixelType(x + dX + n, y + dY + o) > 0 Then
                                            Else
                                                cNeighbourPixel = imgCompareAreaBitmap.GetPixel(x + dX + n, y + dY + o)
                                                If cNeighbourPixel.R = 255 And cNeighbourPixel.G = 255 And cNeighbourPixel.B = 255 Then
                                                    bWhiteFound = True
                                                    Exit For
                                                End If
                                            End If
                                        End If
                                    Next
                                    If bWhiteFound Then
                                        Exit For
                                    End If
                                Next
                                If Not bWhiteFound Then
                                    iPixelType(x + dX, y + dY) = 1
                                End If
                            End If
                        Else
                            iPixelType(x + dX, y + dY) = 1
                        End If
                    ElseIf dX * dY = 0 Then
                        If cPixel.R = 255 And cPixel.G = 0 And cPixel.B = 0 Then
                            ' The recursion depth grows with the size of the red area. A False
                            ' from any branch returns False at once and leaves partial marks in
                            ' the array.
                            If RedCircleClosed(x + dX, y + dY, iPixelType, imgCompareAreaBitmap) Then
                            Else
                                Return False
                            End If
                        Else
                            Return False
                        End If
                    Else
                    End If
                End If
            Next
        Next
        Return True
    End Function

    Sub initGameTimeCharWidths()
        'Set Width of Dot
        iGameTimeCharWidth(0) = 1
        iGameTimeCharWidth(10) = 7
    End Sub

    ''' <summary>
    ''' Blocks until the tenth digit's indicator pixel stops being lit (blue below 250).
    ''' tScreenPosition is a copy, so the nudge below stays local. After 1.5 * 10^6 ticks (0.15 s)
    ''' from StopWatchStart it gives up, saves a crop and calls ToolClosing.
    ''' </summary>
    Sub DetectGameStateRacingTimeTenthChanging(ByVal tScreenPosition As SCREEN_POSITION)
        bDetectGameStateRacingTimeTenthChangingCroppedSaved = False

        TLog2("DetectGameStateRacingTimeTenthChanging time stamp 1: " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)

        ' Looks in the time crop taken by getGameStateRacingTimeTenthChangingIndicatorPixel for a
        ' lit pixel at column offsets -1 to 2 around the expected one, in that order, and shifts
        ' the screen x by the first hit. With no hit, the position stays as it is.
        For i As Integer = -1 To 2
            If imgCropTimeArea.GetPixel((iGameStateRacingTimeCharDotOffsetX + iDotXDiffToNextChar + iGameStateRacingTimeTenthIndicatorPixelOffsetX + i), iGameStateRacingTimeTenthIndicatorPixelOffsetY).B >= 250 Then
                tScreenPosition.x = tScreenPosition.x + i
                TLog2("tScreenPosition.x/y=" & tScreenPosition.x.ToString & "/" & tScreenPosition.y.ToString & " i was: " & i.ToString)
                Exit For
            End If
        Next

        TLog2("DetectGameStateRacingTimeTenthChanging time stamp 2 (before Do Start): " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)

        Dim bTenthChanged As Boolean = False
        Do
            TLog2("DetectGameStateRacingTimeTenthChanging time stamp 3.1 (Do Start, in Do Loop): " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)
            If System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart > 1.5 * 10 ^ 6 Then
                TLog2("DetectGameStateRacingTimeTenthChanging failed to catch tenth changing or started too late")
                Dim imgCropTimeAreaTooLate As Bitmap = New Bitmap(90 + 20, 16)
                TLog2("ticks passed now1: " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)
                Dim grCropTimeAreaTooLate As Drawing.Graphics = Drawing.Graphics.FromImage(imgCropTimeAreaTooLate)
                TLog2("ticks passed now2: " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)
                ' The left edge adds up to 778, the same as ToolClosing's crop, and the crop is
                ' 110 x 16 pixels.
                grCropTimeAreaTooLate.CopyFromScreen(New Point(502 + 222 - 20 + 74, 82), Point.Empty, imgCropTimeAreaTooLate.Size)
                TLog2("ticks passed now3: " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)
                If iLoggingMode >= 2 Then
                    imgCropTimeAreaTooLate.Save("UR2D 2 Sector Tool files\logs\" & System.DateTime.Now.Ticks & " cropT " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString & " after  cropTenth at Gameframe " & getTimeStringByGameFrame(lGameFrame, 2) & ".png")
                End If
                bDetectGameStateRacingTimeTenthChangingCroppedSaved = True
                TLog2("ticks passed now4: " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)
                ToolClosing()
            End If
            TLog2("DetectGameStateRacingTimeTenthChanging time stamp 3.2a (crop tenth): " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)
            ' Screen coordinates again: one 1 x 1 capture of the indicator pixel per pass.
            grCropTimeTenthIndicatorPixel.CopyFromScreen(New Point(tScreenPosition.x, tScreenPosition.y), Point.Empty, imgCropTimeTenthIndicatorPixel.Size)
            TLog2("DetectGameStateRacingTimeTenthChanging time stamp 3.2b (crop tenth end): " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)

            If 0 And Not bDetectGameStateRacingTimeTenthChangingCroppedSaved Then
                TLog2("Saving GameTime Image")
                Dim imgCropTenth As Bitmap = New Bitmap(28 * 2, 16 * 2)
                Dim grCropTenth As Drawing.Graphics = Drawing.Graphics.FromImage(imgCropTenth)
                grCropTenth.CopyFromScreen(New Point(tScreenPosition.x - 28, tScreenPosition.y - 16), Point.Empty, imgCropTenth.Size)
                If iLoggingMode >= 2 Then
                    imgCropTenth.Save("UR2D 2 Sector Tool files\logs\" & System.DateTime.Now.Ticks & " Tenth at Gameframe " & lGameFrame.ToString & ".png")
                End If
                bDetectGameStateRacingTimeTenthChangingCroppedSaved = True
                TLog2("Saving GameTime Image done")
            End If
            ' A pixel that is still lit means the old digit is showing; the first unlit read ends
            ' the wait.
            If imgCropTimeTenthIndicatorPixel.GetPixel(0, 0).B >= 250 Then
                TLog2("imgCropTimeTenthIndicatorPixel.GetPixel(0, 0)=" & imgCropTimeTenthIndicatorPixel.GetPixel(0, 0).ToString)
            Else
                bTenthChanged = True
            End If
            TLog2("DetectGameStateRacingTimeTenthChanging time stamp 3.3 (imgCropTimeTenthIndicatorPixel.GetPixel done): " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)
        Loop Until bTenthChanged
    End Sub

    ''' <summary>
    ''' Crops the time area, finds the decimal dot column and returns the screen position of one
    ''' pixel of the current tenth digit. It ends the tool when called more than 10^6 ticks (0.1 s)
    ''' after StopWatchStart.
    ''' </summary>
    Function getGameStateRacingTimeTenthChangingIndicatorPixel() As SCREEN_POSITION
        iGameStateRacingTimeCharDotOffsetX = -1

        ' All three ranges give the same limit of 72.
        If lGameFrame < 60 * 10 * 100 Then
            iGameStateRacingTimeCharDotOffsetMaxX = iGameStateRacingTimeCharDotOffsetMaxXMax
        ElseIf lGameFrame < 60 * 10 * 1000 Then
            iGameStateRacingTimeCharDotOffsetMaxX = iGameStateRacingTimeCharDotOffsetMaxXMax
        Else
            iGameStateRacingTimeCharDotOffsetMaxX = iGameStateRacingTimeCharDotOffsetMaxXMax
        End If

        Dim tResultsSCREEN_POSITION As SCREEN_POSITION

        TLog2("getGameStateRacingTimeTenthChangingIndicatorPixel time stamp 1 (before crop): " & (System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart).ToString)
        If System.DateTime.Now.Ticks - lStopWatchLogTimeStampStart > 1 * 10 ^ 6 Then
            TLog2("getGameStateRacingTimeTenthChangingIndicatorPixel started too late")
            ToolClosing()
        End If
        grCropTimeArea.CopyFromScreen(New Point(iCropTimeAreaStartX, iCropTimeAreaStartY), Point.Empty, imgCropTimeArea.Size)

        'Search DOTX
        For i As Byte = 0 To iGameStateRacingTimeCharDotOffsetMaxX

            ' The dot column is the first column from 0 to 72 whose rows 0 to 13 are all unlit
            ' (blue below 250) and whose rows 14 and 15 are both lit; -1 remains when no column
            ' matches.
            iGameStateRacingTimeCharDotOffsetX = i
            For j As Byte = 0 To 13
                cCropTimeAreaPixel = imgCropTimeArea.GetPixel(i, j)

                If cCropTimeAreaPixel.B >= 250 Then
                    iGameStateRacingTimeCharDotOffsetX = -1
                    Exit For
                End If
            Next

            If iGameStateRacingTimeCharDotOffsetX <> -1 Then
                For j As Byte = 14 To 15
                    cCropTimeAreaPixel = imgCropTimeArea.GetPixel(i, j)
                    If cCropTimeAreaPixel.B < 250 Then 'unequal pixel detected
                        iGameStateRacingTimeCharDotOffsetX = -1
                        Exit For
                    End If
                Next
            End If
            If iGameStateRacingTimeCharDotOffsetX <> -1 Then
                Exit For
            End If

        Next
        TLog2("iGameStateRacingTimeCharDotOffsetX = " & iGameStateRacingTimeCharDotOffsetX.ToString)

        'SET TENTHOFFSET
        Select Case (lGameFrame / iGameFrameRecordingInterval) Mod 10
            Case 0
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 6
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 0 + 14
            Case 1
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 2
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 5
            Case 2
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 0
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 0 + 12
            Case 3
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 0
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 0
            Case 4
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 0
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 0 + 11
            Case 5
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 0
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 0
            Case 6
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 0
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 0 + 7
            Case 7
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 0
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 0
            Case 8
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 0
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 0 + 11
            Case 9
                iGameStateRacingTimeTenthIndicatorPixelOffsetX = 7
                iGameStateRacingTimeTenthIndicatorPixelOffsetY = 8
        End Select

        TLog2("tSP.x = iCropTimeAreaStartX (" & iCropTimeAreaStartX.ToString & ") + iGameStateRacingTimeCharDotOffsetX(" & iGameStateRacingTimeCharDotOffsetX.ToString & ") + iDotXDiffToNextChar(" & iDotXDiffToNextChar.ToString & ") + iGameStateRacingTimeTenthIndicatorPixelOffsetX(" & iGameStateRacingTimeTenthIndicatorPixelOffsetX.ToString & ")")
        ' Example: a dot at column 40 and digit 9 give x = 815 + 40 + 8 + 7 = 870 and y = 82 + 8 =
        ' 90.
        tResultsSCREEN_POSITION.x = iCropTimeAreaStartX + iGameStateRacingTimeCharDotOffsetX + iDotXDiffToNextChar + iGameStateRacingTimeTenthIndicatorPixelOffsetX
        tResultsSCREEN_POSITION.y = iCropTimeAreaStartY + iGameStateRacingTimeTenthIndicatorPixelOffsetY
        getGameStateRacingTimeTenthChangingIndicatorPixel = tResultsSCREEN_POSITION
    End Function

    ''' <summary>
    ''' Solves p0 + t * (p1 - p0) = p2 + s * (p3 - p2), where dFactor2 is t on the movement and
    ''' dFactor1 is s on the sector line, both accepted from 0 to 1 inclusive. Parallel or
    ''' zero-length segments make the shared denominator 0, and the Single division then gives
    ''' infinity or NaN, which fail the range test and return False. Example: a move from 100,50 to
    ''' 110,50 and a line from 104,40 to 104,60 give s 0.5 and t 0.4, so i_x is 104.
    ''' </summary>
    Public Function get_line_intersection(ByVal p0_x As Single, ByVal p0_y As Single, ByVal p1_x As Single, ByVal p1_y As Single, ByVal p2_x As Single, ByVal p2_y As Single, ByVal p3_x As Single, ByVal p3_y As Single, ByRef i_x As Single, ByRef i_y As Single) As Boolean
        Dim dDir1X As Single = p1_x - p0_x
        Dim dDir1Y As Single = p1_y - p0_y
        Dim dDir2X As Single = p3_x - p2_x
        Dim dDir2Y As Single = p3_y - p2_y
        Dim dFactor1 As Single = (-dDir1Y * (p0_x - p2_x) + dDir1X * (p0_y - p2_y)) / (-dDir2X * dDir1Y + dDir1X * dDir2Y)
        Dim dFactor2 As Single = (dDir2X * (p0_y - p2_y) - dDir2Y * (p0_x - p2_x)) / (-dDir2X * dDir1Y + dDir1X * dDir2Y)
        If dFactor1 >= 0 And dFactor1 <= 1 And dFactor2 >= 0 And dFactor2 <= 1 Then
            i_x = p0_x + dFactor2 * dDir1X
            i_y = p0_y + dFactor2 * dDir1Y
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Runs on a worker thread: a comma used as the culture's decimal separator is turned into a
    ''' dot before the shared voice speaks sTTS, so 12,35 becomes 12.35.
    ''' </summary>
    Public Sub ThSubTTS()
        sTTS = sTTS.Replace(",", ".")
        tts.speak(sTTS)
    End Sub

    ''' <summary>
    ''' Final path of the tool. At logging mode 2 or higher it saves a capture of the time display
    ''' (142 x 16 at 778, 82). It then writes the sector records and crop data, closes the log and
    ''' ends the process with End, so no call to it returns.
    ''' </summary>
    Public Sub ToolClosing()
        TLog2("24) Tool Closing")
        TLog2("Saving last GameTime Image")
        Dim imgCropLastGameTime As Bitmap = New Bitmap(142, 16)
        Dim grCropLastGameTime As Drawing.Graphics = Drawing.Graphics.FromImage(imgCropLastGameTime)
        grCropLastGameTime.CopyFromScreen(New Point(778, 82), Point.Empty, imgCropLastGameTime.Size)
        If iLoggingMode >= 2 Then
            imgCropLastGameTime.Save("UR2D 2 Sector Tool files\logs\" & System.DateTime.Now.Ticks & " Tenth at Gameframe " & lGameFrame.ToString & ".png")
        End If
        bDetectGameStateRacingTimeTenthChangingCroppedSaved = True
        bEndOfLoopTookTooLongScreenshotTaken = True
        TLog2("Saving last imgCropTimeArea")
        If iLoggingMode >= 2 Then
            imgCropTimeArea.Save("UR2D 2 Sector Tool files\logs\" & System.DateTime.Now.Ticks & " last imgCropTimeArea.png")
        End If
        SaveSectorRecords()
        SaveCropData()
        If iLoggingMode >= 1 Then
            fLog.Close()
        End If
        End
    End Sub

    Public Sub SaveCropData()
        If Not Directory.Exists(Application.StartupPath & "\UR2D 2 Sector Tool files\cropdata") Then
            Directory.CreateDirectory(Application.StartupPath & "\UR2D 2 Sector Tool files\cropdata")
        End If
        ' False overwrites the file; the folder is ensured first, since this may be the first
        ' save.
        Dim tSW As StreamWriter = My.Computer.FileSystem.OpenTextFileWriter(sFileNameCropData, False)
        For i As Integer = 3 To arrGameStateRacingTimeCharDotOffsetX.Length - 1
            tSW.WriteLine(arrGameStateRacingTimeCharDotOffsetX(i))
        Next
        tSW.Close()
    End Sub

    Public Sub LoadCropData()
        If System.IO.File.Exists(sFileNameCropData) Then
            TLog2("15) Loading Crop Data...")
            Dim tSR As StreamReader = My.Computer.FileSystem.OpenTextFileReader(sFileNameCropData)
            While Not tSR.EndOfStream
                ' Each line is appended as a new element and converted implicitly to Byte, so a
                ' value outside 0 to 255 or a non-number throws. An absent file leaves the three
                ' leading slots alone.
                ReDim Preserve arrGameStateRacingTimeCharDotOffsetX(arrGameStateRacingTimeCharDotOffsetX.Length)
                arrGameStateRacingTimeCharDotOffsetX(arrGameStateRacingTimeCharDotOffsetX.Length - 1) = tSR.ReadLine
            End While
            tSR.Close()
        Else
        End If
    End Sub

    Private Sub Form1_FormClosing(sender As Object, e As FormClosingEventArgs) Handles Me.FormClosing
        TLog2("STEP 24) Form1_FormClosing")
    End Sub

    Private Sub Form1_FormClosed(sender As Object, e As FormClosedEventArgs) Handles Me.FormClosed
        TLog2("STEP 24) Form1_FormClosed")
        If iLoggingMode >= 1 Then
            fLog.Close()
        End If
    End Sub

    ''' <summary>
    ''' GetWindowDC and ReleaseDC are used in pairs on the same handle by the pixel readers above.
    ''' </summary>
    Public Class User32
        Declare Function GetDesktopWindow Lib "user32.dll" () As IntPtr

        Declare Function GetWindowDC Lib "user32.dll" (ByVal hwnd As IntPtr) As IntPtr
        Declare Function ReleaseDC Lib "user32.dll" (ByVal hwnd As IntPtr, ByVal hdc As IntPtr) As Integer

        <StructLayout(LayoutKind.Sequential)> Public Structure RECT
            Public left As Integer
            Public top As Integer
            Public right As Integer
            Public bottom As Integer
        End Structure

        Declare Function GetWindowRect Lib "user32.dll" (ByVal hwnd As IntPtr, ByRef lpRect As RECT) As Integer
    End Class

    ''' <summary>
    ''' Sector line ends as Single values, in track.png pixels when read and in minimap pixels after
    ''' scaling.
    ''' </summary>
    Public Structure CHECKLINE
        Dim x1, y1, x2, y2 As Single
    End Structure

    ''' <summary>
    ''' Marker centre in minimap pixels at one tenth of game time.
    ''' </summary>
    Public Structure GAME_FRAME
        Dim dRedCircleWeightedMidX As Single
        Dim dRedCircleWeightedMidY As Single
    End Structure

    Public Structure GHOST_LAP
        Dim iMillisecondsPassedAfterCrossingStartLine As Byte 'in multiplications of 0.1sec, concerning an ingame-time of 1 Min or more
        Dim iMillisecondsPassedAfterCrossingFinishLine As Byte 'this timing might be cut, if current record time is less than 1 Min
        Dim iGameFrame() As GAME_FRAME
    End Structure

    Public Structure POINTAPI
        Dim x As Long
        Dim y As Long
    End Structure

    ''' <summary>
    ''' Offset from the crop centre: -23 to 23 fits SByte, and iRadiusSquared runs from 0 to 529.
    ''' </summary>
    Public Structure POINTOVALLOOP
        Dim x, y As SByte
        Dim iRadiusSquared As Integer
    End Structure

    ''' <summary>
    ''' Matches the Win32 RECT layout of four 32-bit values, so GetWindowRect can fill it ByRef.
    ''' </summary>
    Private Structure RECT
        Public Left As Int32
        Public Top As Int32
        Public Right As Int32
        Public Bottom As Int32
    End Structure

    Public Structure RECTLONG
        Public Left As Long
        Public Top As Long
        Public Right As Long
        Public Bottom As Long
    End Structure

    ''' <summary>
    ''' Screen coordinates of one pixel, as used by CopyFromScreen.
    ''' </summary>
    Public Structure SCREEN_POSITION
        Dim x As Short
        Dim y As Short
    End Structure
End Class
