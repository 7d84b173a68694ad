''' <summary>
''' Process-wide state that the library's classes share: the one WebUI engine, its host form, the
''' app's EuiApp, the page API object, and what is set up once per process.
''' </summary>
Module ModGlobals
    Public g_WebUI As WebUI
    Public g_HostForm As Form
    Public g_myApp As EuiApp
    Public g_API As API
    Public g_WaitBGImageURL As String = ""
    ''' <summary>Cef.Initialize may run only once per process.</summary>
    Public g_CEFInitialized As Boolean
    Public g_showedDevToolsForDebugger As Boolean
    ''' <summary>The user's drive roots ("c:\") and the forms fs:// paths take ("c\"); filled on first use.</summary>
    Public g_UserDiskDrives As List(Of String)
    Public g_UserDiskDrivesMatch As List(Of String)
End Module
