Imports System.Collections.Concurrent

Namespace MiscUtils
    ''' <summary>
    ''' Embedded files as bytes: readBytes from the app (the entry assembly), readBytesLocal from
    ''' this library. useCache keeps them until closeDown.
    ''' </summary>
    Public Class ResourceUtils
        ''' <summary>
        ''' Keys start with "app:" or "dll:", so one name read from the app and from this library is
        ''' cached as two entries.
        ''' </summary>
        Private ReadOnly _cache As New ConcurrentDictionary(Of String, Byte())

        Public Function readBytes(name As String, useCache As Boolean) As Byte()
            Return read("app:" & name, useCache, Function() Utils.readResourceAsBytes(name))
        End Function

        Public Function readBytesLocal(name As String, useCache As Boolean) As Byte()
            Return read("dll:" & name, useCache, Function() Utils.readResourceAsBytesLocal(name))
        End Function

        ''' <summary>
        ''' The lookup and the store are separate steps, so two threads that both miss may each
        ''' load; the later store wins.
        ''' </summary>
        Private Function read(key As String, useCache As Boolean, load As Func(Of Byte())) As Byte()
            Dim data As Byte() = Nothing
            If useCache AndAlso _cache.TryGetValue(key, data) Then Return data
            data = load()
            ' A null result is never cached, so a missing resource is looked up again on each
            ' call.
            If useCache AndAlso data IsNot Nothing Then _cache(key) = data
            Return data
        End Function

        Public Sub closeDown()
            _cache.Clear()
        End Sub
    End Class
End Namespace
