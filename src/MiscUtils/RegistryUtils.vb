Imports Microsoft.Win32

Namespace MiscUtils
''' <summary>
''' Per-user settings under HKEY_CURRENT_USER\Software\ plus the app name; readSetting returns
''' defaultValue when the value is absent.
''' </summary>
Public Class RegistryUtils
    Public Function readSetting(name As String, Optional defaultValue As Object = Nothing) As Object
        ' GetValue answers Nothing, not defaultValue, while the app's key does not exist yet.
        Return If(My.Computer.Registry.GetValue(getHiveLocation(), name, defaultValue), defaultValue)
    End Function

    Public Sub writeSetting(name As String, value As Object)
        My.Computer.Registry.SetValue(getHiveLocation(), name, value)
    End Sub

    Private Function getHiveLocation() As String
        Return String.Format("HKEY_CURRENT_USER\Software\{0}", g_WebUI.MyAppName())
    End Function
End Class
End Namespace
