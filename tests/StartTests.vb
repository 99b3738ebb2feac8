Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports Xunit

Public Class StartTests
    <Fact>
    Public Sub WithoutIniStartFailsAndLogsUnderApplicationData()
        ' Clear leaves no OpenAPI.ini and no logfiles folder. Start must fail, and its message
        ' goes to the fallback log under ApplicationData.
        TestFolders.Clear()
        Dim crm As New Crm
        Assert.False(crm.Api.Start())
        Assert.True(crm.Logged("OpenAPI.ini file does not exist"))
        Assert.Contains("OpenAPI.ini file does not exist", File.ReadAllText(FallbackLog))
    End Sub

    ''' <summary>
    ''' Both cases give a port but no EnhancedCRM=1: one has no licence line and the other sets it
    ''' to 0. The port is logged, and Start then stops before any connection attempt.
    ''' </summary>
    <Theory>
    <InlineData("Port=20864")>
    <InlineData("Port=20864", "EnhancedCRM=0")>
    Public Sub WithoutPositiveLicenceStartFails(ByVal ParamArray lines As String())
        TestFolders.Clear()
        WriteIni(lines)
        Dim crm As New Crm
        Assert.False(crm.Api.Start())
        Assert.True(crm.Logged("Server TCP port is 20864"))
        Assert.True(crm.Logged("EnhancedCRM license not present"))
        Assert.False(crm.Logged("Attempt connection"))
    End Sub

    <Fact>
    Public Sub PortThatIsNotANumberIsReadByItsLeadingInteger()
        TestFolders.Clear()
        ' Port 0 lets the OS pick a free port. Stopping the listener at once leaves a port nothing
        ' listens on, so the connection attempt fails.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        Dim port As Integer = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        WriteIni("Port=" & port & "x", "EnhancedCRM=1")
        Dim crm As New Crm
        Assert.False(crm.Api.Start())
        Assert.True(crm.Logged("Server TCP port is " & port))
        Assert.True(crm.Logged("Unable to connect"))
        Assert.False(crm.Api.IsConnected)
    End Sub
End Class
