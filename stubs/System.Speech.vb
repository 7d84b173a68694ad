' Stand-in for System.Speech.Synthesis (Windows' speech synthesizer; Mono has none): hands the text
' to espeak-ng (Debian package espeak-ng), which speaks it.
Imports System.Diagnostics
Imports System.Text

Namespace System.Speech.Synthesis

    Public Class SpeechSynthesizer

        ''' <summary>Speaking rate, -10 (slowest) to 10 (fastest).</summary>
        Public Property Rate As Integer
        ''' <summary>Volume, 0 to 100.</summary>
        Public Property Volume As Integer = 100

        Public Sub Speak(textToSpeak As String)
            Using espeak As Process = Start(textToSpeak)
                espeak.WaitForExit()
            End Using
        End Sub

        Public Sub SpeakAsync(textToSpeak As String)
            Start(textToSpeak)
        End Sub

        ' The text goes in on standard input, so nothing in it is read as an option; what espeak-ng
        ' writes to standard error (no sound card here) is read and dropped.
        Private Function Start(textToSpeak As String) As Process
            Dim info As New ProcessStartInfo("espeak-ng", $"--stdin -b 1 -s {175 + Rate * 20} -a {Volume * 2}") With {
                .UseShellExecute = False,
                .RedirectStandardInput = True,
                .RedirectStandardError = True
            }
            Dim espeak As Process = Process.Start(info)
            espeak.BeginErrorReadLine()
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(textToSpeak)
            espeak.StandardInput.BaseStream.Write(bytes, 0, bytes.Length)
            espeak.StandardInput.Close()
            Return espeak
        End Function

        Public Sub Dispose()
        End Sub

    End Class

End Namespace
