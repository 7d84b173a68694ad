' Hosts a web-based UI in a Windows form and keeps the app to one running instance. The
' constructor claims a named mutex, creates a per-app data folder and builds the shared g_WebUI
' from the settings. Run shows the form modally only if both of those steps succeeded. The form's
' events are forwarded to g_WebUI and g_myApp: the first activation starts the app, and later ones
' report re-activation. When the window handle is created, CreateParams adds a drop-shadow class
' style and records whether desktop composition is on, which shadow() then reads.
Imports System.Drawing.Drawing2D
Imports System.Runtime.InteropServices
Imports System.Windows.Forms.VisualStyles.VisualStyleElement
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Window

Public Class EUIAppForm

    'shadow stuff
    Private Class NativeStructs
        ''' <summary>
        ''' Passed by reference to DwmExtendFrameIntoClientArea, so the four fields must stay in the
        ''' native order: left, right, top, bottom.
        ''' </summary>
        Public Structure MARGINS
            Public leftWidth As Integer
            Public rightWidth As Integer
            Public topHeight As Integer
            Public bottomHeight As Integer
        End Structure
    End Class
    Private Class NativeMethods
        'Activate Aero
        <DllImport("dwmapi")>
        Public Shared Function DwmExtendFrameIntoClientArea(hWnd As IntPtr, ByRef pMarInset As NativeStructs.MARGINS) As Integer
        End Function
        <DllImport("dwmapi")>
        Friend Shared Function DwmSetWindowAttribute(hwnd As IntPtr, attr As Integer, ByRef attrValue As Integer, attrSize As Integer) As Integer
        End Function
        ''' <summary>
        ''' The call writes the composition state into pfEnabled; its return code is not checked.
        ''' </summary>
        Declare Function DwmIsCompositionEnabled Lib "dwmapi.dll" (ByRef pfEnabled As Integer) As Integer
    End Class
    Private Class NativeConstants
        ''' <summary>
        ''' Class style that makes the system draw a shadow under the window; CreateParams ORs it
        ''' in.
        ''' </summary>
        Public Const CS_DROPSHADOW As Integer = &H20000
        Public Const WM_NCPAINT As Integer = &H85
    End Class
    ''' <summary>
    ''' Set by CheckAeroEnabled each time CreateParams is read, so shadow() does nothing before the
    ''' window handle has been created.
    ''' </summary>
    Private aeroEnabled As Boolean
    Friend Sub shadow()
        If aeroEnabled Then
            ' Zero on every side; the call is made only while composition is reported on.
            Dim m As New NativeStructs.MARGINS With {
                .bottomHeight = 0,
                .leftWidth = 0,
                .rightWidth = 0,
                .topHeight = 0
            }
            NativeMethods.DwmExtendFrameIntoClientArea(Me.Handle, m)
        End If
    End Sub
    Protected Overrides ReadOnly Property CreateParams() As CreateParams
        Get
            ' CreateParams is read when the handle is created, so composition is checked again for
            ' each new handle.
            CheckAeroEnabled()
            Dim cp = MyBase.CreateParams
            ' Or keeps the base class-style bits and adds only the shadow bit.
            cp.ClassStyle = cp.ClassStyle Or NativeConstants.CS_DROPSHADOW
            Return cp
        End Get
    End Property
    Private Sub CheckAeroEnabled()
        ' Desktop composition exists only from Windows major version 6 on, so dwmapi is not called
        ' on earlier systems or off Windows.
        If Environment.OSVersion.Platform = PlatformID.Win32NT AndAlso Environment.OSVersion.Version.Major >= 6 Then
            Dim enabled As Integer = 0
            Call NativeMethods.DwmIsCompositionEnabled(enabled)
            ' Only exactly 1 counts as enabled; a failed call leaves enabled at 0, so aeroEnabled
            ' becomes False.
            aeroEnabled = (enabled = 1)
        Else
            aeroEnabled = False
        End If
    End Sub


    ''' <summary>
    ''' Raised from Load rather than the constructor, with the WebUI built in New.
    ''' </summary>
    Public Event WebUI_Initialized(webUI As WebUI)
    Public Sub New(settings As EUIAppSettings)
        MyBase.New()

        Dim created As Boolean
        ' The mutex is named after appName and owned at once; created is False when another
        ' process already holds that name.
        mutex = New Threading.Mutex(True, settings.appName, created)

        If Not created Then
            MessageBox.Show($"{settings.appName} is already running.",
            settings.appName,
            MessageBoxButtons.OK,
            MessageBoxIcon.Warning)
            ' Returning here skips InitializeComponent, so components stays Nothing and Run shows
            ' nothing.
            Application.Exit()
            Return
        End If

        Try

            ' This call is required by the Windows Form Designer.
            InitializeComponent()

            ' Resolves to the local application data folder plus DalnoTra plus the assembly name;
            ' the folder is created only if missing.
            Dim appDataDir As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "DalnoTra", My.Application.Info.AssemblyName)

            If My.Computer.FileSystem.DirectoryExists(appDataDir) = False Then
                My.Computer.FileSystem.CreateDirectory(appDataDir)
            End If

            ' The CType to UInteger throws if steamAppId is out of range. The catch below then
            ' reports the error and leaves g_WebUI Nothing.
            g_WebUI = New WebUI(Me, _
                                settings.appName, _
                                settings.myApp, _
                                settings.startPage, _
                                settings.ajaxResponder, _
                                settings.allowF5Refresh, _
                                settings.waitBGImageURL, _
                                settings.showDevToolsOnStartUp, _
                                settings.resolutiuonMode, _
                                settings.autoScaleUI, _
                                settings.windowedWidth, _
                                settings.windowedHeight, _
                                settings.allowBackSpaceKey, _
                                settings.allowResizeInNonScaledMode, _
                                settings.clearCacheOnStartup, _
                                settings.masterPageHandler, _
                                settings.GPUAcceleration, _
                                settings.allowHamburgerMenu, _
                                settings.allowDevTools, _
                                settings.simulateRunningAsEXE, _
                                settings.fomanticUIVersion, _
                                settings.useEmbeddedLibrariesAndCSS, _
                                CType(settings.steamAppId, UInteger), _
                                settings.supressAUStartUpLogo, _
                                settings._AUBearerToken, _
                                settings.min_width_when_not_auto_scaled, _
                                settings.min_height_when_not_auto_scaled, _
                                settings.auto_scale_to_largest_possible_size, _
                                settings.enableWebScrapingEngine, _
                                settings.showWaitSpinnerOnPageTransition, _
                                settings.waitSpinnerOverlayOpacity, _
                                settings.playTransitionSound, _
                                settings.transitionSoundResourceName, _
                                settings.rootDir)
            'add any initialization after the InitializeComponent() call.
        Catch ex As Exception
            ' The error is shown but not rethrown, so New still returns, and Run decides from
            ' g_WebUI whether to open the form.
            Dim stackTrace As String = ex.StackTrace.Replace("Microsoft.VisualBasic.", "").Replace(".vb", "")
            MessageBox.Show(String.Format("Unhandled Exception: {0}:{1}{2}{3}Stack Trace:{4}{5}", vbCrLf, ex.Message, vbCrLf, vbCrLf, vbCrLf, stackTrace), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Public Sub Run()
        ' A duplicate start, or one whose web UI could not be created, was told so in the
        ' constructor and has nothing to show.
        If components Is Nothing OrElse g_WebUI Is Nothing Then Return
        Try
            ' Blocks in the form's own message loop until it closes.
            Me.ShowDialog()
        Catch ex As Exception
            Dim stackTrace As String = ex.StackTrace.Replace("Microsoft.VisualBasic.", "").Replace(".vb", "")
            MessageBox.Show(String.Format("Unhandled Exception: {0}{1}{2}{3}Stack Trace:{4}{5}", vbCrLf, ex.Message, vbCrLf, vbCrLf, vbCrLf, stackTrace), "Application Error", MessageBoxButtons.OK, MessageBoxIcon.Warning)
        End Try
    End Sub

    Public ReadOnly Property WebUI As WebUI
        Get
            Return g_WebUI
        End Get
    End Property



    ''' <summary>
    ''' Shared and kept in a field so the name stays held for as long as the process runs.
    ''' </summary>
    Private Shared Mutex As Threading.Mutex = Nothing

    ''' <summary>
    ''' Hooks the window's messages for resize hit-testing; EstablishNCHitTestSubclass replaces it.
    ''' </summary>
    Private _NCHitTestSubClass As SubclassHWND = Nothing

    ''' <summary>
    ''' Shown is handled too: without a window manager (X11 under Xvfb) the form is never activated.
    ''' </summary>
    Private Sub EUIAppForm_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated, Me.Shown
        If g_WebUI IsNot Nothing Then
            ' A Static local persists between calls. Whichever of Activated or Shown comes first
            ' runs the start-up calls, and every later event calls FormActivate. For example,
            ' under Xvfb only Shown fires, and it does so once.
            Static initialized As Boolean = False
            If initialized = False Then
                'fire the start-up events here.
                If g_myApp IsNot Nothing Then
                    g_myApp.platformInitialized(g_WebUI)
                End If

                g_WebUI.initialFormActivate()
                initialized = True
            Else
                g_WebUI.FormActivate()
            End If
        End If
    End Sub

    Private Sub EUIAppForm_Resize(sender As Object, e As EventArgs) Handles Me.Resize

    End Sub

    Private Sub EUIAppForm_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Raised here, not in the constructor, so a handler added after New receives it.
        RaiseEvent WebUI_Initialized(g_WebUI)
        Dim resizable As Boolean = False
        ' Resizing is allowed in auto-scale mode, and otherwise only if allowResizeInNonScaledMode
        ' is set.
        If g_WebUI._autoScaleUI Then
            resizable = True
        Else
            resizable = g_WebUI._allowResizeInNonScaledMode
        End If

        If resizable Then
            ' Only non-scaled mode switches to a sizable border; scaled mode keeps the designer
            ' border and relies on the subclass for resize hit-testing.
            If g_WebUI._autoScaleUI = False Then
                Me.FormBorderStyle = FormBorderStyle.Sizable
            End If
            EstablishNCHitTestSubclass()
        End If

        ' Leaves a single item, whose DEV_TOOLS tag ItemClicked handles itself.
        ContextMenuStrip1.Items.Clear()

        AddContextMenuItem("DEV_TOOLS", "Show Developer Tools", "F12")
    End Sub

    ''' <summary>
    ''' The id goes in Tag, which ItemClicked reads back. The shortcut text is display only and
    ''' binds no key.
    ''' </summary>
    Friend Sub AddContextMenuItem(id As String, text As String, Optional shortcutKeyDisplayString As String = "")
        Dim menuItem As New ToolStripMenuItem
        menuItem.Text = text
        menuItem.Tag = id
        If shortcutKeyDisplayString.Length > 0 Then menuItem.ShortcutKeyDisplayString = shortcutKeyDisplayString
        ContextMenuStrip1.Items.Add(menuItem)
    End Sub

    Friend Sub ClearContextMenu()
        ContextMenuStrip1.Items.Clear()
    End Sub

    Private Sub EstablishNCHitTestSubclass()
        ' The previous subclass releases the handle first, so two subclasses never hook the same
        ' window.
        If Me._NCHitTestSubClass IsNot Nothing Then
            Me._NCHitTestSubClass.ReleaseHandle()
            Me._NCHitTestSubClass = Nothing
        End If

        'instantiate our subclass
        Me._NCHitTestSubClass = New SubclassHWND()

        'ensures that forms resized with hover checks when resizing is supported
        Me._NCHitTestSubClass.setFrm(Me)

        'assign the window handle to the HWND
        Me._NCHitTestSubClass.AssignHandle(Me.Handle)
    End Sub

    Private Sub EUIAppForm_Closing(sender As Object, e As ComponentModel.CancelEventArgs) Handles Me.Closing
        If g_myApp IsNot Nothing Then
            ' QueryUnload returning True cancels the close.
            e.Cancel = g_myApp.QueryUnload()
        End If
    End Sub

    ''' <summary>
    ''' ResizeEnd fires once when the user finishes a drag rather than at each step. Scaled mode
    ''' then recomputes the best resolution fit, and non-scaled mode lets WebUI handle the new size.
    ''' </summary>
    Private Sub EUIAppForm_ResizeEnd(sender As Object, e As EventArgs) Handles Me.ResizeEnd
        If g_WebUI IsNot Nothing Then
            If g_WebUI._autoScaleUI = True Then
                g_WebUI.findBestRezFit()
            Else
                g_WebUI.handleResizeEnd()
            End If
        End If
    End Sub

    Private Sub EUIAppForm_SizeChanged(sender As Object, e As EventArgs) Handles Me.SizeChanged
        If g_WebUI IsNot Nothing Then
            ' The report is queued through runOnUIThread and dropped until a page has loaded, so
            ' size changes during start-up are not reported.
            g_WebUI.runOnUIThread(Sub()
                                      If g_WebUI.loadedPageAtLeastOnce Then
                                          g_WebUI.WindowStateChanged(WindowState)
                                      End If
                                  End Sub)
        End If
    End Sub


    Private Sub ContextMenuStrip1_ItemClicked(sender As Object, e As ToolStripItemClickedEventArgs) Handles ContextMenuStrip1.ItemClicked
        ' Every item comes from AddContextMenuItem, so each one has a Tag to convert.
        Dim tagText As String = e.ClickedItem.Tag.ToString()

        Select Case (tagText)
            Case "DEV_TOOLS"
                g_WebUI.ShowDevTools()
            Case Else
                If g_myApp IsNot Nothing Then
                    ' Any id other than DEV_TOOLS is passed to the app together with the WebUI.
                    g_myApp.ContextMenuClick(g_WebUI, e.ClickedItem.Tag.ToString())
                End If
        End Select
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' Each tick is forwarded with its original sender and arguments.
        g_WebUI.TimerTick(sender, e)
    End Sub
End Class
