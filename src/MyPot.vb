''' <summary>
''' Vertical slider with a 0 to 100 level, drawn as a track with tick marks, arrow heads, a ribbed
''' handle and a percentage readout. The Height property sets bytTick, the pixel spacing of each 10%
''' step, and all painting and hit-testing take positions from it. The track runs from y=30 at 100%
''' to y=30+10*bytTick at 0%. Clicking inside the track jumps the level, dragging follows the
''' pointer, and pressing above or below the track steps by one, repeating on a timer while held.
''' </summary>
Public Class MyPot
    Inherits Control

    Private bytLevel As Byte = 0 ' 0 to 100
    Private bytIndex As Byte
    Private colHandleColor As Drawing.Color
    Private colTextColor As Drawing.Color
    Private bytTick As Byte
    Private TimerPot As New Timer
    Private yLoc As Short


    Public Sub New()
        Width = 28
        Height = 160
        BackColor = Color.LightGray
        colHandleColor = Color.Gray
        colTextColor = Color.Black

        TimerPot.Interval = 200
        AddHandler TimerPot.Tick, AddressOf TimerPot_Tick
    End Sub
    Public WriteOnly Property Height() As Integer
        Set(ByVal Value As Integer)
            MyBase.Height = Value
            ' With the default height of 160 this is 10 - 0.5 = 9.5, which the Byte conversion
            ' rounds to even, giving 10 pixels per 10%. Heights below 60 give a negative value,
            ' and the conversion throws.
            bytTick = ((Value - 60) / 10) - 0.5
        End Set
    End Property
    Public Property Level() As Byte
        Get
            Level = bytLevel
        End Get
        Set(ByVal Value As Byte)
            ' Values over 100 are ignored, and an unchanged value skips the repaint.
            If Value >= 0 And Value <= 100 Then
                If bytLevel = Value Then Exit Property
                bytLevel = Value
                Invalidate()
            End If
        End Set
    End Property
    Public Property Index() As Byte
        Get
            Index = bytIndex
        End Get
        Set(ByVal Value As Byte)
            bytIndex = Value
        End Set
    End Property
    Public Property HandleColor() As Drawing.Color
        Get
            HandleColor = colHandleColor
        End Get
        Set(ByVal Value As Drawing.Color)
            If Value.Equals(colHandleColor) Then Exit Property
            colHandleColor = Value
            Invalidate()
        End Set
    End Property
    Public Property TextColor() As Drawing.Color
        Get
            TextColor = colTextColor
        End Get
        Set(ByVal Value As Drawing.Color)
            colTextColor = Value
            Invalidate()
        End Set
    End Property
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        ' Added double buffering to eliminate flicker
        Dim bm As New Bitmap(Width, MyBase.Height)
        Dim g As Graphics = Graphics.FromImage(bm)

        'Erase the backgound
        g.FillRectangle(New SolidBrush(BackColor), 0, 0, ClientSize.Width, ClientSize.Height)

        'Draw the handle
        g.FillRectangle(New SolidBrush(Color.White), 8, 25, 4, 10 + (10 * bytTick))

        Dim i As Byte
        'Draw the Arrows
        For i = 0 To 10
            ' Eleven short ticks mark each 10%, and the next loop adds three long ticks at 100%,
            ' 50% and 0%.
            g.DrawLine(New Pen(ForeColor), 14, 30 + (i * bytTick), 20, 30 + (i * bytTick))
        Next
        For i = 0 To 2
            g.DrawLine(New Pen(ForeColor), 21, 30 + i * 5 * bytTick, 24, 30 + i * 5 * bytTick)
        Next
        ' Up arrow above the top of the track; the following pair draws the down arrow below its
        ' bottom.
        g.DrawLine(New Pen(ForeColor), 6, 22, 10, 16)
        g.DrawLine(New Pen(ForeColor), 10, 16, 14, 22)

        g.DrawLine(New Pen(ForeColor), 6, 38 + (10 * bytTick), 10, 44 + (10 * bytTick))
        g.DrawLine(New Pen(ForeColor), 10, 44 + (10 * bytTick), 14, 38 + (10 * bytTick))

        'Draw the handle
        Dim offset As Integer = (10 * bytTick) - (bytLevel * (bytTick / 10))
        g.FillRectangle(New SolidBrush(colHandleColor), 3, offset + 15, 14, 30)
        For i = 1 To 5
            g.DrawLine(New Pen(Color.Black), 3, offset + 15 + (5 * i), 16, offset + 15 + (5 * i))
        Next
        g.DrawLine(New Pen(Color.White), 3, offset + 30, 16, offset + 30)

        'Draw the Level as a percentage
        Dim p As SizeF = e.Graphics.MeasureString(Level.ToString + "%", Font)
        g.DrawString(CStr(Level) + "%", Font, New SolidBrush(ForeColor), (ClientSize.Width - p.Width) / 2, 45 + (10 * bytTick))

        'Draw the Text
        If Text.Length Then

            Dim fntTiny As New Font("system", 7, FontStyle.Regular)
            g.DrawString(Text, fntTiny, New SolidBrush(colTextColor), 8, 3)
            fntTiny.Dispose()

        End If

        'copy the image back from the backbuffer
        e.Graphics.DrawImage(bm, 0, 0)

        bm.Dispose()
        g.Dispose()
        MyBase.OnPaint(e)
    End Sub
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)
    End Sub

    Protected Overrides Sub OnMouseMove(ByVal e As System.Windows.Forms.MouseEventArgs)

        If e.Button = MouseButtons.Left Then
            ' Dragging is ignored while auto-repeat runs, so pointer movement doesn't override a
            ' held arrow press.
            If Not TimerPot.Enabled Then

                If e.Y < 30 Then
                    ' Can not go above 100%
                    Level = 100
                ElseIf e.Y > (bytTick * 10) + 30 Then
                    'Can not go below 0%
                    Level = 0
                Else
                    ' With bytTick 10, y=80 gives (130 - 80) * 10 / 10 = 50, y=30 gives 100 and
                    ' y=130 gives 0.
                    Level = ((((bytTick * 10) + 30) - e.Y) * 10) / bytTick
                    TimerPot.Enabled = False
                End If

            End If
        End If
        MyBase.OnMouseMove(e)
    End Sub
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)

        If e.Button = MouseButtons.Left Then

            ' Stored so each timer tick knows which direction to keep stepping.
            yLoc = e.Y

            If e.Y <= 30 Then
                ' Can not go above 100%
                If Level < 100 Then
                    Level = Level + 1
                    ' The first repeat comes after 200 ms, and the tick handler then shortens the
                    ' interval to 25 ms.
                    TimerPot.Interval = 200
                    TimerPot.Enabled = True
                End If
            ElseIf e.Y <= (bytTick * 10) + 30 Then

                Level = ((((bytTick * 10) + 30) - e.Y) * 10) / bytTick
            Else
                If Level > 0 Then
                    Level = Level - 1
                    TimerPot.Interval = 200
                    TimerPot.Enabled = True
                End If
            End If
            Invalidate()
        End If
        MyBase.OnMouseDown(e)

    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        TimerPot.Enabled = False
        MyBase.OnMouseUp(e)
    End Sub

    Private Sub TimerPot_Tick(ByVal sender As Object, ByVal e As System.EventArgs)
        ' Only presses above or below the track enable the timer, and each tick moves one step
        ' until the level reaches 100 or 0.
        If yLoc <= 30 Then
            ' Can not go above 100%
            If Level < 100 Then
                Level = Level + 1
            End If
        ElseIf yLoc > (bytTick * 10) + 30 Then
            'Can not go below 0%
            If Level > 0 Then
                Level = Level - 1
            End If
        End If
        TimerPot.Interval = 25
        Invalidate()
    End Sub

End Class
