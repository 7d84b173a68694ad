Imports System.ComponentModel
Imports System.Windows.Forms
Imports CefSharp

''' <summary>
''' While open, the form acts as the browser's find handler and receives CEF's match results.
''' </summary>
Public Class frmFind
    Implements CefSharp.IFindHandler

    Private _webUI As WebUI = Nothing 'reference to the WebUI obj
    ''' <summary>
    ''' The most recent match count reported by the browser. It sets the findNext flag and the Prev
    ''' button.
    ''' </summary>
    Private _matchCount As Integer = 0

    Public Sub New(ByVal webUI As WebUI)
        InitializeComponent()
        _webUI = webUI

        ' Registered here and cleared in frmFind_Closing.
        _webUI.Browser.FindHandler = Me
    End Sub

    Public Sub OnFindResult(chromiumWebBrowser As IWebBrowser, browser As IBrowser, identifier As Integer, count As Integer, selectionRect As CefSharp.Structs.Rect, activeMatchOrdinal As Integer, finalUpdate As Boolean) Implements IFindHandler.OnFindResult

        ' Field and button updates run through runOnUIThread. With a count of 0 the buttons keep
        ' their current state.
        _webUI.runOnUIThread(sub()
             _matchCount = count
             If count > 0 Then
                btnNext.Enabled = activeMatchOrdinal >= 0
                ' Prev needs an active ordinal of at least 1. At ordinal 0, Next is enabled and
                ' Prev stays disabled.
                btnPrev.Enabled = activeMatchOrdinal >= 1

            End If
        End Sub)

    End Sub

    Private Sub Label1_GotFocus(sender As Object, e As System.EventArgs) Handles Label1.GotFocus
        'If not bound to the label the screen will freeze up
        txtFind.Focus()
    End Sub

    Private Sub txtFind_TextChanged(sender As Object, e As System.EventArgs) Handles txtFind.TextChanged
        ' Each edit cancels the running search and clears the selection. _matchCount is not reset,
        ' so Prev reflects the count found for the previous text.
        CefSharp.WebBrowserExtensions.StopFinding(_webUI.Browser, True)
        btnNext.Enabled = txtFind.Text.Length > 0
        btnPrev.Enabled = (txtFind.Text.Length > 0) AndAlso _matchCount > 0
    End Sub

    Private Sub btnNext_Click(sender As Object, e As System.EventArgs) Handles btnNext.Click
        ' Arguments are identifier 0, forward, case-insensitive, and findNext only after a search
        ' has reported matches.
        CefSharp.WebBrowserExtensions.Find(_webUI.Browser, 0, txtFind.Text, True, False, _matchCount > 0)
    End Sub

    Private Sub btnPrev_Click(sender As Object, e As System.EventArgs) Handles btnPrev.Click
        CefSharp.WebBrowserExtensions.Find(_webUI.Browser, 0, txtFind.Text, False, False, _matchCount > 0)
    End Sub

    Private Sub txtFind_GotFocus(sender As Object, e As System.EventArgs) Handles txtFind.GotFocus
        txtFind.SelectAll()
    End Sub

    Private Sub frmFind_KeyUp(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyUp

        ' Every key release restarts a forward search; empty text does nothing.
        If (txtFind.Text.Length > 0) Then

            CefSharp.WebBrowserExtensions.StopFinding(_webUI.Browser, True)
            CefSharp.WebBrowserExtensions.Find(_webUI.Browser, 0, txtFind.Text, True, False, _matchCount > 0)


        End If


    End Sub
    Private Sub frmFind_KeyDown(sender As Object, e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown

        If (e.KeyCode = Keys.Escape) Then

            ' The Escape key is consumed so it goes no further than this form.
            e.SuppressKeyPress = True
            e.Handled = True

            CefSharp.WebBrowserExtensions.StopFinding(_webUI.Browser, True)

            Me.Close()

        End If


    End Sub

    Private Sub frmFind_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles MyBase.Closing

        ' Cleanup runs through runOnUIThread: it drops WebUI's reference to this form, unregisters
        ' the handler, stops finding and clears the ctrl-key flag.
        _webUI.runOnUIThread(sub()
            _webUI._findForm = Nothing
            _webUI.Browser.FindHandler = Nothing
            CefSharp.WebBrowserExtensions.StopFinding(_webUI.Browser, True)
            _webUI._ctrlKeyDown = False
        End Sub)

    End Sub


End Class
