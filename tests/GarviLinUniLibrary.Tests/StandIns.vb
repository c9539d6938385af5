Imports ServiceStandIn

''' <summary>The stand-in servers, started once in this process on the port App.config names.</summary>
Public Module StandIns
    ''' <summary>
    ''' Lazy builds and starts one server on the first read of Server, and later reads reuse it. Its
    ''' port comes from the PortalUrl setting and it gets the test output directory.
    ''' </summary>
    Private ReadOnly mServer As New Lazy(Of StandInServer)(
        Function()
            Dim server As New StandInServer(New Uri(Configuration.ConfigurationManager.AppSettings("PortalUrl")).Port, AppDomain.CurrentDomain.BaseDirectory)
            server.Start()
            Return server
        End Function)

    Public ReadOnly Property Server As StandInServer
        Get
            Return mServer.Value
        End Get
    End Property

    ''' <summary>
    ''' Uses Server.Url, so calling this also starts the shared server if needed.
    ''' </summary>
    Public Function MoodleToken() As String
        Return New MoodleIntegrationUser().getToken(Server.Url, "wsadmin", "Moodle@2024")
    End Function
End Module
