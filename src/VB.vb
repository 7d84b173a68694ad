''' <summary>
''' Exposes My.Computer services and several Visual Basic runtime functions as instance members.
''' Most of these members forward directly to the matching runtime call.
''' </summary>
Public Class VB
    ''' <summary>
    ''' These values equal those of Microsoft.VisualBasic.CallType, so the CallByName wrapper passes
    ''' them through as the runtime expects.
    ''' </summary>
    Enum CallType
        Method = &H1
        [Get] = &H2
        [Let] = &H4
        [Set] = &H8
    End Enum
    Private _myFileSystem As Microsoft.VisualBasic.MyServices.FileSystemProxy = My.Computer.FileSystem
    Private _ci As Microsoft.VisualBasic.Devices.ComputerInfo = My.Computer.Info
    Public ReadOnly Property Filesystem As Microsoft.VisualBasic.MyServices.FileSystemProxy
        Get
            Return _myFileSystem
        End Get
    End Property
    Public ReadOnly Property ComputerInfo As Microsoft.VisualBasic.Devices.ComputerInfo
        Get
            Return _ci
        End Get
    End Property

    Public Function FormatNumber(n As Object, Optional numDigitsAfterDecimal As Integer = 0) As String
        Return Microsoft.VisualBasic.FormatNumber(n, numDigitsAfterDecimal)
    End Function


    Public Function FormatShortDate(d As Object) As String
        ' Nothing and the empty string both give an empty result; any other value goes through
        ' CDate, which throws for text that is not a date.
        If Len(d & "") Then
            Return FormatDateTime(CDate(d), DateFormat.ShortDate)
        Else
            Return ""
        End If
    End Function
    Public Function MID(s As String, start As Integer, length As Integer) As String
        Return Microsoft.VisualBasic.MID$(s, start, length)
    End Function
    Public Function MID(s As String, start As Integer) As String
        Return Microsoft.VisualBasic.MID$(s, start)
    End Function
    Public Sub Debug_Print(msg As String)
    End Sub
    ''' <summary>
    ''' The invoked member's return value is discarded.
    ''' </summary>
    Public Sub CallByName(ObjectRef As Object, ProcName As String, UseCallType As CallType, ParamArray Args() As Object)
        Microsoft.VisualBasic.CallByName(ObjectRef, ProcName, UseCallType, Args)
    End Sub
End Class
