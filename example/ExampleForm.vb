''' <summary>
''' Example caller of the library: a fader and two buttons whose presses go to the console as lines,
''' and a label that shows the tokens of each reply. The first argument names the console's host.
''' </summary>
Public Class ExampleForm
    Inherits Form
    Private link As TelnetConnection
    Private WithEvents pot As New MyPot With {.Text = "Fader", .Location = New Point(10, 10)}
    Private WithEvents button1 As New MyButton With {.Index = 1, .Text = "Go", .Location = New Point(50, 10)}
    ''' <summary>
    ''' The bar in this text makes the button draw A on an upper line and B on a lower one.
    ''' </summary>
    Private WithEvents button2 As New MyButton With {.Index = 2, .Text = "A|B", .Location = New Point(50, 60)}
    Private reply As New Label With {.Location = New Point(50, 110), .Size = New Size(160, 40)}
    Private WithEvents linkTimer As New Timer With {.Interval = 500}

    Shared Sub Main(ByVal args() As String)
        ' With no argument the console is looked for on the local machine, and only the first
        ' argument is read.
        Application.Run(New ExampleForm(If(args.Length > 0, args(0), "localhost")))
    End Sub

    Sub New(ByVal host As String)
        ' Image 0 is the silver face a button shows when up, and image 1 is the dim grey face it
        ' shows while pressed.
        Dim images As New ImageList With {.ImageSize = New Size(60, 40)}
        For Each shade As Color In {Color.Silver, Color.DimGray}
            Dim bm As New Bitmap(60, 40)
            Graphics.FromImage(bm).Clear(shade)
            images.Images.Add(bm)
        Next
        For Each b As MyButton In {button1, button2}
            b.Size = New Size(60, 40)
            b.ImageList = images
        Next
        ClientSize = New Size(220, 180)
        Controls.AddRange(New Control() {pot, button1, button2, reply})
        link = TelnetConnection.GetInstance(host)
        link.EchoToConsole = True
        linkTimer.Start()
    End Sub

    ' Keeps the link made, and made again after a drop.
    Private Sub linkTimer_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles linkTimer.Tick
        link.IsOpen()
        ' The title bar shows the link's latest status message, which reads Online once the link
        ' is open.
        Text = link.lastMessage
    End Sub

    Private Sub pot_MouseUp(ByVal sender As Object, ByVal e As MouseEventArgs) Handles pot.MouseUp
        ' The level is sent once, on release, as a line such as level,50.
        Send("level," & pot.Level)
    End Sub

    Private Sub Button_Click(ByVal sender As Object, ByVal e As EventArgs) Handles button1.Click, button2.Click
        Send("key," & CType(sender, MyButton).Index)
    End Sub

    Private Sub Send(ByVal line As String)
        ' While the link is down, the press is dropped rather than queued.
        If Not link.IsOpen() Then Exit Sub
        link.WriteString(line)
        ' A reply of ok,,3 followed by CR LF becomes the tokens ok, an empty token and 3, which
        ' the label shows as ok |  | 3, while no reply gives an empty label.
        Dim tok As New StringTok(If(link.ReadString(), "").TrimEnd(vbCr, vbLf), ","c)
        Dim tokens As New List(Of String)
        While tok.HasMoreTokens()
            tokens.Add(tok.NextToken())
        End While
        reply.Text = String.Join(" | ", tokens)
    End Sub

    Protected Overrides Sub OnFormClosed(ByVal e As FormClosedEventArgs)
        ' The link is a single instance per process, so it is closed here.
        TelnetConnection.CloseInstance()
        MyBase.OnFormClosed(e)
    End Sub
End Class
