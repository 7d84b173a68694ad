' Stand-in for Steamworks.NET (Steam's client API): the start-up and ownership calls JalsaRix makes.
' No Steam client runs here. The client counts as reachable, no relaunch is asked for, and the
' ownership check stays in force: it answers "not subscribed" unless a test's own call sets
' SteamApps.SubscribedForTest.
Namespace Steamworks

    Public Structure AppId_t
        Public m_AppId As UInteger

        Public Sub New(value As UInteger)
            m_AppId = value
        End Sub

        Public Shared Narrowing Operator CType(value As UInteger) As AppId_t
            Return New AppId_t(value)
        End Operator
    End Structure

    Public NotInheritable Class SteamAPI
        Private Sub New()
        End Sub

        ''' <summary>True would mean Steam relaunches the program; no Steam client runs here to do that.</summary>
        Public Shared Function RestartAppIfNecessary(unOwnAppID As AppId_t) As Boolean
            Return False
        End Function

        Public Shared Function Init() As Boolean
            Return True
        End Function
    End Class

    Public NotInheritable Class SteamApps
        Private Sub New()
        End Sub

        ''' <summary>The stand-in's test-facing switch: whether the user owns the app. False unless a test sets it.</summary>
        Public Shared SubscribedForTest As Boolean

        Public Shared Function BIsSubscribedApp(appID As AppId_t) As Boolean
            Return SubscribedForTest
        End Function
    End Class

End Namespace
