' Shows the main form's open-file dialog through g_WebUI.runOnUIThreadSync and returns the chosen
' path, or an empty string.
Namespace MiscUtils
Public Class OSUtils
    ''' <summary>
    ''' An empty initialDir falls back to the desktop. desc "Images" with wildcard "*.png" gives the
    ''' filter "Images (*.png)|*.png", and the name box starts with the wildcard. Cancelling returns
    ''' "".
    ''' </summary>
    Public Function promptForFile(title As String, desc As String, wildcard As String, Optional initialDir As String = "") As String
        If initialDir.Length = 0 Then
            initialDir = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
        End If
        Return g_WebUI.runOnUIThreadSync(Function()
                                             With g_WebUI._appForm.OpenFileDialog1
                                                 .InitialDirectory = initialDir
                                                 .Title = title
                                                 .Filter = String.Format("{0} ({1})|{2}", desc, wildcard, wildcard)
                                                 .FilterIndex = 0
                                                 .FileName = wildcard

                                                 If .ShowDialog(g_HostForm) = DialogResult.OK Then
                                                     Return .FileName
                                                 End If
                                                 Return ""
                                             End With
                                         End Function)
    End Function

End Class
End Namespace
