Imports System.IO
Imports System.Threading
Imports XmlApiCommon
Imports Xunit

Public Class ConnectionTests
    <Fact>
    Public Sub StartMonitorsTheDeviceLogsAndShutdownCloses()
        ' Passing logFolder:=True creates a logfiles folder beside OpenAPI.ini before Start. The
        ' log is therefore expected in PluginLog.txt there, and the fallback log under
        ' ApplicationData must stay absent.
        Using s As New Session(logFolder:=True)
            Assert.True(s.Started)
            Assert.True(s.Api.IsConnected)
            ' NextRequest(Of Object) returns the very first request the server received, whatever
            ' its type, so this asserts that MonitorStart was the first request.
            Assert.IsType(Of MonitorStart)(s.NextRequest(Of Object))
            Assert.Equal("1", s.Monitor.m_monitorId)
            Assert.True(s.Monitor.m_connected)
            Assert.True(s.Logged("Monitor Start succeeded"))
            Dim log As String = File.ReadAllText(Path.Combine(IniFolder, "logfiles", "PluginLog.txt"))
            Assert.Contains("CrmPlugin.DSApi created", log)
            Assert.Contains("Monitor Start succeeded", log)
            Assert.False(File.Exists(FallbackLog))

            s.Api.Shutdown()
            ' The test polls for up to 5000 ms instead of asserting straight after Shutdown
            ' returns.
            Assert.True(SpinWait.SpinUntil(Function() Not s.Api.IsConnected, 5000))
        End Using
    End Sub

    <Fact>
    Public Sub ServerClosingTheConnectionIsReported()
        Using s As New Session
            s.Server.Stop()
            ' Session already consumed the first state change into Monitor, so this is a later
            ' one, raised by the server closing the socket. It should still carry monitor id "1".
            Dim state As ConnectionStateArgs = s.NextState()
            Assert.False(state.m_connected)
            Assert.Equal("1", state.m_monitorId)
            Assert.True(SpinWait.SpinUntil(Function() Not s.Api.IsConnected, 5000))
        End Using
    End Sub
End Class
