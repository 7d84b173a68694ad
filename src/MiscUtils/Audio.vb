Imports System.IO
Imports NAudio.Wave

Namespace MiscUtils
''' <summary>
''' Plays up to sixteen sounds at once, from disk files or embedded resources, each on a numbered
''' channel with its own WaveOut device and reader fields. play and playFromResource claim the
''' lowest free channel, record it in the channel dictionaries and start the device. That channel's
''' PlaybackStopped handler then either restarts a looping sound or disposes the device and readers
''' and frees the channel. play, playFromResource, play(id) and the handlers pass their work to
''' g_WebUI.runOnUIThread. Callers keep the returned channel number, or the stored name, to query
''' and stop sounds later.
''' </summary>
Public Class Audio

    ''' <summary>
    ''' Readers for sounds played from disk. The number in the name is the channel number, from 1 to
    ''' 16.
    ''' </summary>
    Private audioFile_1 As AudioFileReader = Nothing
    ''' <summary>
    ''' play assigns these fields and the stopped handlers dispose the readers, but nothing resets a
    ''' field to Nothing. After a channel is freed, its field still refers to the last disk reader
    ''' used on that channel until play reuses the channel.
    ''' </summary>
    Private audioFile_2 As AudioFileReader = Nothing
    Private audioFile_3 As AudioFileReader = Nothing
    Private audioFile_4 As AudioFileReader = Nothing
    Private audioFile_5 As AudioFileReader = Nothing
    Private audioFile_6 As AudioFileReader = Nothing
    Private audioFile_7 As AudioFileReader = Nothing
    Private audioFile_8 As AudioFileReader = Nothing
    Private audioFile_9 As AudioFileReader = Nothing
    Private audioFile_10 As AudioFileReader = Nothing
    Private audioFile_11 As AudioFileReader = Nothing
    Private audioFile_12 As AudioFileReader = Nothing
    Private audioFile_13 As AudioFileReader = Nothing
    Private audioFile_14 As AudioFileReader = Nothing
    Private audioFile_15 As AudioFileReader = Nothing
    Private audioFile_16 As AudioFileReader = Nothing

    ''' <summary>
    ''' Decoded streams for sounds played from embedded resources. The number in the name is the
    ''' channel number.
    ''' </summary>
    Private audioFile_1_rez As WaveStream = Nothing
    ''' <summary>
    ''' playFromResource assigns only these fields, and play assigns only the plain audioFile_N
    ''' fields. A channel that has carried both kinds of sound over time therefore holds a reader in
    ''' each field, and the stopped handler disposes whichever ones are set.
    ''' </summary>
    Private audioFile_2_rez As WaveStream = Nothing
    Private audioFile_3_rez As WaveStream = Nothing
    Private audioFile_4_rez As WaveStream = Nothing
    Private audioFile_5_rez As WaveStream = Nothing
    Private audioFile_6_rez As WaveStream = Nothing
    Private audioFile_7_rez As WaveStream = Nothing
    Private audioFile_8_rez As WaveStream = Nothing
    Private audioFile_9_rez As WaveStream = Nothing
    Private audioFile_10_rez As WaveStream = Nothing
    Private audioFile_11_rez As WaveStream = Nothing
    Private audioFile_12_rez As WaveStream = Nothing
    Private audioFile_13_rez As WaveStream = Nothing
    Private audioFile_14_rez As WaveStream = Nothing
    Private audioFile_15_rez As WaveStream = Nothing
    Private audioFile_16_rez As WaveStream = Nothing

    ''' <summary>
    ''' WithEvents ties each Handles clause to whatever object the field holds, so assigning a new
    ''' WaveOut in play or playFromResource moves the PlaybackStopped handler to that new device.
    ''' The number in the name is the channel number.
    ''' </summary>
    Private WithEvents waveOut_1 As WaveOut = Nothing
    ''' <summary>
    ''' A new WaveOut is created each time the channel is claimed. The stopped handler disposes it
    ''' when the channel is freed but keeps the reference, so stop(channel) and play(id) must only
    ''' reach a device while its channel is registered; both check a dictionary first.
    ''' </summary>
    Private WithEvents waveOut_2 As WaveOut = Nothing
    Private WithEvents waveOut_3 As WaveOut = Nothing
    Private WithEvents waveOut_4 As WaveOut = Nothing
    Private WithEvents waveOut_5 As WaveOut = Nothing
    Private WithEvents waveOut_6 As WaveOut = Nothing
    Private WithEvents waveOut_7 As WaveOut = Nothing
    Private WithEvents waveOut_8 As WaveOut = Nothing
    Private WithEvents waveOut_9 As WaveOut = Nothing
    Private WithEvents waveOut_10 As WaveOut = Nothing
    Private WithEvents waveOut_11 As WaveOut = Nothing
    Private WithEvents waveOut_12 As WaveOut = Nothing
    Private WithEvents waveOut_13 As WaveOut = Nothing
    Private WithEvents waveOut_14 As WaveOut = Nothing
    Private WithEvents waveOut_15 As WaveOut = Nothing
    Private WithEvents waveOut_16 As WaveOut = Nothing

    ''' <summary>
    ''' A key present here means the channel is taken. The Boolean value is always True and is never
    ''' read.
    ''' </summary>
    Private ReadOnly dicAudioChannels As Dictionary(Of Integer, Boolean) = New Dictionary(Of Integer, Boolean)()
    ''' <summary>
    ''' A key present here means the PlaybackStopped handler restarts the channel instead of
    ''' releasing it.
    ''' </summary>
    Private ReadOnly dicLoopChannels As Dictionary(Of Integer, Boolean) = New Dictionary(Of Integer, Boolean)()
    ''' <summary>
    ''' Maps a channel to the name it was started with. This is the resolved full path for sounds
    ''' from disk and the resource name as passed for embedded sounds. isPlaying and stop(file)
    ''' match against these strings.
    ''' </summary>
    Private ReadOnly dicFileNames As Dictionary(Of Integer, String) = New Dictionary(Of Integer, String)()
    ''' <summary>
    ''' play and AudioFileIsOnDisk combine only when the length is above zero, while stop(file) and
    ''' isPlaying always call Path.Combine. With an empty folder Path.Combine returns the name
    ''' unchanged, so all four treat the name alike.
    ''' </summary>
    Private _baseDir As String = ""
    Private _cache As Dictionary(Of String, AudioFileReader) = New Dictionary(Of String, AudioFileReader)()
    ''' <summary>
    ''' Selects which resource lookup playFromResource uses; it has no effect on play.
    ''' </summary>
    Private _internalMode As Boolean = False

    ''' <summary>
    ''' Internal mode stays off here, so playFromResource looks up data through
    ''' g_WebUI.Resources.readBytes first and falls back to Utils.GetResourceAsByteArray.
    ''' </summary>
    Public Sub New()
        _internalMode = False
    End Sub

    ''' <summary>
    ''' When interalUse is True, playFromResource reads only through readBytesLocal.
    ''' </summary>
    Public Sub New(interalUse As Boolean)
        _internalMode = interalUse
    End Sub
    ''' <summary>
    ''' This folder is prefixed to names in play, isPlaying, stop(file) and AudioFileIsOnDisk. While
    ''' it is empty, names are used as given.
    ''' </summary>
    Public Sub setBaseAudioDir(d As String)
        ' Changing the folder does not rewrite names already stored in dicFileNames. Sounds
        ' started under the old folder keep their old full paths, and stop(file) and isPlaying
        ' still match them when given that full path, because Path.Combine keeps a rooted second
        ' argument.
        _baseDir = d
    End Sub

    'stopping all sounds
    Public Sub stopAllSounds()

        ' The loop walks the fixed range 1 to 16 rather than dicFileNames itself, because stopping
        ' a channel can lead the stopped handler to remove that channel's entry.
        For i As Integer = 1 To 16
            ' dicFileNames decides which channels are stopped. play and playFromResource fill it
            ' together with dicAudioChannels, and the stopped handler removes both, so the two
            ' hold the same keys between calls.
            If dicFileNames.ContainsKey(i) Then
                ' stop(channel) clears the loop flag before stopping the device, so looping
                ' channels are ended here too instead of restarting.
                [stop](i)
            End If
        Next
    End Sub

    'stopping all looping sounds
    Public Sub stopAllLoopingSounds()
        For i As Integer = 1 To 16
            ' Only channels that are registered and also flagged to loop are stopped. One-shot
            ' sounds keep playing to their end and free their channels through the stopped handler
            ' as usual.
            If dicFileNames.ContainsKey(i) AndAlso dicLoopChannels.ContainsKey(i) Then
                [stop](i)
            End If
        Next
    End Sub

    'stopping a sound by using the id that would be retured when we start the audio
    Public Sub [stop](channel As Integer)
        ' The loop flag is cleared before the device is stopped because the PlaybackStopped
        ' handler checks dicLoopChannels. A flag still present would make the handler rewind and
        ' play the sound again instead of freeing the channel.
        If dicFileNames.ContainsKey(channel) Then
            If dicLoopChannels.ContainsKey(channel) Then
                dicLoopChannels.Remove(channel)
            End If
            ' Every key in dicFileNames comes from getAvailableChannel, so it lies between 1 and
            ' 16 and one case always matches. This method does no cleanup itself: WaveOut.Stop
            ' leads to PlaybackStopped, and that handler disposes the channel's objects and frees
            ' the channel.
            Select Case channel
                ' Channel 1 is registered only after play or playFromResource has assigned
                ' waveOut_1, so the field holds that channel's current device here.
                Case 1 : waveOut_1.Stop()
                Case 2 : waveOut_2.Stop()
                Case 3 : waveOut_3.Stop()
                Case 4 : waveOut_4.Stop()
                Case 5 : waveOut_5.Stop()
                Case 6 : waveOut_6.Stop()
                Case 7 : waveOut_7.Stop()
                Case 8 : waveOut_8.Stop()
                Case 9 : waveOut_9.Stop()
                Case 10 : waveOut_10.Stop()
                Case 11 : waveOut_11.Stop()
                Case 12 : waveOut_12.Stop()
                Case 13 : waveOut_13.Stop()
                Case 14 : waveOut_14.Stop()
                Case 15 : waveOut_15.Stop()
                Case 16 : waveOut_16.Stop()
            End Select
        End If
    End Sub
    ''' <summary>
    ''' The name is resolved against the base folder only when that combined path exists; otherwise
    ''' it is used as given. This lets it match both full paths stored by play and bare resource
    ''' names stored by playFromResource. A stored full path passes through unchanged, because
    ''' Path.Combine returns its second argument when that argument is rooted.
    ''' </summary>
    Public Sub [stop](file As String)

        ' For example, with base folder C:\snd and file hit.wav, the check is on C:\snd\hit.wav.
        ' When it exists, the search uses the same full path that play stored. No extension is
        ' appended here, so hit alone does not match a stored C:\snd\hit.wav.
        If My.Computer.FileSystem.FileExists(Path.Combine(_baseDir, file)) Then
            file = Path.Combine(_baseDir, file)
        End If

        If dicFileNames IsNot Nothing AndAlso dicFileNames.Count <> 0 Then
            ' Only the first channel whose stored name matches is stopped, because Exit For ends
            ' the search. The comparison ignores case, as Windows file names do.
            For Each kvp As KeyValuePair(Of Integer, String) In dicFileNames
                If kvp.Value.ToLower() = file.ToLower() Then
                    ' When one name is playing on several channels, as happens after starting it
                    ' twice, each call stops only one of them. stop(channel) with the numbers that
                    ' play returned reaches a particular channel.
                    [stop](kvp.Key)
                    Exit For
                End If
            Next
        End If

    End Sub

    'used to check if a sound is currently playing
    Public Function isPlaying(file As String) As Boolean

        ' An empty channel table means nothing can be playing, so the name is not resolved at all.
        If dicFileNames Is Nothing OrElse dicFileNames.Count = 0 Then Return False

        ' As in stop(file), the base folder is added only when that file exists, so resource names
        ' match too; no extension is tried here. A sound that play started by appending .wav or
        ' .mp3 matches only if the name is passed with that extension.
        If My.Computer.FileSystem.FileExists(Path.Combine(_baseDir, file)) Then file = Path.Combine(_baseDir, file)
        ' Matching is by whole string with case ignored. With base folder C:\snd,
        ' isPlaying("HIT.WAV") finds a stored C:\snd\hit.wav, because the combined path exists and
        ' the lower-cased strings are equal. isPlaying("hit") does not find it, because C:\snd\hit
        ' does not exist and the bare name is compared instead.
        For Each kvp As KeyValuePair(Of Integer, String) In dicFileNames
            ' A name counts as playing while it stays in dicFileNames. For a looping sound, that
            ' is until stop is called.
            If kvp.Value.ToLower() = file.ToLower() Then
                Return True
            End If
        Next
        ' False also covers a name that never started because play found no file or no free
        ' channel, since nothing was stored for it in that case.
        Return False
    End Function


    ''' <summary>
    ''' Plays an embedded sound on the lowest free channel. Returns the channel number, or 0 when
    ''' the data could not be found or all sixteen channels are busy.
    ''' </summary>
    Public Function playFromResource(filename As String, Optional loopSound As Boolean = False) As Integer

        ' 0 is the failure value shared with play. Channel numbers start at 1, so callers can test
        ' the result against 0.
        Dim resultFile As Integer = 0
        Dim isMP3 As Boolean = False

        ' The format is decided by the extension alone. Names ending in .mp3 (any case) are
        ' decoded as MP3, and every other name is read as WAV.
        If filename.ToLower().EndsWith(".mp3") Then isMP3 = True

        ' Reading the data, choosing a channel, filling the dictionaries and starting the device
        ' all happen inside this one delegate. The lookup and the updates therefore run through
        ' the same runOnUIThread path as the stopped handlers that remove entries.
        g_WebUI.runOnUIThread(Sub()
                                  Dim data As Byte() = Nothing

                                  ' Outside internal mode, resource data is taken from
                                  ' g_WebUI.Resources first, with Utils.GetResourceAsByteArray as
                                  ' the fallback when that returns Nothing. In internal mode only
                                  ' readBytesLocal is used.
                                  If _internalMode = False Then
                                      data = g_WebUI.Resources.readBytes(filename, True)
                                      If data Is Nothing Then
                                          ' This fallback is reached only when the first lookup
                                          ' returns Nothing, so a resource that both sources can
                                          ' supply is always taken from g_WebUI.Resources.
                                          data = Utils.GetResourceAsByteArray(filename)
                                      End If
                                  Else
                                      data = g_WebUI.Resources.readBytesLocal(filename, True)
                                  End If

                                  ' The channel number is looked up before the data test, but
                                  ' nothing is written to the dictionaries unless data is present.
                                  ' With no data the number is discarded below, so the channel
                                  ' stays free.
                                  resultFile = getAvailableChannel()
                                  If data IsNot Nothing Then

                                      ' The channel is recorded before playback starts, so a later
                                      ' getAvailableChannel call skips it. Dictionary.Add would
                                      ' throw if the key were already present; the free-channel
                                      ' search rules that out for dicAudioChannels.
                                      If resultFile <> 0 Then
                                          dicAudioChannels.Add(resultFile, True)
                                          ' filename is stored exactly as passed, with no base
                                          ' folder added. isPlaying and stop(file) keep a bare
                                          ' name only when no file of that name exists under the
                                          ' base folder, so a disk file with the same name under
                                          ' that folder would stop them matching this entry.
                                          dicFileNames.Add(resultFile, filename)
                                          ' A looping sound is wrapped in a LoopStream below, as
                                          ' play does.
                                          If loopSound = True Then
                                              dicLoopChannels.Add(resultFile, True)
                                          End If
                                      End If

                                      ' When resultFile is 0 because all sixteen channels are
                                      ' busy, no case matches. The data is dropped, no device or
                                      ' reader is created, nothing is recorded, and 0 is returned.
                                      ' Each case assigns its own WaveOut field, which attaches
                                      ' that channel's PlaybackStopped handler through WithEvents.
                                      Select Case resultFile
                                          Case 1
                                              ' The device is created first and the reader next.
                                              ' Init needs the stream the device will read, and
                                              ' Play is valid only after Init, so the three steps
                                              ' must stay in this order.
                                              waveOut_1 = New WaveOut()
                                              If isMP3 Then
                                                  ' The reader decodes from a MemoryStream over the
                                                  ' loaded bytes, so the whole sound stays in memory
                                                  ' for as long as the channel is in use. The reader
                                                  ' is kept in audioFile_N_rez so the stopped handler
                                                  ' can dispose it.
                                                  audioFile_1_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_1_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              ' With loopSound the device reads through a
                                              ' LoopStream that wraps the reader. audioFile_1_rez
                                              ' still refers to the reader itself, and that is
                                              ' what the stopped handler disposes when the channel
                                              ' is freed.
                                              waveOut_1.Init(If(loopSound, New LoopStream(audioFile_1_rez), audioFile_1_rez))
                                              waveOut_1.Play()
                                          ' Cases 2 to 16 repeat case 1 with their own WaveOut and
                                          ' reader fields. A change to one case has to be made in
                                          ' all sixteen, and checked against the matching stopped
                                          ' handler.
                                          Case 2
                                              waveOut_2 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_2_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_2_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_2.Init(If(loopSound, New LoopStream(audioFile_2_rez), audioFile_2_rez))
                                              waveOut_2.Play()
                                          Case 3
                                              waveOut_3 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_3_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_3_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_3.Init(If(loopSound, New LoopStream(audioFile_3_rez), audioFile_3_rez))
                                              waveOut_3.Play()
                                          Case 4
                                              waveOut_4 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_4_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_4_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_4.Init(If(loopSound, New LoopStream(audioFile_4_rez), audioFile_4_rez))
                                              waveOut_4.Play()
                                          Case 5
                                              waveOut_5 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_5_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_5_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_5.Init(If(loopSound, New LoopStream(audioFile_5_rez), audioFile_5_rez))
                                              waveOut_5.Play()
                                          Case 6
                                              waveOut_6 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_6_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_6_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_6.Init(If(loopSound, New LoopStream(audioFile_6_rez), audioFile_6_rez))
                                              waveOut_6.Play()
                                          Case 7
                                              waveOut_7 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_7_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_7_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_7.Init(If(loopSound, New LoopStream(audioFile_7_rez), audioFile_7_rez))
                                              waveOut_7.Play()
                                          Case 8
                                              waveOut_8 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_8_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_8_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_8.Init(If(loopSound, New LoopStream(audioFile_8_rez), audioFile_8_rez))
                                              waveOut_8.Play()
                                          Case 9
                                              waveOut_9 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_9_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_9_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_9.Init(If(loopSound, New LoopStream(audioFile_9_rez), audioFile_9_rez))
                                              waveOut_9.Play()
                                          Case 10
                                              waveOut_10 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_10_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_10_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_10.Init(If(loopSound, New LoopStream(audioFile_10_rez), audioFile_10_rez))
                                              waveOut_10.Play()
                                          Case 11
                                              waveOut_11 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_11_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_11_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_11.Init(If(loopSound, New LoopStream(audioFile_11_rez), audioFile_11_rez))
                                              waveOut_11.Play()
                                          Case 12
                                              waveOut_12 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_12_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_12_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_12.Init(If(loopSound, New LoopStream(audioFile_12_rez), audioFile_12_rez))
                                              waveOut_12.Play()
                                          Case 13
                                              waveOut_13 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_13_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_13_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_13.Init(If(loopSound, New LoopStream(audioFile_13_rez), audioFile_13_rez))
                                              waveOut_13.Play()
                                          Case 14
                                              waveOut_14 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_14_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_14_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_14.Init(If(loopSound, New LoopStream(audioFile_14_rez), audioFile_14_rez))
                                              waveOut_14.Play()
                                          Case 15
                                              waveOut_15 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_15_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_15_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_15.Init(If(loopSound, New LoopStream(audioFile_15_rez), audioFile_15_rez))
                                              waveOut_15.Play()
                                          Case 16
                                              waveOut_16 = New WaveOut()
                                              If isMP3 Then
                                                  audioFile_16_rez = New Mp3FileReader(New MemoryStream(data))
                                              Else
                                                  audioFile_16_rez = New WaveFileReader(New MemoryStream(data))
                                              End If
                                              waveOut_16.Init(If(loopSound, New LoopStream(audioFile_16_rez), audioFile_16_rez))
                                              waveOut_16.Play()
                                      End Select
                                  Else
                                      ' Missing data leaves no channel reserved and reports 0 to
                                      ' the caller.
                                      resultFile = 0
                                  End If
                              End Sub)

        ' resultFile holds the value the delegate stored. When the data was missing, the delegate
        ' reset it to 0 even though a free channel number had already been looked up.
        Return resultFile

    End Function

    ''' <summary>
    ''' Tries the name as given, then with .wav appended, then with .mp3 appended. Each step is
    ''' taken only when the previous path does not exist.
    ''' </summary>
    Friend Function AudioFileIsOnDisk(f As String) As Boolean
        Dim filePath As String = f

        ' This only reports whether a file exists. It claims no channel and opens no file, and it
        ' resolves the name in the same three steps that play uses.
        If _baseDir.Length > 0 Then filePath = Path.Combine(_baseDir, filePath)

        If My.Computer.FileSystem.FileExists(filePath) = False Then
            ' filePath already holds the base folder. For example, with base folder C:\snd and name hit,
            ' the checks are C:\snd\hit and then C:\snd\hit.wav.
            filePath = String.Format("{0}.wav", filePath)
        Else
            Return True
        End If

        If My.Computer.FileSystem.FileExists(filePath) = False Then
            ' Path.ChangeExtension replaces the .wav just appended, so with base folder C:\snd and
            ' name hit the third check is C:\snd\hit.mp3. A name that already has an extension
            ' keeps it: hit.ogg is tried as hit.ogg, then hit.ogg.wav, then hit.ogg.mp3.
            filePath = Path.ChangeExtension(filePath, ".mp3")
        Else
            Return True
        End If

        ' False here means none of the three paths exists. play, given the same name and base
        ' folder, would then open nothing and return 0.
        Return My.Computer.FileSystem.FileExists(filePath)

    End Function

    ''' <summary>
    ''' Resolves the name the same way as AudioFileIsOnDisk and claims the lowest free channel.
    ''' Returns the channel number, or 0 when none was assigned.
    ''' </summary>
    Public Function play(filename As String, Optional loopSound As Boolean = False) As Integer

        ' resultFile is written inside the delegate. The value returned is whatever that delegate
        ' stored before runOnUIThread returned, and 0 when nothing was stored.
        Dim resultFile As Integer = 0
        ' Name resolution, the file checks and opening the reader run in this outer delegate.
        ' Claiming the channel and setting up the device run in a second delegate, which is handed
        ' to runOnUIThread again from inside this one.
        g_WebUI.runOnUIThread(Sub()

                                  ' The full resolved path, extension included, is what gets
                                  ' stored in dicFileNames. isPlaying and stop(file) must be given
                                  ' a name that resolves to that same string.
                                  If _baseDir.Length > 0 Then filename = Path.Combine(_baseDir, filename)

                                  ' Each FileExists test sees the name as rewritten by the step
                                  ' before, so the steps run strictly in order: the given name,
                                  ' then .wav appended, then that .wav swapped for .mp3. Only the
                                  ' last test below decides whether anything is opened.
                                  If My.Computer.FileSystem.FileExists(filename) = False Then
                                      filename = String.Format("{0}.wav", filename)
                                  End If

                                  If My.Computer.FileSystem.FileExists(filename) = False Then
                                      filename = Path.ChangeExtension(filename, ".mp3")
                                  End If

                                  ' When none of the three paths exists, no reader is created, no
                                  ' channel is claimed, and resultFile stays 0.
                                  If My.Computer.FileSystem.FileExists(filename) Then
                                      ' AudioFileReader opens the file here and reads its format. The
                                      ' format is chosen by the reader, not by the extension.
                                      Dim af1 As NAudio.Wave.AudioFileReader = New NAudio.Wave.AudioFileReader(filename)

                                      g_WebUI.runOnUIThread(Sub()
                                                                ' The channel is looked up only after the reader has
                                                                ' opened the file. If the reader fails with an
                                                                ' exception, that happens before any channel is
                                                                ' claimed or any dictionary entry is added.
                                                                resultFile = getAvailableChannel()
                                                                If resultFile <> 0 Then
                                                                    ' Unlike playFromResource, the loop flag is added
                                                                    ' here before the device is set up, while
                                                                    ' dicAudioChannels and dicFileNames are filled
                                                                    ' inside each case after Init.
                                                                    If loopSound = True Then
                                                                        dicLoopChannels.Add(resultFile, True)
                                                                    End If
                                                                End If

                                                                ' Case Else covers 0, when all sixteen channels are
                                                                ' busy. The reader opened above is disposed there so
                                                                ' the file is released, and 0 is returned to the
                                                                ' caller.
                                                                Select Case resultFile

                                                                    Case 1
                                                                        waveOut_1 = New WaveOut()
                                                                        ' A looping sound is wrapped in LoopStream for the
                                                                        ' device. audioFile_N still holds the underlying
                                                                        ' reader, so the stopped handler can rewind it and
                                                                        ' dispose it.
                                                                        If loopSound = False Then
                                                                            audioFile_1 = af1
                                                                            waveOut_1.Init(audioFile_1)
                                                                        Else
                                                                            audioFile_1 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_1)
                                                                            waveOut_1.Init(loopingAudioFile)
                                                                        End If

                                                                        ' Bookkeeping is added after Init, so a channel is
                                                                        ' recorded as taken only once its device has been
                                                                        ' set up.
                                                                        dicAudioChannels.Add(1, True)
                                                                        ' The stored name is the resolved path held in
                                                                        ' filename. For example, with base folder C:\snd,
                                                                        ' name hit and only hit.wav on disk, C:\snd\hit.wav
                                                                        ' is stored, and isPlaying or stop(file) must be
                                                                        ' given hit.wav or that full path to match it.
                                                                        dicFileNames.Add(1, filename)

                                                                        ' Play is called only after the channel is recorded,
                                                                        ' so stop, isPlaying and channelIsPlaying see the
                                                                        ' channel from the moment the device starts.
                                                                        waveOut_1.Play()

                                                                    ' Cases 2 to 16 repeat case 1 with their own fields.
                                                                    ' The channel number passed to each Add is written
                                                                    ' out in every case and has to agree with the case
                                                                    ' label, or the bookkeeping would point at the wrong
                                                                    ' device.
                                                                    Case 2
                                                                        waveOut_2 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_2 = af1
                                                                            waveOut_2.Init(audioFile_2)
                                                                        Else
                                                                            audioFile_2 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_2)
                                                                            waveOut_2.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(2, True)
                                                                        dicFileNames.Add(2, filename)
                                                                        waveOut_2.Play()

                                                                    Case 3
                                                                        waveOut_3 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_3 = af1
                                                                            waveOut_3.Init(audioFile_3)
                                                                        Else
                                                                            audioFile_3 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_3)
                                                                            waveOut_3.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(3, True)
                                                                        dicFileNames.Add(3, filename)
                                                                        waveOut_3.Play()

                                                                    Case 4
                                                                        waveOut_4 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_4 = af1
                                                                            waveOut_4.Init(audioFile_4)
                                                                        Else
                                                                            audioFile_4 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_4)
                                                                            waveOut_4.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(4, True)
                                                                        dicFileNames.Add(4, filename)
                                                                        waveOut_4.Play()

                                                                    Case 5
                                                                        waveOut_5 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_5 = af1
                                                                            waveOut_5.Init(audioFile_5)
                                                                        Else
                                                                            audioFile_5 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_5)
                                                                            waveOut_5.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(5, True)
                                                                        dicFileNames.Add(5, filename)
                                                                        waveOut_5.Play()

                                                                    Case 6
                                                                        waveOut_6 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_6 = af1
                                                                            waveOut_6.Init(audioFile_6)
                                                                        Else
                                                                            audioFile_6 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_6)
                                                                            waveOut_6.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(6, True)
                                                                        dicFileNames.Add(6, filename)
                                                                        waveOut_6.Play()

                                                                    Case 7
                                                                        waveOut_7 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_7 = af1
                                                                            waveOut_7.Init(audioFile_7)
                                                                        Else
                                                                            audioFile_7 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_7)
                                                                            waveOut_7.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(7, True)
                                                                        dicFileNames.Add(7, filename)
                                                                        waveOut_7.Play()

                                                                    Case 8
                                                                        waveOut_8 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_8 = af1
                                                                            waveOut_8.Init(audioFile_8)
                                                                        Else
                                                                            audioFile_8 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_8)
                                                                            waveOut_8.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(8, True)
                                                                        dicFileNames.Add(8, filename)
                                                                        waveOut_8.Play()

                                                                    Case 9
                                                                        waveOut_9 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_9 = af1
                                                                            waveOut_9.Init(audioFile_9)
                                                                        Else
                                                                            audioFile_9 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_9)
                                                                            waveOut_9.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(9, True)
                                                                        dicFileNames.Add(9, filename)
                                                                        waveOut_9.Play()

                                                                    Case 10
                                                                        waveOut_10 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_10 = af1
                                                                            waveOut_10.Init(audioFile_10)
                                                                        Else
                                                                            audioFile_10 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_10)
                                                                            waveOut_10.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(10, True)
                                                                        dicFileNames.Add(10, filename)
                                                                        waveOut_10.Play()

                                                                    Case 11
                                                                        waveOut_11 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_11 = af1
                                                                            waveOut_11.Init(audioFile_11)
                                                                        Else
                                                                            audioFile_11 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_11)
                                                                            waveOut_11.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(11, True)
                                                                        dicFileNames.Add(11, filename)
                                                                        waveOut_11.Play()

                                                                    Case 12
                                                                        waveOut_12 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_12 = af1
                                                                            waveOut_12.Init(audioFile_12)
                                                                        Else
                                                                            audioFile_12 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_12)
                                                                            waveOut_12.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(12, True)
                                                                        dicFileNames.Add(12, filename)
                                                                        waveOut_12.Play()

                                                                    Case 13
                                                                        waveOut_13 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_13 = af1
                                                                            waveOut_13.Init(audioFile_13)
                                                                        Else
                                                                            audioFile_13 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_13)
                                                                            waveOut_13.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(13, True)
                                                                        dicFileNames.Add(13, filename)
                                                                        waveOut_13.Play()

                                                                    Case 14
                                                                        waveOut_14 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_14 = af1
                                                                            waveOut_14.Init(audioFile_14)
                                                                        Else
                                                                            audioFile_14 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_14)
                                                                            waveOut_14.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(14, True)
                                                                        dicFileNames.Add(14, filename)
                                                                        waveOut_14.Play()

                                                                    Case 15
                                                                        waveOut_15 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_15 = af1
                                                                            waveOut_15.Init(audioFile_15)
                                                                        Else
                                                                            audioFile_15 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_15)
                                                                            waveOut_15.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(15, True)
                                                                        dicFileNames.Add(15, filename)
                                                                        waveOut_15.Play()

                                                                    Case 16
                                                                        waveOut_16 = New WaveOut()
                                                                        If loopSound = False Then
                                                                            audioFile_16 = af1
                                                                            waveOut_16.Init(audioFile_16)
                                                                        Else
                                                                            audioFile_16 = af1
                                                                            Dim loopingAudioFile As LoopStream = New LoopStream(audioFile_16)
                                                                            waveOut_16.Init(loopingAudioFile)
                                                                        End If

                                                                        dicAudioChannels.Add(16, True)
                                                                        dicFileNames.Add(16, filename)
                                                                        waveOut_16.Play()
                                                                    Case Else
                                                                        af1.Dispose()
                                                                End Select
                                                            End Sub)
                                  End If

                              End Sub)

        ' 0 here means that none of the three paths existed or that all sixteen channels were busy
        ' when the inner delegate ran.
        Return resultFile

    End Function

    ''' <summary>
    ''' Calls Play again on a channel that is still registered. Unknown or freed channel numbers are
    ''' ignored.
    ''' </summary>
    Public Sub play(id As Integer)

        ' The registration check runs inside the delegate, through the same runOnUIThread path as
        ' the handlers that free channels, so a channel freed before the delegate runs is skipped
        ' instead of reaching its disposed device.
        g_WebUI.runOnUIThread(Sub()
                                  ' dicAudioChannels is checked here rather than dicFileNames.
                                  ' Both hold the same keys, as kept by play, playFromResource and
                                  ' the stopped handlers.
                                  If dicAudioChannels.ContainsKey(id) = False Then Exit Sub
                                  Select Case id
                                      Case 1 : waveOut_1.Play()
                                      Case 2 : waveOut_2.Play()
                                      Case 3 : waveOut_3.Play()
                                      Case 4 : waveOut_4.Play()
                                      Case 5 : waveOut_5.Play()
                                      Case 6 : waveOut_6.Play()
                                      Case 7 : waveOut_7.Play()
                                      Case 8 : waveOut_8.Play()
                                      Case 9 : waveOut_9.Play()
                                      Case 10 : waveOut_10.Play()
                                      Case 11 : waveOut_11.Play()
                                      Case 12 : waveOut_12.Play()
                                      Case 13 : waveOut_13.Play()
                                      Case 14 : waveOut_14.Play()
                                      Case 15 : waveOut_15.Play()
                                      Case 16 : waveOut_16.Play()
                                  End Select

                              End Sub)
    End Sub

    ''' <summary>
    ''' True from the moment a channel is claimed until its stopped handler frees it. Looping
    ''' channels stay true until they are stopped explicitly.
    ''' </summary>
    Public Function channelIsPlaying(i As Integer) As Boolean
        ' The Count test only handles the empty case early; ContainsKey alone would give the same
        ' answer. Numbers outside 1 to 16 are never keys, so they always give False.
        If dicAudioChannels.Count = 0 Then Return False
        Return dicAudioChannels.ContainsKey(i)
    End Function

    ''' <summary>
    ''' Returns the lowest channel number not in use, or 0 when all sixteen are busy. For example,
    ''' with channels 1, 2 and 4 playing, the result is 3.
    ''' </summary>
    Private Function getAvailableChannel() As Integer
        ' An empty table means channel 1 is free, so the search loop is skipped.
        If dicAudioChannels.Count = 0 Then Return 1

        ' The search always starts at 1, so freed low channels are reused first. After channel 2
        ' ends while channels 1 and 3 still play, the next sound gets channel 2 again.
        For i As Integer = 1 To 16
            If dicAudioChannels.ContainsKey(i) = False Then Return i
        Next
        ' 0 is reached only when all sixteen keys are present. play and playFromResource treat it
        ' as no channel and start nothing.
        Return 0
    End Function


    ''' <summary>
    ''' This is raised both when a sound reaches its end and when stop calls WaveOut.Stop. It is
    ''' marshalled to the UI thread, where play and playFromResource also update the channel
    ''' dictionaries.
    ''' </summary>
    Private Sub waveOut_1_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_1.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  ' A looping channel is rewound and restarted on the same device,
                                  ' so it keeps its channel number and dictionary entries. The
                                  ' loop ends only after stop removes the flag.
                                  If dicLoopChannels.ContainsKey(1) Then
                                      audioFile_1.Position = 0
                                      waveOut_1.Play()
                                  Else
                                      ' A channel is fed either by a disk reader or by a resource
                                      ' stream, so both fields are checked and disposed. The
                                      ' channel is freed in dicAudioChannels last, after its
                                      ' objects are torn down.
                                      If audioFile_1 IsNot Nothing Then audioFile_1.Dispose()
                                      If audioFile_1_rez IsNot Nothing Then audioFile_1_rez.Dispose()
                                      ' The device is disposed but the field keeps its reference.
                                      ' The next play or playFromResource that claims this channel
                                      ' replaces it with a new WaveOut, which WithEvents then
                                      ' wires to this same handler.
                                      waveOut_1.Dispose()
                                      ' The name is removed before the channel.
                                      ' getAvailableChannel looks only at dicAudioChannels, so the
                                      ' channel becomes reusable at the second removal, once its
                                      ' device and readers are already disposed.
                                      If dicFileNames.ContainsKey(1) Then dicFileNames.Remove(1)
                                      If dicAudioChannels.ContainsKey(1) Then dicAudioChannels.Remove(1)
                                  End If
                              End Sub)
    End Sub

    ''' <summary>
    ''' Handlers 2 to 16 repeat handler 1 for their own channel number and fields, and they must
    ''' stay in step with it.
    ''' </summary>
    Private Sub waveOut_2_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_2.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  ' The loop flag alone decides between restarting and freeing. A
                                  ' PlaybackStopped that stop caused finds no flag, because stop
                                  ' removed it before calling WaveOut.Stop.
                                  If dicLoopChannels.ContainsKey(2) Then
                                      audioFile_2.Position = 0
                                      waveOut_2.Play()
                                  Else
                                      If audioFile_2 IsNot Nothing Then audioFile_2.Dispose()
                                      If audioFile_2_rez IsNot Nothing Then audioFile_2_rez.Dispose()
                                      ' As in handler 1, the readers are disposed first, then the
                                      ' device, then the dictionary entries, so the channel is
                                      ' offered again only after its objects are gone.
                                      waveOut_2.Dispose()
                                      If dicFileNames.ContainsKey(2) Then dicFileNames.Remove(2)
                                      If dicAudioChannels.ContainsKey(2) Then dicAudioChannels.Remove(2)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_3_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_3.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(3) Then
                                      audioFile_3.Position = 0
                                      waveOut_3.Play()
                                  Else
                                      If audioFile_3 IsNot Nothing Then audioFile_3.Dispose()
                                      If audioFile_3_rez IsNot Nothing Then audioFile_3_rez.Dispose()
                                      waveOut_3.Dispose()
                                      If dicFileNames.ContainsKey(3) Then dicFileNames.Remove(3)
                                      If dicAudioChannels.ContainsKey(3) Then dicAudioChannels.Remove(3)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_4_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_4.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(4) Then
                                      audioFile_4.Position = 0
                                      waveOut_4.Play()
                                  Else
                                      If audioFile_4 IsNot Nothing Then audioFile_4.Dispose()
                                      If audioFile_4_rez IsNot Nothing Then audioFile_4_rez.Dispose()
                                      waveOut_4.Dispose()
                                      If dicFileNames.ContainsKey(4) Then dicFileNames.Remove(4)
                                      If dicAudioChannels.ContainsKey(4) Then dicAudioChannels.Remove(4)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_5_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_5.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(5) Then
                                      audioFile_5.Position = 0
                                      waveOut_5.Play()
                                  Else
                                      If audioFile_5 IsNot Nothing Then audioFile_5.Dispose()
                                      If audioFile_5_rez IsNot Nothing Then audioFile_5_rez.Dispose()
                                      waveOut_5.Dispose()
                                      If dicFileNames.ContainsKey(5) Then dicFileNames.Remove(5)
                                      If dicAudioChannels.ContainsKey(5) Then dicAudioChannels.Remove(5)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_6_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_6.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(6) Then
                                      audioFile_6.Position = 0
                                      waveOut_6.Play()
                                  Else
                                      If audioFile_6 IsNot Nothing Then audioFile_6.Dispose()
                                      If audioFile_6_rez IsNot Nothing Then audioFile_6_rez.Dispose()
                                      waveOut_6.Dispose()
                                      If dicFileNames.ContainsKey(6) Then dicFileNames.Remove(6)
                                      If dicAudioChannels.ContainsKey(6) Then dicAudioChannels.Remove(6)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_7_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_7.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(7) Then
                                      audioFile_7.Position = 0
                                      waveOut_7.Play()
                                  Else
                                      If audioFile_7 IsNot Nothing Then audioFile_7.Dispose()
                                      If audioFile_7_rez IsNot Nothing Then audioFile_7_rez.Dispose()
                                      waveOut_7.Dispose()
                                      If dicFileNames.ContainsKey(7) Then dicFileNames.Remove(7)
                                      If dicAudioChannels.ContainsKey(7) Then dicAudioChannels.Remove(7)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_8_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_8.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(8) Then
                                      audioFile_8.Position = 0
                                      waveOut_8.Play()
                                  Else
                                      If audioFile_8 IsNot Nothing Then audioFile_8.Dispose()
                                      If audioFile_8_rez IsNot Nothing Then audioFile_8_rez.Dispose()
                                      waveOut_8.Dispose()
                                      If dicFileNames.ContainsKey(8) Then dicFileNames.Remove(8)
                                      If dicAudioChannels.ContainsKey(8) Then dicAudioChannels.Remove(8)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_9_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_9.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(9) Then
                                      audioFile_9.Position = 0
                                      waveOut_9.Play()
                                  Else
                                      If audioFile_9 IsNot Nothing Then audioFile_9.Dispose()
                                      If audioFile_9_rez IsNot Nothing Then audioFile_9_rez.Dispose()
                                      waveOut_9.Dispose()
                                      If dicFileNames.ContainsKey(9) Then dicFileNames.Remove(9)
                                      If dicAudioChannels.ContainsKey(9) Then dicAudioChannels.Remove(9)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_10_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_10.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(10) Then
                                      audioFile_10.Position = 0
                                      waveOut_10.Play()
                                  Else
                                      If audioFile_10 IsNot Nothing Then audioFile_10.Dispose()
                                      If audioFile_10_rez IsNot Nothing Then audioFile_10_rez.Dispose()
                                      waveOut_10.Dispose()
                                      If dicFileNames.ContainsKey(10) Then dicFileNames.Remove(10)
                                      If dicAudioChannels.ContainsKey(10) Then dicAudioChannels.Remove(10)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_11_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_11.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(11) Then
                                      audioFile_11.Position = 0
                                      waveOut_11.Play()
                                  Else
                                      If audioFile_11 IsNot Nothing Then audioFile_11.Dispose()
                                      If audioFile_11_rez IsNot Nothing Then audioFile_11_rez.Dispose()
                                      waveOut_11.Dispose()
                                      If dicFileNames.ContainsKey(11) Then dicFileNames.Remove(11)
                                      If dicAudioChannels.ContainsKey(11) Then dicAudioChannels.Remove(11)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_12_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_12.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(12) Then
                                      audioFile_12.Position = 0
                                      waveOut_12.Play()
                                  Else
                                      If audioFile_12 IsNot Nothing Then audioFile_12.Dispose()
                                      If audioFile_12_rez IsNot Nothing Then audioFile_12_rez.Dispose()
                                      waveOut_12.Dispose()
                                      If dicFileNames.ContainsKey(12) Then dicFileNames.Remove(12)
                                      If dicAudioChannels.ContainsKey(12) Then dicAudioChannels.Remove(12)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_13_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_13.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(13) Then
                                      audioFile_13.Position = 0
                                      waveOut_13.Play()
                                  Else

                                      If audioFile_13 IsNot Nothing Then audioFile_13.Dispose()
                                      If audioFile_13_rez IsNot Nothing Then audioFile_13_rez.Dispose()
                                      waveOut_13.Dispose()
                                      If dicFileNames.ContainsKey(13) Then dicFileNames.Remove(13)
                                      If dicAudioChannels.ContainsKey(13) Then dicAudioChannels.Remove(13)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_14_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_14.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(14) Then
                                      audioFile_14.Position = 0
                                      waveOut_14.Play()
                                  Else
                                      If audioFile_14 IsNot Nothing Then audioFile_14.Dispose()
                                      If audioFile_14_rez IsNot Nothing Then audioFile_14_rez.Dispose()
                                      waveOut_14.Dispose()
                                      If dicFileNames.ContainsKey(14) Then dicFileNames.Remove(14)
                                      If dicAudioChannels.ContainsKey(14) Then dicAudioChannels.Remove(14)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_15_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_15.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(15) Then
                                      audioFile_15.Position = 0
                                      waveOut_15.Play()
                                  Else
                                      If audioFile_15 IsNot Nothing Then audioFile_15.Dispose()
                                      If audioFile_15_rez IsNot Nothing Then audioFile_15_rez.Dispose()
                                      waveOut_15.Dispose()
                                      If dicFileNames.ContainsKey(15) Then dicFileNames.Remove(15)
                                      If dicAudioChannels.ContainsKey(15) Then dicAudioChannels.Remove(15)
                                  End If
                              End Sub)
    End Sub

    Private Sub waveOut_16_PlaybackStopped(sender As Object, e As StoppedEventArgs) Handles waveOut_16.PlaybackStopped
        g_WebUI.runOnUIThread(Sub()
                                  If dicLoopChannels.ContainsKey(16) Then
                                      audioFile_16.Position = 0
                                      waveOut_16.Play()
                                  Else

                                      If audioFile_16 IsNot Nothing Then audioFile_16.Dispose()
                                      If audioFile_16_rez IsNot Nothing Then audioFile_16_rez.Dispose()
                                      waveOut_16.Dispose()
                                      If dicFileNames.ContainsKey(16) Then dicFileNames.Remove(16)
                                      If dicAudioChannels.ContainsKey(16) Then dicAudioChannels.Remove(16)
                                  End If
                              End Sub)
    End Sub


    ''' <summary>
    ''' Disposes the readers held in _cache. Channels that are playing are not stopped here;
    ''' stopAllSounds does that.
    ''' </summary>
    Public Sub closeDown()
        ' Each reader held in _cache is disposed, and its key is removed. The audioFile_N readers
        ' used by channels are separate fields, so they are not touched here.
        For Each p As KeyValuePair(Of String, AudioFileReader) In _cache
            p.Value.Dispose()
            _cache.Remove(p.Key)
        Next
    End Sub


End Class
End Namespace
