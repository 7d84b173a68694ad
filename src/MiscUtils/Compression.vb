' Zips a directory or single file with DotNetZip, unzips archives, turns strings into compressed
' Base64 text and back, and unpacks zips embedded as resources. The two zip methods share _prevPct
' and reset it at each start, so their progress handlers pass on a whole-number percentage of
' entries only when it changes. Both disable g_WebUI before the blocking save or extract and
' re-enable it in a Finally. UnZipString reads the 4-byte length prefix that ZipString writes.
' extractEmbeddedZipResource chains resource copy, extractZipFile and an optional delete.
Imports System.Collections.ObjectModel
Imports System.IO
Imports Ionic.Zip

Namespace MiscUtils
Public Class Compression
    ''' <summary>
    ''' Last percentage passed to a progress delegate, kept so repeats are skipped.
    ''' </summary>
    Private _prevPct As Integer = 0
    Public Delegate Sub delegateProgress(pct As Integer)
    Public Delegate Sub delegateExtractProgress(pct As Integer)
    Public Enum FileCompressionLevel
        level_default = 0
        level_best_speed = 1
        level_best_compression = 2
    End Enum

    ''' <summary>
    ''' Returns zipFileToCreate on success and an empty string if saving throws. A pathToZip that is
    ''' neither an existing directory nor an existing file adds no entries, and the archive is still
    ''' saved.
    ''' </summary>
    Public Function CreateZipFile(pathToZip As String, zipFileToCreate As String, CompressionLevel As FileCompressionLevel, progressEvent As delegateProgress) As String
        Dim compressionLvl As Ionic.Zlib.CompressionLevel = Ionic.Zlib.CompressionLevel.Default
        _prevPct = 0

        ' Each of the three enum values has its own Case; the Default set above is what remains
        ' for anything else.
        Select Case CompressionLevel
            Case FileCompressionLevel.level_default
                compressionLvl = Ionic.Zlib.CompressionLevel.Default
            Case FileCompressionLevel.level_best_compression
                compressionLvl = Ionic.Zlib.CompressionLevel.BestCompression
            Case FileCompressionLevel.level_best_speed
                compressionLvl = Ionic.Zlib.CompressionLevel.BestSpeed
        End Select

        Using zip As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile()
            AddHandler zip.SaveProgress, Sub(sender As Object, e As SaveProgressEventArgs)
                                             If progressEvent IsNot Nothing Then
                                                 Dim pct = 0
                                                 ' Only after-entry events count. For example, 3 of 8
                                                 ' entries saved gives CInt(37.5) = 38, because CInt
                                                 ' rounds halves to the even number.
                                                 If e.EventType = ZipProgressEventType.Saving_AfterWriteEntry Then
                                                     If e.EntriesSaved > 0 AndAlso e.EntriesTotal > 0 Then
                                                         pct = CInt(e.EntriesSaved / e.EntriesTotal * 100.0)
                                                     End If
                                                     ' Many small entries can round to the same
                                                     ' percentage, so a value is reported only when it
                                                     ' differs from the last one.
                                                     If pct <> _prevPct Then
                                                         progressEvent.Invoke(pct)
                                                         _prevPct = pct
                                                     End If
                                                 End If
                                             End If
                                         End Sub

            If My.Computer.FileSystem.DirectoryExists(pathToZip) Then
                Try
                    ' Leftover DotNetZip temp files at the top of the source directory are removed
                    ' first so they are not packed. A locked file ends this cleanup but not the
                    ' zip.
                    Dim lstTempFiles As ReadOnlyCollection(Of String) = My.Computer.FileSystem.GetFiles(pathToZip, FileIO.SearchOption.SearchTopLevelOnly, "DotNetZip-*.tmp")
                    For Each tmpFile In lstTempFiles
                        My.Computer.FileSystem.DeleteFile(tmpFile)
                    Next
                Catch ex As Exception
                    ' This can error out due to file locks, so we'll just try our best
                End Try

                zip.AddDirectory(pathToZip)
            ElseIf My.Computer.FileSystem.FileExists(pathToZip) Then
                ' An empty archive path puts the file at the zip's root without its folder names.
                zip.AddFile(pathToZip, "")
            End If

            Try
                ' The Finally runs before either Return leaves the method, so the UI is re-enabled
                ' whether the save succeeds or throws.
                g_WebUI.disableUI()
                zip.CompressionLevel = compressionLvl
                zip.Save(zipFileToCreate)
                Return zipFileToCreate
            Catch ex As Exception
                Return ""
            Finally
                g_WebUI.enableUI()
            End Try
        End Using
    End Function

    ''' <summary>
    ''' Returns True only when zipFile exists and ExtractAll finishes without throwing; a missing
    ''' file or any exception gives False. With overwrite False, files that already exist at path
    ''' are kept and the archive's copies are skipped.
    ''' </summary>
    Public Function extractZipFile(zipFile As String,
                                   path As String,
                                   progressEvent As delegateExtractProgress,
                                   Optional overwrite As Boolean = True) As Boolean

        _prevPct = 0
        If My.Computer.FileSystem.FileExists(zipFile) Then
            Try
                Using zip As Ionic.Zip.ZipFile = New Ionic.Zip.ZipFile(zipFile)
                    AddHandler zip.ExtractProgress, Sub(sender As Object, e As ExtractProgressEventArgs)
                                                        If progressEvent IsNot Nothing Then
                                                            Dim pct = 0
                                                            If e.EventType = ZipProgressEventType.Extracting_AfterExtractEntry Then
                                                                If e.EntriesExtracted > 0 AndAlso e.EntriesTotal > 0 Then
                                                                    pct = CInt(e.EntriesExtracted / e.EntriesTotal * 100.0)
                                                                End If
                                                                If pct <> _prevPct Then
                                                                    progressEvent.Invoke(pct)
                                                                    _prevPct = pct
                                                                End If
                                                            End If
                                                        End If
                                                    End Sub

                    ' Unlike CreateZipFile, this checks g_WebUI for Nothing, so extraction runs
                    ' when no UI object is set.
                    If g_WebUI IsNot Nothing Then g_WebUI.disableUI()
                    If overwrite Then
                        zip.ExtractAll(path, ExtractExistingFileAction.OverwriteSilently)
                    Else
                        zip.ExtractAll(path, ExtractExistingFileAction.DoNotOverwrite)
                    End If
                End Using
            Catch ex As Exception
                Return False
            Finally
                If g_WebUI IsNot Nothing Then g_WebUI.enableUI()
            End Try
        Else
            Return False
        End If
        Return True
    End Function

    ''' <summary>
    ''' Output is Base64 of a 4-byte uncompressed length followed by the GZip data. For example,
    ''' "abc" is 6 UTF-16 bytes, so the prefix holds 6.
    ''' </summary>
    Public Function ZipString(Text As String) As String
        Dim buffer As Byte() = System.Text.Encoding.Unicode.GetBytes(Text)
        Dim ms As MemoryStream = New MemoryStream()

        ' leaveOpen is True so ms outlives the GZipStream. The Using must end before ms is read,
        ' because disposing the stream writes the last GZip block and trailer.
        Using gzs As System.IO.Compression.GZipStream = New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Compress, True)
            gzs.Write(buffer, 0, buffer.Length)
        End Using

        ms.Position = 0
        Using ocms As MemoryStream = New MemoryStream()
            ' New Byte(n - 1) gives an array of exactly ms.Length bytes.
            Dim gzipData As Byte() = New Byte(CInt(ms.Length - 1)) {}

            ms.Read(gzipData, 0, gzipData.Length)
            Dim gZipBuffer As Byte() = New Byte(gzipData.Length + 3) {}
            System.Buffer.BlockCopy(gzipData, 0, gZipBuffer, 4, gzipData.Length)
            ' BitConverter writes the length in the machine's byte order, and UnZipString reads it
            ' back with BitConverter too.
            System.Buffer.BlockCopy(BitConverter.GetBytes(buffer.Length), 0, gZipBuffer, 0, 4)
            Return Convert.ToBase64String(gZipBuffer)
        End Using
    End Function

    ''' <summary>
    ''' Reverses ZipString: the first four bytes size the output buffer and the rest is
    ''' decompressed. Text that is not valid Base64 makes FromBase64String throw to the caller.
    ''' </summary>
    Public Function UnZipString(compressedText As String) As String
        ' Appending "" turns Nothing into an empty string before Len is taken.
        If Len(compressedText & "") = 0 Then Return ""

        Dim gZipBuffer As Byte() = Convert.FromBase64String(compressedText)

        Using ms As MemoryStream = New MemoryStream()
            Dim msgLength As Integer = BitConverter.ToInt32(gZipBuffer, 0)
            ms.Write(gZipBuffer, 4, gZipBuffer.Length - 4)
            Dim buffer As Byte() = New Byte(msgLength - 1) {}
            ' Rewinds so GZipStream reads the bytes just written from their start.
            ms.Position = 0

            Using zs As System.IO.Compression.GZipStream = New System.IO.Compression.GZipStream(ms, System.IO.Compression.CompressionMode.Decompress)
                ' One Read may return fewer bytes than asked, so it is repeated until the buffer is
                ' full or the stream ends.
                Dim total As Integer = 0, n As Integer = 0
                Do
                    n = zs.Read(buffer, total, buffer.Length - total)
                    total += n
                Loop While n > 0 AndAlso total < buffer.Length
            End Using

            ' Decodes as UTF-16 to match the encoding ZipString used.
            Return System.Text.Encoding.Unicode.GetString(buffer, 0, buffer.Length)
        End Using
    End Function

    ''' <summary>
    ''' Copies the embedded zip into targetPath, unzips it there and optionally deletes it; returns
    ''' False when the zip can't be copied or unpacked, and then leaves it in place; a failed delete
    ''' is ignored.
    ''' </summary>
    Public Function extractEmbeddedZipResource(zipName As String, targetPath As String,
                                               Optional progressCallback As delegateProgress = Nothing,
                                               Optional deleteZip As Boolean = True,
                                               Optional overwriteFiles As Boolean = True) As Boolean

        ' The zip copy is written into targetPath, the same folder it is unpacked into.
        Dim zip As String = Path.Combine(targetPath, zipName)

        Try
            ' extract the zip file to our target path
            Utils.extractBinaryResource(JalsaRix.Utils.ResourceAssembly.ra_Entry, zipName, zip, True)
            Dim compressor As New Compression
            ' Each progress report first calls g_WebUI.messagePumpAll and then forwards pct to the
            ' caller's callback, if one was given. The separate Compression instance has its own
            ' _prevPct.
            If Not compressor.extractZipFile(zip, targetPath, Sub(pct As Integer)
                                                           g_WebUI.messagePumpAll(1)
                                                           If progressCallback IsNot Nothing Then progressCallback.Invoke(pct)
                                                       End Sub, overwriteFiles) Then Return False
        Catch ex As Exception
            Return False
        End Try

        If deleteZip Then
            ' remove the zip file
            Try
                My.Computer.FileSystem.DeleteFile(zip)
            Catch ex As Exception

            End Try
        End If

        Return True
    End Function
End Class
End Namespace
