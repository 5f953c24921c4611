Imports System.Collections.Generic
Imports System.Diagnostics
Imports System.Drawing
Imports System.IO
Imports System.Threading
Imports System.Windows.Forms

''' <summary>
''' A test's own folder, with the tool and the game stand-in started as the README starts them;
''' Dispose ends every process it started, also when the test fails.
''' </summary>
Public NotInheritable Class Harness
    Implements IDisposable

    Public Shared ReadOnly Root As String = Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "..", "..", "..", ".."))
    Public Const ToolFiles As String = "UR2D 2 Sector Tool files"
    Public ReadOnly Folder As String = Path.Combine(Path.GetTempPath(), "ur2d-test-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly tProcesses As New List(Of Process)

    Private Declare Function XOpenDisplay Lib "libX11.so.6" (ByVal sName As IntPtr) As IntPtr
    Private Declare Function XDefaultRootWindow Lib "libX11.so.6" (ByVal hDisplay As IntPtr) As IntPtr
    Private Declare Function XWarpPointer Lib "libX11.so.6" (ByVal hDisplay As IntPtr, ByVal hSource As IntPtr, ByVal hDestination As IntPtr, ByVal iSourceX As Integer, ByVal iSourceY As Integer, ByVal iSourceWidth As Integer, ByVal iSourceHeight As Integer, ByVal iX As Integer, ByVal iY As Integer) As Integer
    Private Declare Function XSetInputFocus Lib "libX11.so.6" (ByVal hDisplay As IntPtr, ByVal hWindow As IntPtr, ByVal iRevertTo As Integer, ByVal lTime As IntPtr) As Integer
    Private Declare Function XCloseDisplay Lib "libX11.so.6" (ByVal hDisplay As IntPtr) As Integer

    Public Sub New()
        Directory.CreateDirectory(Folder)
    End Sub

    Public Function ToolFile(ByVal sRelativePath As String) As String
        Return Path.Combine(Folder, "tool", ToolFiles, sRelativePath)
    End Function

    ''' <summary>stubs/start on the tool folder; a PATH prefix puts a logging espeak-ng first.</summary>
    Public Function StartTool(Optional ByVal sPathPrefix As String = Nothing) As Process
        Return Start("bash", """" & Path.Combine(Root, "stubs", "start") & """ """ & Path.Combine(Folder, "tool") & """", sPathPrefix)
    End Function

    Public Function StartGame(ByVal sPathFile As String) As Process
        Return Start("mono", """" & Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "GameStandIn.exe") & """ """ & sPathFile & """", Nothing)
    End Function

    Private Function Start(ByVal sFile As String, ByVal sArguments As String, ByVal sPathPrefix As String) As Process
        Dim tInfo As New ProcessStartInfo(sFile, sArguments) With {.UseShellExecute = False}
        If sPathPrefix IsNot Nothing Then tInfo.EnvironmentVariables("PATH") = sPathPrefix & ":" & Environment.GetEnvironmentVariable("PATH")
        Dim tProcess As Process = Process.Start(tInfo)
        tProcesses.Add(tProcess)
        Return tProcess
    End Function

    ''' <summary>A blank 1600 x 1000 track.png in CONTENT/TRACKID, whose size gives a 184 x 115 minimap.</summary>
    Public Shared Sub LayTrack(ByVal sContentFolder As String, ByVal sTrackID As String)
        Directory.CreateDirectory(Path.Combine(sContentFolder, sTrackID))
        Using tTrack As New Bitmap(1600, 1000)
            tTrack.Save(Path.Combine(sContentFolder, sTrackID, "track.png"), Imaging.ImageFormat.Png)
        End Using
    End Sub

    ''' <summary>Runs a command to its end and returns what it printed.</summary>
    Public Shared Function Run(ByVal sFile As String, ByVal sArguments As String) As String
        Dim tInfo As New ProcessStartInfo(sFile, sArguments) With {.UseShellExecute = False, .RedirectStandardOutput = True}
        Using tProcess As Process = Process.Start(tInfo)
            Dim sOutput As String = tProcess.StandardOutput.ReadToEnd()
            tProcess.WaitForExit()
            Return sOutput
        End Using
    End Function

    ''' <summary>
    ''' Puts the pointer at a screen position, with the keyboard focus following it: the window
    ''' there is the one in front. The bottom-right corner is beyond the overlay, where no window is.
    ''' </summary>
    Public Shared Sub PointAt(ByVal x As Integer, ByVal y As Integer)
        Dim hDisplay As IntPtr = XOpenDisplay(IntPtr.Zero)
        XWarpPointer(hDisplay, IntPtr.Zero, XDefaultRootWindow(hDisplay), 0, 0, 0, 0, x, y)
        XSetInputFocus(hDisplay, New IntPtr(1), 0, IntPtr.Zero)
        XCloseDisplay(hDisplay)
    End Sub

    Public Shared Sub PointAtNoWindow()
        PointAt(Screen.PrimaryScreen.Bounds.Width - 1, Screen.PrimaryScreen.Bounds.Height - 1)
    End Sub

    Public Shared Function WaitFor(ByVal tCondition As Func(Of Boolean), ByVal iSeconds As Integer) As Boolean
        Dim tEnd As DateTime = DateTime.Now.AddSeconds(iSeconds)
        While DateTime.Now < tEnd
            If tCondition() Then Return True
            Thread.Sleep(100)
        End While
        Return tCondition()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each tProcess As Process In tProcesses
            If Not tProcess.HasExited Then tProcess.Kill()
            tProcess.WaitForExit()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
