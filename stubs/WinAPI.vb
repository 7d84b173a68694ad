' Stand-in for the user32 calls JalsaRix makes (EnumChildWindows, GetClassName, GetForegroundWindow),
' answered from the Windows Forms controls Mono provides: a window here is a Control's handle and
' its class name is the control's type name.
Public Module WinAPI

    Public Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    ''' <summary>Calls back with each child control's handle, depth first, until the callback returns False.</summary>
    Public Function EnumChildWindows(hWndParent As IntPtr, lpEnumFunc As EnumWindowsProc, lParam As IntPtr) As Boolean
        Dim parent As Control = Control.FromHandle(hWndParent)
        If parent Is Nothing Then Return False
        Return EnumChildren(parent, lpEnumFunc, lParam)
    End Function

    Private Function EnumChildren(parent As Control, callback As EnumWindowsProc, lParam As IntPtr) As Boolean
        For Each child As Control In parent.Controls
            If Not child.IsHandleCreated Then Continue For
            If Not callback(child.Handle, lParam) Then Return False
            If Not EnumChildren(child, callback, lParam) Then Return False
        Next
        Return True
    End Function

    ''' <summary>Writes the window's class name (at most nMaxCount - 1 characters) and returns its length; 0 for an unknown window.</summary>
    Public Function GetClassName(hWnd As IntPtr, lpClassName As System.Text.StringBuilder, nMaxCount As Integer) As Integer
        Dim window As Control = Control.FromHandle(hWnd)
        If window Is Nothing OrElse nMaxCount <= 0 Then Return 0
        Dim name As String = window.GetType().Name
        If name.Length > nMaxCount - 1 Then name = name.Substring(0, nMaxCount - 1)
        lpClassName.Clear()
        lpClassName.Append(name)
        Return name.Length
    End Function

    Public Function GetForegroundWindow() As IntPtr
        Dim active As Form = Form.ActiveForm
        Return If(active Is Nothing, IntPtr.Zero, active.Handle)
    End Function

End Module
