' Windows Forms timers under Mono tick unreliably while other tests run beside them.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the controls' protected mouse handlers as a press, drag and release would.
''' </summary>
Friend Class PressableButton
    Inherits MyButton
    ''' <summary>
    ''' The press lands at (5, 5) as one left click, and the release mirrors it at the same point.
    ''' </summary>
    Sub Press()
        OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
    End Sub
    Sub Release()
        OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 5, 5, 0))
    End Sub
End Class

Friend Class TouchablePot
    Inherits MyPot
    Sub Press(y As Integer)
        OnMouseDown(New MouseEventArgs(MouseButtons.Left, 1, 10, y, 0))
    End Sub
    ''' <summary>
    ''' A move with the left button held and a click count of zero, which the pot follows even after
    ''' a release.
    ''' </summary>
    Sub Drag(y As Integer)
        OnMouseMove(New MouseEventArgs(MouseButtons.Left, 0, 10, y, 0))
    End Sub
    Sub Release()
        OnMouseUp(New MouseEventArgs(MouseButtons.Left, 1, 10, 0, 0))
    End Sub
End Class

Public Class MyButtonTests
    ''' <summary>
    ''' Each colour becomes one 60 by 60 image in the order given, and 32-bit depth lets the painted
    ''' pixels be compared exactly with Color.ToArgb.
    ''' </summary>
    Private Shared Function Images(ParamArray colours() As Color) As ImageList
        Dim list As New ImageList With {.ImageSize = New Size(60, 60), .ColorDepth = ColorDepth.Depth32Bit}
        For Each c As Color In colours
            Dim bm As New Bitmap(60, 60)
            Graphics.FromImage(bm).Clear(c)
            list.Images.Add(bm)
        Next
        Return list
    End Function

    ''' <summary>
    ''' DrawToBitmap renders the control without it being shown in any form.
    ''' </summary>
    Friend Shared Function Shot(c As Control) As Bitmap
        Dim bm As New Bitmap(c.Width, c.Height)
        c.DrawToBitmap(bm, New Rectangle(Point.Empty, c.Size))
        Return bm
    End Function

    ''' <summary>
    ''' Pixel (30, 30) is the middle of a 60 by 60 button.
    ''' </summary>
    Private Shared Function Centre(b As MyButton) As Integer
        Return Shot(b).GetPixel(30, 30).ToArgb()
    End Function

    <Fact>
    Public Sub PaintsImage0UpAndImage1WhilePressed()
        Dim b As New PressableButton With {.Size = New Size(60, 60), .ImageList = Images(Color.Red, Color.Blue)}
        Assert.Equal(Color.Red.ToArgb(), Centre(b))
        b.Press()
        Assert.Equal(Color.Blue.ToArgb(), Centre(b))
        b.Release()
        Assert.Equal(Color.Red.ToArgb(), Centre(b))
        ' Setting Down directly paints image 1, just as a press does.
        b.Down = True
        Assert.True(b.Down)
        Assert.Equal(Color.Blue.ToArgb(), Centre(b))

        ' Down is still True here, so the button asks for image 1, which this one-image list
        ' lacks, and red must not be drawn.
        b.ImageList = Images(Color.Red)
        Assert.NotEqual(Color.Red.ToArgb(), Centre(b))
        ' A button is painted before its ImageList is given.
        b.ImageList = Nothing
        Assert.NotEqual(Color.Red.ToArgb(), Centre(b))
    End Sub

    ''' <summary>
    ''' Dark pixels in the upper, middle and lower thirds of the button.
    ''' </summary>
    Private Shared Function InkByThird(text As String) As Integer()
        ' Counts the pixels with brightness below 0.5 in each band of 20 rows, so row 45 counts
        ' toward the third band, since 45 \ 20 = 2.
        Dim b As New MyButton With {.Size = New Size(60, 60), .ImageList = Images(Color.White), .ForeColor = Color.Black, .Text = text}
        Dim bm As Bitmap = Shot(b)
        Dim ink(2) As Integer
        For y As Integer = 0 To 59
            For x As Integer = 0 To 59
                If bm.GetPixel(x, y).GetBrightness() < 0.5 Then ink(y \ 20) += 1
            Next
        Next
        Return ink
    End Function

    <Fact>
    Public Sub BarSplitsTextIntoUpperAndLowerLines()
        Dim split() As Integer = InkByThird("A|B")
        Assert.True(split(0) > 0 AndAlso split(2) > 0, String.Join(",", split))
        Dim plain() As Integer = InkByThird("AB")
        ' Text without a bar must stay wholly in the middle band.
        Assert.True(plain(0) = 0 AndAlso plain(1) > 0 AndAlso plain(2) = 0, String.Join(",", plain))
    End Sub
End Class

Public Class MyPotTests
    <Fact>
    Public Sub PressAndDragSetTheLevelFromY()
        Dim p As New TouchablePot
        ' A press at y 80 gives level 50, a drag to y 10 gives 100, a drag to y 150 gives 0, and a
        ' set to 101 is ignored.
        p.Press(80)
        Assert.Equal(50, p.Level)
        p.Release()
        p.Drag(10)
        Assert.Equal(100, p.Level)
        p.Drag(150)
        Assert.Equal(0, p.Level)
        p.Level = 50
        p.Level = 101
        Assert.Equal(50, p.Level)
    End Sub

    ''' <summary>
    ''' Runs the message loop so that the form timers can tick, sleeping 5 ms between passes.
    ''' </summary>
    Private Shared Sub Pump(ms As Integer)
        Dim until As Date = Now.AddMilliseconds(ms)
        While Now < until
            Application.DoEvents()
            Threading.Thread.Sleep(5)
        End While
    End Sub

    <Fact>
    Public Sub ArrowPressStepsAndRepeatsUntilRelease()
        Dim p As New TouchablePot With {.Level = 50}
        ' At y 150 and y 10, a press steps the level by one, 50 to 49 and back to 50, whereas a
        ' drag to the same y sets 0 or 100 outright.
        p.Press(150)
        Assert.Equal(49, p.Level)
        p.Release()
        p.Press(10)
        Assert.Equal(50, p.Level)
        ' Holding for half a second must repeat the upward step at least three times, and once
        ' released the level must stay put.
        Pump(500)
        Assert.True(p.Level > 52, p.Level.ToString())
        p.Release()
        Dim held As Byte = p.Level
        Pump(200)
        Assert.Equal(held, p.Level)
    End Sub

    <Fact>
    Public Sub HandleSitsAtTopForFullAndAtBottomForZero()
        ' At level 100 the handle colour covers pixel (4, 17), and at level 0 it moves down to
        ' pixel (4, 117).
        Dim p As New MyPot With {.HandleColor = Color.Red, .Level = 100}
        Assert.Equal(Color.Red.ToArgb(), MyButtonTests.Shot(p).GetPixel(4, 17).ToArgb())
        p.Level = 0
        Dim bm As Bitmap = MyButtonTests.Shot(p)
        Assert.NotEqual(Color.Red.ToArgb(), bm.GetPixel(4, 17).ToArgb())
        Assert.Equal(Color.Red.ToArgb(), bm.GetPixel(4, 117).ToArgb())
    End Sub
End Class
