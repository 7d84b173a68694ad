' Stand-in for System.Speech.Synthesis (Windows' speech synthesizer; Mono has none): hands the text
' to espeak-ng (Debian package espeak-ng), which speaks it.
Imports System.Diagnostics
Imports System.Text

Namespace System.Speech.Synthesis

    Public Class SpeechSynthesizer
        Implements IDisposable

        Private ReadOnly _running As New List(Of Process)
        Private _rate As Integer = 0
        Private _volume As Integer = 100

        ''' <summary>Speaking rate, -10 (slowest) to 10 (fastest).</summary>
        Public Property Rate As Integer
            Get
                Return _rate
            End Get
            Set(value As Integer)
                If value < -10 OrElse value > 10 Then Throw New ArgumentOutOfRangeException(NameOf(Rate))
                _rate = value
            End Set
        End Property

        ''' <summary>Volume, 0 to 100.</summary>
        Public Property Volume As Integer
            Get
                Return _volume
            End Get
            Set(value As Integer)
                If value < 0 OrElse value > 100 Then Throw New ArgumentOutOfRangeException(NameOf(Volume))
                _volume = value
            End Set
        End Property

        ''' <summary>Speaks the text and returns when it is done.</summary>
        Public Sub Speak(textToSpeak As String)
            Dim espeak As Process = Start(textToSpeak)
            Dim errors As String = espeak.StandardError.ReadToEnd()
            espeak.WaitForExit()
            Dim exitCode As Integer = espeak.ExitCode
            Forget(espeak)
            If exitCode <> 0 Then Throw New InvalidOperationException($"espeak-ng failed ({exitCode}): {errors}")
        End Sub

        ''' <summary>Starts speaking the text and returns at once.</summary>
        Public Sub SpeakAsync(textToSpeak As String)
            Dim espeak As Process = Start(textToSpeak)
            AddHandler espeak.Exited, Sub() Forget(espeak)
            espeak.EnableRaisingEvents = True
            espeak.BeginErrorReadLine()
        End Sub

        ' The text goes in on standard input, so nothing in it is read as an option.
        Private Function Start(textToSpeak As String) As Process
            If textToSpeak Is Nothing Then Throw New ArgumentNullException(NameOf(textToSpeak))
            Dim arguments As String = $"--stdin -b 1 -s {175 + _rate * 20} -a {_volume * 2}"
            Dim info As New ProcessStartInfo("espeak-ng", arguments) With {
                .UseShellExecute = False,
                .RedirectStandardInput = True,
                .RedirectStandardError = True,
                .CreateNoWindow = True
            }
            Dim espeak As Process = Process.Start(info)
            SyncLock _running
                _running.Add(espeak)
            End SyncLock
            Dim bytes As Byte() = Encoding.UTF8.GetBytes(textToSpeak)
            espeak.StandardInput.BaseStream.Write(bytes, 0, bytes.Length)
            espeak.StandardInput.Close()
            Return espeak
        End Function

        Private Sub Forget(espeak As Process)
            SyncLock _running
                _running.Remove(espeak)
            End SyncLock
            espeak.Dispose()
        End Sub

        ''' <summary>Stops any speech still running.</summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            Dim running As List(Of Process)
            SyncLock _running
                running = New List(Of Process)(_running)
                _running.Clear()
            End SyncLock
            For Each espeak In running
                Try
                    If Not espeak.HasExited Then espeak.Kill()
                Catch ex As InvalidOperationException
                End Try
            Next
        End Sub

    End Class

End Namespace
