Imports System.Collections.Concurrent
Imports System.IO
Imports Xunit

' Tests share the process's folders, so they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Points LocalApplicationData and ApplicationData at temporary folders, never at the real home.
''' </summary>
Friend Module TestFolders
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "CrmPlugin.Tests." & Process.GetCurrentProcess.Id)

    ''' <summary>Starts a test with both folders empty.</summary>
    Friend Sub Clear()
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", Path.Combine(Root, "data"))
        Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Path.Combine(Root, "config"))
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub

    Friend Sub WriteIni(ByVal ParamArray lines As String())
        Directory.CreateDirectory(IniFolder)
        File.WriteAllLines(CallServer.Server.IniFile, {"[Settings]"}.Concat(lines))
    End Sub

    Friend Function IniFolder() As String
        Return Path.GetDirectoryName(CallServer.Server.IniFile)
    End Function

    Friend Function FallbackLog() As String
        Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "CrmPlugin", "PluginLog.txt")
    End Function
End Module

''' <summary>DSApi as the CRM holds it, with what it raises collected.</summary>
Friend Class Crm
    Friend ReadOnly Api As New DSApi
    Friend ReadOnly Calls As New BlockingCollection(Of CallEventArgs)
    Friend ReadOnly States As New BlockingCollection(Of ConnectionStateArgs)
    Friend ReadOnly Logs As New ConcurrentQueue(Of String)

    Friend Sub New()
        AddHandler Api.OnCallEvent, Sub(e) Calls.Add(e)
        AddHandler Api.OnConnectionStateChanged, Sub(e) States.Add(e)
        AddHandler Api.OnLogEvent, Sub(m) Logs.Enqueue(m)
    End Sub

    Friend Function Logged(ByVal text As String) As Boolean
        Return Logs.Any(Function(l) l.Contains(text))
    End Function

    Friend Function NextCall() As CallEventArgs
        Return Take(Calls, "call event")
    End Function

    Friend Function NextState() As ConnectionStateArgs
        Return Take(States, "connection state")
    End Function

    Protected Shared Function Take(Of T)(ByVal items As BlockingCollection(Of T), ByVal what As String) As T
        Dim item As T = Nothing
        Assert.True(items.TryTake(item, 5000), "no " & what & " came")
        Return item
    End Function
End Class

''' <summary>
''' DSApi started against the call server stand-in on a free loopback port, licensed by an
''' OpenAPI.ini that the test writes.
''' </summary>
Friend Class Session
    Inherits Crm
    Implements IDisposable

    Friend ReadOnly Server As New CallServer.Server(0, "200")
    Friend ReadOnly Requests As New BlockingCollection(Of Object)
    Friend ReadOnly Started As Boolean
    ''' <summary>What OnConnectionStateChanged carried once the monitor started.</summary>
    Friend ReadOnly Monitor As ConnectionStateArgs

    Friend Sub New(Optional ByVal logFolder As Boolean = False)
        TestFolders.Clear()
        AddHandler Server.RequestReceived, Sub(r) Requests.Add(r)
        Server.Start()
        File.AppendAllText(CallServer.Server.IniFile, "EnhancedCRM=1" & vbCrLf)
        If logFolder Then Directory.CreateDirectory(Path.Combine(IniFolder, "logfiles"))
        Started = Api.Start()
        Monitor = NextState()
    End Sub

    ''' <summary>The next request of type T that the server received.</summary>
    Friend Function NextRequest(Of T)() As T
        Dim request As Object = Take(Requests, "request")
        While Not TypeOf request Is T
            request = Take(Requests, GetType(T).Name)
        End While
        Return CType(request, T)
    End Function

    ''' <summary>Rings the device from number and returns the Offering event.</summary>
    Friend Function Ring(ByVal number As String) As CallEventArgs
        Server.Ring(number)
        Return NextCall()
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        Api.Shutdown()
        Server.Stop()
    End Sub
End Class
