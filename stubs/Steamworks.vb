' Stand-in for Steamworks.NET (Steam's client API): the start-up and ownership calls JalsaRix makes.
' No Steam client runs here. The client counts as reachable, no relaunch is asked for, and the
' ownership check stays in force: it answers "not subscribed" unless a test's own call sets
' SteamApps.SubscribedForTest.
Namespace Steamworks

    Public Structure AppId_t
        Public m_AppId As UInteger

        Public Shared Narrowing Operator CType(value As UInteger) As AppId_t
            Return New AppId_t With {.m_AppId = value}
        End Operator
    End Structure

    Public Class SteamAPI
        ''' <summary>True would mean Steam relaunches the program; no Steam client runs here to do that.</summary>
        Public Shared Function RestartAppIfNecessary(unOwnAppID As AppId_t) As Boolean
            Return False
        End Function

        Public Shared Function Init() As Boolean
            Return True
        End Function
    End Class

    Public Class SteamApps
        ''' <summary>The stand-in's test-facing switch: whether the user owns the app. False unless a test sets it.</summary>
        Public Shared SubscribedForTest As Boolean

        Public Shared Function BIsSubscribedApp(appID As AppId_t) As Boolean
            Return SubscribedForTest
        End Function
    End Class

End Namespace
