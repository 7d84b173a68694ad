Namespace MiscUtils
    ''' <summary>
    ''' Watches the messages of a window the library does not own (the browser's child window):
    ''' CallBackProc sees each one first, and cancel keeps it from the window.
    ''' </summary>
    Public Class Subclass
        Inherits NativeWindow

        Public Event CallBackProc(ByRef m As Message, ByRef cancel As Boolean)

        Private ReadOnly _hwnd As IntPtr

        Public Sub New(hwnd As IntPtr)
            _hwnd = hwnd
        End Sub

        ''' <summary>True starts watching the window, False stops.</summary>
        Public Property SubClass As Boolean
            Get
                Return Handle <> IntPtr.Zero
            End Get
            Set(value As Boolean)
                If value AndAlso Handle = IntPtr.Zero Then
                    AssignHandle(_hwnd)
                ElseIf Not value AndAlso Handle <> IntPtr.Zero Then
                    ReleaseHandle()
                End If
            End Set
        End Property

        Protected Overrides Sub WndProc(ByRef m As Message)
            Dim cancel As Boolean = False
            RaiseEvent CallBackProc(m, cancel)
            If Not cancel Then MyBase.WndProc(m)
        End Sub
    End Class
End Namespace

''' <summary>
''' Lets the borderless form be resized from its edges: answers WM_NCHITTEST with the edge or
''' corner under the mouse.
''' </summary>
Public Class SubclassHWND
    Inherits NativeWindow

    Private Const WM_NCHITTEST As Integer = &H84
    Private Const GRIP As Integer = 6
    Private _frm As Form

    Public Sub setFrm(frm As Form)
        _frm = frm
    End Sub

    Protected Overrides Sub WndProc(ByRef m As Message)
        MyBase.WndProc(m)
        If m.Msg = WM_NCHITTEST AndAlso _frm IsNot Nothing AndAlso _frm.WindowState = FormWindowState.Normal Then
            Dim lp As Long = m.LParam.ToInt64()
            Dim pt As Point = _frm.PointToClient(New Point(CShort(lp And &HFFFF), CShort((lp >> 16) And &HFFFF)))
            Dim left As Boolean = pt.X <= GRIP, right As Boolean = pt.X >= _frm.ClientSize.Width - GRIP
            Dim top As Boolean = pt.Y <= GRIP, bottom As Boolean = pt.Y >= _frm.ClientSize.Height - GRIP
            Dim hit As NCHITTEST
            If top AndAlso left Then
                hit = NCHITTEST.HTTOPLEFT
            ElseIf top AndAlso right Then
                hit = NCHITTEST.HTTOPRIGHT
            ElseIf bottom AndAlso left Then
                hit = NCHITTEST.HTBOTTOMLEFT
            ElseIf bottom AndAlso right Then
                hit = NCHITTEST.HTBOTTOMRIGHT
            ElseIf left Then
                hit = NCHITTEST.HTLEFT
            ElseIf right Then
                hit = NCHITTEST.HTRIGHT
            ElseIf top Then
                hit = NCHITTEST.HTTOP
            ElseIf bottom Then
                hit = NCHITTEST.HTBOTTOM
            Else
                Return
            End If
            m.Result = New IntPtr(hit)
        End If
    End Sub
End Class
