' Wraps WebClient to download a file, check a URL and fetch the public IP address. Each method
' returns False or Nothing on any exception instead of throwing.
Imports System.Net

Namespace MiscUtils
Public Class Internet
    Public Function downloadFileURL(url As String, target As String) As Boolean
        Try
            Using client As New WebClient
                client.DownloadFile(url, target)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

    Public Function IsUrlValid(url As String) As Boolean
        Try
            Using client As New WebClient()
                ' A URL counts as valid when its response stream opens; the stream is closed
                ' unread.
                Using client.OpenRead(url)
                End Using
            End Using
            Return True
        Catch
            Return False
        End Try
    End Function

    Public Function GetPublicInternetIP(Optional serviceUrl As String = "https://ipinfo.io/ip") As IPAddress  ' <-- change to the service of your choice
        Dim s As String
        Try
            Using client As New WebClient()
                s = client.DownloadString(serviceUrl)
            End Using
            ' Line feeds are removed so that a trailing newline from the service does not break
            ' IPAddress.Parse.
            Return IPAddress.Parse(s.Replace(vbLf, ""))
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

End Class
End Namespace
