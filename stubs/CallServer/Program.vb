' Stand-in for the call server: serves one device on a loopback port until it is ended. A line
' "ring <number>" on standard input offers an incoming call from that number.
Imports System.Threading

Module Program
    Sub Main(ByVal args As String())
        Dim port As Integer = If(args.Length > 0, CInt(args(0)), 20864)
        Dim server As New Server(port, If(args.Length > 1, args(1), "200"))
        server.Start()
        Dim line As String = Console.ReadLine()
        While line IsNot Nothing
            If line.StartsWith("ring ") Then
                server.Ring(line.Substring(5).Trim)
            Else
                Console.WriteLine("type: ring <number>")
            End If
            line = Console.ReadLine()
        End While
        ' Standard input is closed: go on serving.
        Thread.Sleep(Timeout.Infinite)
    End Sub
End Module
