Imports System.Speech.Synthesis

Namespace MiscUtils
    ''' <summary>Reads text aloud through the system's speech synthesizer.</summary>
    Public Class Speech
        ''' <summary>rate runs from -10 (slow) to 10 (fast), volume from 0 to 100; async returns at once.</summary>
        Public Sub say(text As String, rate As Integer, async As Boolean, volume As Integer)
            Dim synth As New SpeechSynthesizer With {.Rate = rate, .Volume = volume}
            If async Then
                synth.SpeakAsync(text)
            Else
                synth.Speak(text)
                synth.Dispose()
            End If
        End Sub
    End Class
End Namespace
