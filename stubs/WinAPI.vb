' Stand-in for the user32 calls JalsaRix makes (EnumChildWindows, GetClassName, GetForegroundWindow),
' answered from the Windows Forms controls Mono provides: a window here is a Control's handle and
' its class name is the control's type name.
Public Module WinAPI

    Public Delegate Function EnumWindowsProc(hWnd As IntPtr, lParam As IntPtr) As Boolean

    ''' <summary>Calls back with each child control's handle, depth first.</summary>
    Public Sub EnumChildWindows(hWndParent As IntPtr, lpEnumFunc As EnumWindowsProc, lParam As IntPtr)
        For Each child As Control In Control.FromHandle(hWndParent).Controls
            If Not child.IsHandleCreated Then Continue For
            lpEnumFunc(child.Handle, lParam)
            EnumChildWindows(child.Handle, lpEnumFunc, lParam)
        Next
    End Sub

    Public Function GetClassName(hWnd As IntPtr, lpClassName As System.Text.StringBuilder, nMaxCount As Integer) As Integer
        Dim name As String = Control.FromHandle(hWnd).GetType().Name
        lpClassName.Append(name)
        Return name.Length
    End Function

    Public Function GetForegroundWindow() As IntPtr
        Dim active As Form = Form.ActiveForm
        Return If(active Is Nothing, IntPtr.Zero, active.Handle)
    End Function

End Module
