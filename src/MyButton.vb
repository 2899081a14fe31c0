''' <summary>
''' Custom-drawn button that shows an ImageList image chosen by its pressed state and draws its
''' caption centred over it. Mouse down sets bit 0 of the image index and a one-pixel text drop, and
''' mouse up clears both. Down reads and writes the same bit, and each change invalidates the
''' control. OnPaint builds the image and text in an off-screen bitmap and copies it to the screen
''' in one call, while background painting is suppressed. TextOffset shifts the caption sideways.
''' </summary>
Public Class MyButton
    Inherits Control
    Private imlImageList As ImageList                        'Sets a image list
    Private intIndex As Integer
    ''' <summary>
    ''' Bit 0 is the pressed flag, so with no other bits set, ImageList entry 0 shows the released
    ''' look and entry 1 the pressed look.
    ''' </summary>
    Private bytImageIndex As Byte = 0                      'Sets the image currently being shown
                                                         ' Looks in 0 = Disabled (Not used)
    'Sets if the object is down
    Private intTextOffset As Integer                         'Offset display of the text
    ''' <summary>
    ''' Added to the caption's vertical position, so the text drops one pixel while the mouse is
    ''' held.
    ''' </summary>
    Private bytDown As Byte = 0
    Public Enum state As Byte
        UpOff = 0
        DownOff = 1
    End Enum
    Public Property ImageList() As ImageList

        Get
            ImageList = imlImageList
        End Get
        Set(ByVal Value As ImageList)
            imlImageList = Value
            Me.Invalidate()
        End Set
    End Property
    Public Property Index() As Integer
        Get
            Index = intIndex
        End Get
        Set(ByVal Value As Integer)
            intIndex = Value
        End Set
    End Property
    Public Property Down() As Boolean
        Get
            Down = (bytImageIndex And 1)
        End Get
        Set(ByVal Value As Boolean)
            ' True is -1 in VB, so -Value And 1 gives 1 for True and 0 for False; only bit 0
            ' changes and the other bits are kept.
            bytImageIndex = (bytImageIndex And &HFE) Or (-Value And 1)
            Me.Invalidate()
        End Set
    End Property
    Public Property TextOffset() As Integer
        Get
            TextOffset = intTextOffset
        End Get
        Set(ByVal Value As Integer)
            intTextOffset = Value
        End Set

    End Property
    Protected Overrides Sub OnMouseDown(ByVal e As System.Windows.Forms.MouseEventArgs)
        'Set the button down

        bytImageIndex = (bytImageIndex Or 1)
        bytDown = 1
        MyBase.OnMouseDown(e)
        Invalidate()
    End Sub
    Protected Overrides Sub OnMouseUp(ByVal e As System.Windows.Forms.MouseEventArgs)
        ' Masking with 2 clears bit 0, which returns to the released image while keeping bit 1.
        bytImageIndex = (bytImageIndex And 2)
        MyBase.OnMouseUp(e)
        bytDown = 0
        Me.Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)

        Dim bm As New System.Drawing.Bitmap(Me.Width, Me.Height)
        Dim g As System.Drawing.Graphics = System.Drawing.Graphics.FromImage(bm)
        Dim brText As New SolidBrush(ForeColor)

        ' No ImageList, or an index past the last image, draws no image instead of throwing.
        If imlImageList IsNot Nothing AndAlso imlImageList.Images.Count > bytImageIndex Then
            ' The ImageList hands out a new copy of the image on each call.
            Using img As Image = imlImageList.Images(bytImageIndex)
                g.DrawImage(img, 0, 0)
            End Using
        End If
        If Text.Length > 0 Then
            ' Only the first | splits the text: "A|B|C" gives the lines "A" and "B|C".
            If Text.IndexOf("|") = -1 Then
                Dim p As SizeF = g.MeasureString(Text, Font)
                g.DrawString(Text, Font, brText, (ClientSize.Width - p.Width) / 2 + intTextOffset, (ClientSize.Height - p.Height) / 2 + bytDown)
            Else
                Dim TextLine1, TextLine2 As String
                TextLine1 = Text.Substring(0, Text.IndexOf("|"))
                Dim p As SizeF = g.MeasureString(TextLine1, Font)
                ' Line one starts a fifth of the way down the free height and line two four fifths
                ' of the way down; with a height of 40 and text 14 high, the tops are 5.2 and
                ' 20.8.
                g.DrawString(TextLine1, Font, brText, (ClientSize.Width - p.Width) / 2 + intTextOffset, (ClientSize.Height - p.Height) / 5 + bytDown)

                TextLine2 = Text.Substring(Text.IndexOf("|") + 1)
                p = g.MeasureString(TextLine2, Font)
                g.DrawString(TextLine2, Font, brText, (ClientSize.Width - p.Width) / 2 + intTextOffset, 4 * (ClientSize.Height - p.Height) / 5 + bytDown)
            End If
        End If

        e.Graphics.DrawImage(bm, 0, 0)

        ' The per-paint bitmap, graphics and brush are released every time.
        brText.Dispose()
        bm.Dispose()
        g.Dispose()
        MyBase.OnPaint(e)
    End Sub

    ''' <summary>
    ''' Left empty so the background is not erased before OnPaint copies its bitmap over the
    ''' control.
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(ByVal e As System.Windows.Forms.PaintEventArgs)


    End Sub
End Class
