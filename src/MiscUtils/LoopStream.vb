' Wraps an NAudio WaveStream so that reads carry on from the start when the source runs out,
' repeating playback while EnableLooping is True. Format, length and position pass straight
' through to the source, so Position reports the place within the current pass.
Imports NAudio.Wave

Namespace MiscUtils
Public Class LoopStream
    Inherits WaveStream
    Private ReadOnly sourceStream As WaveStream
    Public Sub New(sourceStream As WaveStream)
        Me.sourceStream = sourceStream
        Me.EnableLooping = True
    End Sub
    Property EnableLooping As Boolean

    Public Overrides ReadOnly Property WaveFormat As WaveFormat
        Get
            Return sourceStream.WaveFormat
        End Get
    End Property

    Public Overrides ReadOnly Property Length As Long
        Get
            Return Me.sourceStream.Length
        End Get
    End Property

    Public Overrides Property Position As Long
        Get
            Return Me.sourceStream.Position
        End Get
        Set(value As Long)
            Me.sourceStream.Position = value
        End Set
    End Property

    ''' <summary>
    ''' Keeps reading until count bytes are filled. For example, with 1000 bytes left and count
    ''' 4096, it copies 1000 bytes, rewinds, then reads 3096 from the start.
    ''' </summary>
    Public Overrides Function Read(buffer As Byte(), offset As Integer, count As Integer) As Integer
        Dim totalBytesRead As Integer = 0

        While totalBytesRead < count
            Dim bytesRead As Integer = Me.sourceStream.Read(buffer, offset + totalBytesRead, count - totalBytesRead)
            If bytesRead = 0 Then
                ' A zero read at position 0 means the source has no data, and rewinding would loop
                ' forever. With looping off, the short total signals the end.
                If Me.sourceStream.Position = 0 OrElse Not Me.EnableLooping Then
                    ' something wrong with the source stream
                    Exit While
                End If
                ' loop
                Me.sourceStream.Position = 0
            End If
            totalBytesRead += bytesRead
        End While

        Return totalBytesRead
    End Function
End Class
End Namespace
