''' <summary>
''' The link is one instance per process and its supervision timer counts from its making, so its
''' whole life is one ordered test. A listener on 127.0.0.2 port 11123 plays the console.
''' </summary>
Public Class TelnetConnectionTests
    Private Shared Function OpenWithin(link As TelnetConnection, seconds As Integer) As Boolean
        Dim until As Date = Now.AddSeconds(seconds)
        While Now < until
            If link.IsOpen() Then Return True
            Threading.Thread.Sleep(50)
        End While
        Return False
    End Function

    ''' <summary>
    ''' Accepts the link's connection and checks that its setup lines come first.
    ''' </summary>
    Private Shared Function AcceptConsole(listener As TcpListener, link As TelnetConnection) As TcpClient
        Assert.False(link.IsOpen())
        Dim accepting = listener.AcceptTcpClientAsync()
        Assert.True(accepting.Wait(5000), "the link never connected")
        Dim peer As TcpClient = accepting.Result
        peer.ReceiveTimeout = 5000
        Dim reader As New StreamReader(peer.GetStream())
        Assert.Equal("noprompt", reader.ReadLine())
        Assert.Equal("noecho", reader.ReadLine())
        Return peer
    End Function

    Private Shared Function Receive(peer As TcpClient) As String
        Dim buffer(100) As Byte
        Dim n As Integer = peer.GetStream().Read(buffer, 0, buffer.Length)
        Return Text.Encoding.ASCII.GetString(buffer, 0, n)
    End Function

    <Fact>
    Public Sub LinkConnectsExchangesLinesIsSupervisedAndCloses()
        Dim made As Date = Now
        Dim link As TelnetConnection = TelnetConnection.GetInstance("127.0.0.2")
        Assert.False(OpenWithin(link, 1))
        link.WriteString("dropped")
        Threading.Thread.Sleep(300)

        Dim listener As New TcpListener(IPAddress.Parse("127.0.0.2"), 11123)
        listener.Start()
        Dim peer As TcpClient = AcceptConsole(listener, link)
        Dim setupReply As Byte() = Text.Encoding.ASCII.GetBytes("ready" & vbCrLf)
        peer.GetStream().Write(setupReply, 0, setupReply.Length)
        Assert.True(OpenWithin(link, 5))
        Assert.Equal("Online", link.lastMessage)

        Dim out As New StringWriter()
        Dim console As TextWriter = System.Console.Out
        System.Console.SetOut(out)
        link.EchoToConsole = True
        link.WriteString("x")
        Assert.Equal("x" & vbCrLf, Receive(peer))
        Dim reply As Byte() = Text.Encoding.ASCII.GetBytes("hello" & vbCrLf)
        peer.GetStream().Write(reply, 0, reply.Length)
        Assert.Equal("hello" & vbCrLf, link.ReadString())
        link.EchoToConsole = False
        System.Console.SetOut(console)
        Assert.Contains("OUT:x", out.ToString())
        Assert.Contains("IN:hello", out.ToString())

        ' Supervision: silence from about 30 + 11 s after the making closes the link.
        peer.ReceiveTimeout = 60000
        Assert.Equal("", Receive(peer))
        Dim closedAfter As Double = (Now - made).TotalSeconds
        Assert.InRange(closedAfter, 38, 46)
        peer = AcceptConsole(listener, link)
        Assert.True(OpenWithin(link, 5))

        TelnetConnection.CloseInstance()
        Assert.Equal("", Receive(peer))
        listener.Stop()

        ' A link closed while it connects leaves the next one free to connect.
        TelnetConnection.GetInstance("127.0.0.2").IsOpen()
        TelnetConnection.CloseInstance()
        Threading.Thread.Sleep(300)
        listener.Start()
        link = TelnetConnection.GetInstance("127.0.0.2")
        peer = AcceptConsole(listener, link)
        Assert.True(OpenWithin(link, 5))
        TelnetConnection.CloseInstance()
        listener.Stop()
    End Sub
End Class
