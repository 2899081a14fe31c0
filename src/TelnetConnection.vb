' Keeps one shared TCP connection to HOSTNAME on port 11123 for line-based ASCII commands and
' replies. When the link is down, IsOpen starts Open on a new thread, which connects, sends setup
' commands, discards their reply and marks TCPstate Online. WriteString and ReadString each wait
' on a shared busy flag and do nothing while the link is down. A supervision timer and Cleanup
' tear the link down after silence or errors and reset the state to Offline, so the next call
' reconnects.
Imports System.Net.Sockets
Imports System.Text

Public Class TelnetConnection
    Private client As New TcpClient()
    Private ns As NetworkStream
    Private echo As Boolean = False
    Private Shared cn As TelnetConnection
    Private count As Integer
    Private connecting As Boolean = False
    Private openThread As System.Threading.Thread
    Public lastMessage As String = "OK"
    Private busy As Boolean = False
    ''' <summary>
    ''' Incremented once a second by CheckConnection and zeroed whenever bytes are received, so it
    ''' counts seconds without incoming data.
    ''' </summary>
    Private RXticks As Integer
    Private supervisionTimer As Threading.Timer = Nothing
    ''' <summary>
    ''' Set by Cleanup to break ReadString out of its wait, and cleared only when Open finishes.
    ''' </summary>
    Private Abort As Boolean

    Public Shared Sub CloseInstance()
        If cn IsNot Nothing Then
            cn.client.Client.Close()
            cn.client.Close()
            cn.supervisionTimer.Dispose()
            cn = Nothing
        End If
    End Sub

    ''' <summary>
    ''' hostName only matters on the first call, or the first after CloseInstance. Later calls
    ''' return the existing instance.
    ''' </summary>
    Public Shared Function GetInstance(ByVal hostName As String) As TelnetConnection
        If cn Is Nothing Then
            cn = New TelnetConnection(hostName)
        End If
        Return cn
    End Function

    Public Property EchoToConsole() As Boolean
        Get
            Return echo
        End Get
        Set(ByVal Value As Boolean)
            echo = Value
        End Set
    End Property

    Public Function IsOpen() As Boolean
        'Returns true if the connection is open
        'Attemps to open if not
        If TCPstate = state.Connecting Then
            Return False
        End If

        ' When not connected, a background thread runs Open and this call returns False at once,
        ' so the caller's current read or write is dropped.
        If Not client.Client.Connected Then
            connecting = True
            TCPstate = state.Connecting
            openThread = New System.Threading.Thread(AddressOf Open)
            openThread.Start()
            Return False
        Else
            Return True
        End If

    End Function

    Private Sub CheckConnection(ByVal st As Object)

        If TCPstate = state.Connecting Then
            ' No need to check connection as we know it is connecting.
            Exit Sub
        End If
        RXticks += 1
        ' After eleven one-second checks with no data received, the connection is torn down, and
        ' the next IsOpen reconnects.
        If RXticks > 10 Then
            Cleanup(Nothing)
            RXticks = 0
        End If
    End Sub

    Private Sub New(ByVal hostname As String)
        ' The parameter hides modGlobals' HOSTNAME, which Open connects to.
        modGlobals.HOSTNAME = hostname
        ' The first check runs after 30 seconds and then once a second on a thread-pool thread.
        supervisionTimer = New Threading.Timer(AddressOf CheckConnection, TCPstate, 30000, 1000)
    End Sub

    Public Sub WriteString(ByVal s As String)
        ' Spins until no other read or write holds the busy flag; Open also holds it while
        ' connecting.
        While (busy = True)
            System.Threading.Thread.Sleep(1)
        End While
        busy = True
        If (Not IsOpen()) Then
            busy = False
            Exit Sub
        End If

        If (echo) Then
            Console.WriteLine("OUT:" + s)
        End If
        ' Each command is sent as ASCII followed by CR LF.
        Dim Buffer As Byte() = Encoding.ASCII.GetBytes(s + vbCrLf)
        If (ns Is Nothing) Then
            busy = False
            Exit Sub
        End If
        Try
            If (ns.CanWrite) Then
                ns.Write(Buffer, 0, Buffer.Length)
                ns.Flush()
            End If
        Catch e As SocketException
            busy = False
            Cleanup(e)

        Catch f As Exception
            ' A failed socket write surfaces as an IOException.
            Cleanup(f)
        End Try
        busy = False
    End Sub

    Public Function ReadString() As String
        While (busy = True)
            System.Threading.Thread.Sleep(1)
        End While
        busy = True
        Dim s As String

        If (Not IsOpen()) Then
            busy = False
            Return Nothing
        End If

        If (ns Is Nothing) Then
            busy = False
            Return Nothing
        End If
        Dim Buffer(1024) As Byte
        s = ""
        Dim ByteCount As Integer = 0
        Try
            ' Waits, with no timeout of its own, until data arrives, the stream can't be read, or
            ' Cleanup sets Abort, for example when the supervision timer fires after about eleven
            ' seconds of silence.
            While (Not ns.DataAvailable() AndAlso ns.CanRead AndAlso Not Abort)
                System.Threading.Thread.Sleep(0)
            End While
            If ns.CanRead = False Or Abort = True Then
                busy = False
                Return Nothing
            End If
            ' Keeps reading while more bytes are already waiting, so a reply that arrives in
            ' separate pieces may be returned across several calls.
            Do
                If (ns.CanRead) Then
                    ByteCount = ns.Read(Buffer, 0, Buffer.Length)
                    s = s + Encoding.ASCII.GetString(Buffer, 0, ByteCount)
                    RXticks = 0
                End If
            Loop While (ns.DataAvailable())
        Catch ex As SocketException
            busy = False
            Cleanup(ex)

        Catch ex As Exception
            Cleanup(ex)
        End Try

        If (echo) Then
            If (ByteCount > 0) Then
                Console.WriteLine("IN:" + s)
            Else
                Console.WriteLine("IN: No Data:")
            End If
        End If
        busy = False
        ' After a caught exception this holds whatever arrived before the failure, which may be
        ' empty.
        Return s
    End Function

    Private Sub Open()
        Try
            RXticks = 0
            lastMessage = "Connecting"
            busy = True
            ' Blocks this thread until the connection succeeds or fails; HOSTNAME is the module
            ' value set by the constructor.
            client.Connect(HOSTNAME, 11123)

            lastMessage = "Connected"
            ns = client.GetStream
            If ns Is Nothing Then
                Cleanup(New Exception())
                Exit Sub
            End If
            If (ns.CanTimeout) Then
                ns.ReadTimeout = 1000
            End If
            lastMessage = "Preparing"
            ' Sends two commands, noprompt and noecho, as separate CR LF lines before normal
            ' traffic.
            Dim output As String = "noprompt" + vbCrLf + "noecho"
            Dim Buffer As Byte() = Encoding.ASCII.GetBytes(output + vbCrLf)
            If (ns.CanWrite) Then
                ns.Write(Buffer, 0, Buffer.Length)
                ns.Flush()
            End If
            lastMessage = "Waiting for reply"
            System.Threading.Thread.Sleep(50)
            ' Reads and discards the reply to the setup commands so the first ReadString doesn't
            ' return it.
            FlushInput()
            Abort = False
            lastMessage = "Online"
            TCPstate = state.Online
            busy = False
            connecting = False
        Catch ex As SocketException
            Cleanup(ex)

        Catch ex As Exception
            Cleanup(ex)
        End Try
    End Sub

    Private Sub FlushInput()
        System.Threading.Thread.Sleep(200)

        Dim count As Integer = 0

        Try
            ' After a 200 ms pause, polls every 2 ms for up to about 251 checks; if nothing
            ' arrives, count ends at 251 and the flush gives up.
            While (Not ns.DataAvailable() AndAlso count <= 250)
                System.Threading.Thread.Sleep(2)
                count += 1
                RXticks = 0
            End While
        Catch ex As SocketException
            Cleanup(ex)

        Catch ex As Exception
        End Try

        If (count >= 250) Then
            Exit Sub
        End If


        Dim s As String
        Dim Buffer(1024) As Byte
        s = ""
        Dim ByteCount As Integer = 0

        Try
            Do
                If (ns.CanRead) Then
                    ByteCount = ns.Read(Buffer, 0, Buffer.Length)
                    s = s + Encoding.ASCII.GetString(Buffer, 0, ByteCount)
                    RXticks = 0
                End If
            Loop While (ns.DataAvailable())
        Catch ex As SocketException
            Cleanup(ex)

        Catch ex As Exception
        End Try


        If (echo) Then
            If (ByteCount > 0) Then
                Console.WriteLine("IN:" + s)
            Else
                Console.WriteLine("IN: No Data:")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Closes the socket and replaces the TcpClient, because a closed client can't connect again;
    ''' the fresh client reports not connected, so the next IsOpen starts Open again.
    ''' </summary>
    Private Sub Cleanup(ByVal E As Exception)
        lastMessage = "Disconnecting."
        Abort = True
        If (client IsNot Nothing) Then
            If (client.Client IsNot Nothing) Then
                client.Client.Close()
            End If
            client.Close()
        End If
        client = New TcpClient()
        TCPstate = state.Offline
        busy = False
    End Sub
End Class
