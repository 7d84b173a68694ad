' Reads appSettings values by key, returning an empty string, or a given default, when the key is
' missing.
Imports System.Configuration

Namespace MiscUtils
Public Class AppConfig

    Public Shared Function getSetting(setting As String) As String
        Return If(ConfigurationManager.AppSettings(setting), "")
    End Function
    ''' <summary>
    ''' An empty value counts as missing, so Timeout="" with default 30 returns "30".
    ''' </summary>
    Public Shared Function getSetting(setting As String, defaultSetting As Object) As String
        Dim sQuery As String = ""
        sQuery = If(ConfigurationManager.AppSettings(setting), "")
        Return If(sQuery.Length = 0, CStr(defaultSetting), sQuery)
    End Function
End Class
End Namespace
