' Stand-in for the Windows SAPI.SpVoice COM object, which Linux lacks. Form1 makes it with
' CreateObject("SAPI.spvoice") and calls it late-bound; the speech is handed on to espeak-ng.
Imports System.Collections.Generic
Imports System.Runtime.InteropServices

''' <summary>
''' One installed espeak-ng voice: its language name, as espeak-ng -v takes it, and its
''' description from espeak-ng's voice list.
''' </summary>
Public Class SpVoiceToken
    Public ReadOnly Language As String
    Private ReadOnly sDescription As String

    Public Sub New(ByVal sLanguage As String, ByVal sVoiceName As String)
        Language = sLanguage
        sDescription = sVoiceName
    End Sub

    Public Function GetDescription() As String
        Return sDescription
    End Function
End Class

<ProgId("SAPI.SpVoice")>
Public Class SpVoice
    ''' <summary>0 to 100, as in SAPI; espeak-ng's amplitude 100 is its normal loudness.</summary>
    Public Property Volume As Integer = 100
    Public Property Voice As SpVoiceToken
    Private tVoices As List(Of SpVoiceToken)

    ''' <summary>
    ''' The voices espeak-ng has installed, in the order of "espeak-ng --voices": a table
    ''' whose columns are priority, language, age/gender, voice name and file. Read once,
    ''' since the tool asks for the list at every sector it announces.
    ''' </summary>
    Public Function GetVoices() As List(Of SpVoiceToken)
        If tVoices IsNot Nothing Then Return tVoices
        tVoices = New List(Of SpVoiceToken)
        Dim sLines() As String = RunEspeak("--voices", True).Split(ControlChars.Lf)
        For i As Integer = 1 To sLines.Length - 1
            Dim sColumns() As String = sLines(i).Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
            If sColumns.Length >= 4 Then tVoices.Add(New SpVoiceToken(sColumns(1), sColumns(3)))
        Next
        Return tVoices
    End Function

    ''' <summary>Speaks the text with the chosen voice and volume and returns when done.</summary>
    Public Sub Speak(ByVal sText As String)
        If sText = "" Then Return
        Dim sVoiceArgument As String = ""
        If Voice IsNot Nothing Then sVoiceArgument = "-v " & Voice.Language & " "
        RunEspeak(sVoiceArgument & "-a " & Volume.ToString & " """ & sText & """", False)
    End Sub

    Private Shared Function RunEspeak(ByVal sArguments As String, ByVal bReadOutput As Boolean) As String
        Dim tInfo As New ProcessStartInfo("espeak-ng", sArguments)
        tInfo.UseShellExecute = False
        tInfo.RedirectStandardOutput = bReadOutput
        tInfo.RedirectStandardError = True
        Using tProcess As Process = Process.Start(tInfo)
            Dim sOutput As String = If(bReadOutput, tProcess.StandardOutput.ReadToEnd(), "")
            tProcess.StandardError.ReadToEnd()
            tProcess.WaitForExit()
            Return sOutput
        End Using
    End Function
End Class
