Imports System.Text.RegularExpressions

''' <summary>
''' The CSS theme's colours for the host form. Theme variables ("--name: value;") come from the
''' app's default_theme.css, else the library's.
''' </summary>
Module HelperLib
    Public Function readThemeVariable(name As String) As String
        Dim css As String = If(textResourceExists("default_theme.css"), readTextResource("default_theme.css"), readLocalTextResource("default_theme.css"))
        Dim m As Match = Regex.Match(css, $"--{Regex.Escape(name)}\s*:\s*([^;]+);")
        Return If(m.Success, m.Groups(1).Value.Trim(), "")
    End Function

    ''' <summary>The form's background takes the theme's window colour, or the modal chrome colour.</summary>
    Public Sub adjustFormForCssThemeColors(frm As Form, modal As Boolean)
        Dim color As String = readThemeVariable(If(modal, "modal-chrome", "window-background"))
        If frm IsNot Nothing AndAlso color.Length > 0 Then
            frm.BackColor = ColorTranslator.FromHtml(color)
        End If
    End Sub
End Module

Module WebUIStatic
    Public Sub ResizeChromiumEx(browser As CefSharp.WinForms.ChromiumWebBrowser, w As Integer, h As Integer)
        browser.Size = New Size(w, h)
    End Sub
End Module
