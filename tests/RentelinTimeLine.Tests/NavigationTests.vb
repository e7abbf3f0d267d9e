''' <summary>
''' Moving in time and over tracks, the rubber band, and what is painted over the views.
''' </summary>
Public Class NavigationTests

    ''' <summary>
    ''' Holds the modifier key through xdotool on the real display and sends Times wheel events at
    ''' (X, 10), because a MouseEventArgs carries no modifier keys and the control must read them
    ''' from the keyboard state.
    ''' </summary>
    Private Sub Wheel(h As Host, Key As String, c As Control, X As Integer, Delta As Integer, Optional Times As Integer = 1)
        h.WithKey(Key, Sub()
                           For i As Integer = 1 To Times
                               h.Mouse(c, "OnMouseWheel", X, 10, Delta)
                           Next
                       End Sub)
    End Sub

    <Fact>
    Public Sub JumpsScrollAndZoomInTime()
        Using h As New Host
            Dim tl = h.TL
            tl.JumpToEnd()
            Assert.Equal(300.0, tl.SongPosition)
            ' The end lands at three quarters of the 60-second view width, so LeftTime is 300 - 45
            ' = 255.
            Assert.Equal(300 - 60 * 0.75, tl.LeftTime)
            tl.JumpToStart()
            Assert.Equal(0.0, tl.SongPosition)
            Assert.Equal(0.0, tl.LeftTime)
            tl.LeftLocator = 100
            tl.JumpToLeftLocator()
            Assert.Equal(100.0, tl.SongPosition)
            Assert.Equal(100.0, tl.LeftTime)
            ' The assertion shows that a jump to 110, already inside the view from 100 to 160,
            ' leaves LeftTime at 100.
            tl.LeftLocator = 110
            tl.JumpToLeftLocator()
            Assert.Equal(100.0, tl.LeftTime)
            ' The horizontal scroll bar and Ctrl+wheel.
            tl.HScrollBar1.Value = 200
            ' Setting Value raises no Scroll event, so OnScroll is invoked by reflection to make
            ' the control read the bar.
            h.Fire(tl.HScrollBar1, "OnScroll", New ScrollEventArgs(ScrollEventType.ThumbPosition, 200))
            Assert.Equal(tl.PixelToTime(200), tl.LeftTime, 6)
            Wheel(h, "ctrl", tl.pBlock, 10, -120)
            ' One Ctrl notch down moves the view right by the pixel width of 1.5 seconds from
            ' where the bar left it.
            Assert.Equal(tl.PixelToTime(200 + tl.TimeToPixel(1.5)), tl.LeftTime, 6)
            ' Alt+wheel zooms in around the time under the pointer.
            Dim Before As Double = tl.LeftTime + tl.PixelToTime(tl.WidthBlockPixel \ 2)
            ' One Alt notch up at the middle of the block view narrows the 60-second width to 54
            ' (a factor 0.9), while the time under the pointer stays within 0.1 seconds.
            Wheel(h, "alt", tl.pBlock, tl.WidthBlockPixel \ 2, 120)
            Assert.Equal(54.0, tl.WidthTime, 6)
            Assert.Equal(Before, tl.LeftTime + tl.PixelToTime(tl.WidthBlockPixel \ 2), 1)
            ' Sixty notches in stop at a width of 1 second, and 200 notches out stop at 86400
            ' seconds, so both ends are clamped.
            Wheel(h, "alt", tl.pBlock, 0, 120, 60)
            Assert.Equal(1.0, tl.WidthTime)
            Wheel(h, "alt", tl.pBlock, 0, -120, 200)
            Assert.Equal(86400.0, tl.WidthTime)
        End Using
    End Sub

    <Fact>
    Public Sub WheelScrollsAndZoomsTracks()
        Using h As New Host
            ' Five rows of 100 px exceed the view height, which gives the vertical bar a range to
            ' scroll.
            h.TallTracks()
            Dim Bar = h.TL.VScrollBar1
            Assert.True(Bar.Maximum > 10)
            h.Mouse(h.TL.pTrack, "OnMouseWheel", 10, 10, -120)
            ' One notch down over the track view moves the bar by 10.
            Assert.Equal(10, Bar.Value)
            For i As Integer = 1 To 100
                h.Mouse(h.TL.pBlock, "OnMouseWheel", 10, 10, -120)
            Next
            ' A hundred notches would overshoot, so the value is clamped at Maximum, and on the
            ' way back at 0.
            Assert.Equal(Bar.Maximum, Bar.Value)
            For i As Integer = 1 To 100
                h.Mouse(h.TL.pBlock, "OnMouseWheel", 10, 10, 120)
            Next
            Assert.Equal(0, Bar.Value)
            Wheel(h, "shift", h.TL.pBlock, 10, -120, 40)
            ' Forty Shift notches down stop the track zoom at 4, and forty up at 0.6, so both are
            ' clamped.
            Assert.Equal(4.0F, Core.TrackZoomFactor)
            ' A zoomed row scrolled partly above the top still shows its blocks.
            h.A.AddBlock(New TestBlock With {.StartTime = 1, .LengthTime = 10})
            ' At a bar value of 200 the zoomed track A is partly above the top, yet the block from
            ' 1 to 11 s must still be painted at 5 s, 50 px down.
            Bar.Value = 200
            Assert.Equal(CType(h.A.brush_blk_bg, SolidBrush).Color.ToArgb, Pixel(h, h.TL.pBlock, h.TL.TimeToPixel(5), 50).ToArgb)
            Wheel(h, "shift", h.TL.pBlock, 10, 120, 40)
            Assert.Equal(0.6F, Core.TrackZoomFactor)
        End Using
    End Sub

    <Fact>
    Public Sub RubberBandSelectsBlocksWithAnEdgeInTheFrame()
        Using h As New Host
            Dim StartIn As New TestBlock With {.StartTime = 10, .LengthTime = 30}
            Dim EndIn As New TestBlock With {.StartTime = 0, .LengthTime = 8}
            Dim Across As New TestBlock With {.StartTime = 2, .LengthTime = 40}
            Dim Outside As New TestBlock With {.StartTime = 30, .LengthTime = 5}
            For Each b In {StartIn, EndIn, Across, Outside}
                h.B.AddBlock(b)
            Next
            h.PaintAll()
            ' Row(3) is B, after A, A1 and A2, and the frame spans 5 to 20 s: StartIn starts at 10
            ' and EndIn ends at 8 inside it, Across (2 to 42) has no edge in it, and Outside (30
            ' to 35) lies beyond it.
            h.TL.SelectionFrame_SetPoint1(New Point(h.TL.TimeToPixel(5), Host.Row(3) - 4))
            h.TL.SelectionFrame_SetPoint2(New Point(h.TL.TimeToPixel(20), Host.Row(3) + 4))
            h.TL.SelectFromRect()
            Assert.Equal({StartIn, EndIn}, h.TL.GetSelectedBlocks().ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub RubberBandAnchorStaysWhileTheViewScrolls()
        Using h As New Host
            h.TallTracks()
            ' The first point is taken at a scroll of 20, so its y of 150 sits 170 px into the
            ' content.
            h.TL.VScrollBar1.Value = 20
            h.TL.SelectionFrame_SetPoint1(New Point(100, 150))
            h.TL.VScrollBar1.Value = 50
            h.TL.LeftTime = 10
            h.TL.SelectionFrame_SetPoint2(New Point(300, 200))
            ' The frame is read from the private field by reflection.
            Dim Frame = CType(GetType(TimeLineControl).GetField("_SelectionFrame", BindingFlags.Instance Or BindingFlags.NonPublic).GetValue(h.TL), Rectangle)
            ' After scrolling to 50, that content point shows at 170 - 50 = 120, and the left edge
            ' moves left by the pixel width of the 10 s the view moved.
            Assert.Equal(120, Frame.Top)
            Assert.Equal(200, Frame.Bottom)
            Assert.Equal(100 - h.TL.TimeToPixel(10), Frame.Left)
        End Using
    End Sub

    ''' <summary>
    ''' Refreshes every view, paints c into a bitmap, reads one pixel, and disposes the bitmap
    ''' afterwards.
    ''' </summary>
    Private Function Pixel(h As Host, c As Control, X As Integer, Y As Integer) As Color
        h.TL.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.All)
        Using bmp = h.Paint(c)
            Return bmp.GetPixel(X, Y)
        End Using
    End Function

    <Fact>
    Public Sub BeatLinesAndTheCursorLineArePainted()
        Using h As New Host
            Dim BeatColor = Color.FromArgb(0, 66, 80)
            Dim y As Integer = h.TL.pBlock.Height - 5
            h.Seq.BeatLine_StartTimeOffset = 1
            ' With the offset of 1 s the beat colour is absent while beat lines are hidden; once
            ' they are shown it appears at 2 s but not at 2.5 s, and a tempo of 0 removes it.
            Assert.NotEqual(BeatColor.ToArgb, Pixel(h, h.TL.pBlock, h.TL.TimeToPixel(2), y).ToArgb)
            h.Seq.BeatLine_Visible = True
            Assert.Equal(BeatColor.ToArgb, Pixel(h, h.TL.pBlock, h.TL.TimeToPixel(2), y).ToArgb)
            Assert.NotEqual(BeatColor.ToArgb, Pixel(h, h.TL.pBlock, h.TL.TimeToPixel(2.5), y).ToArgb)
            h.Seq.BeatLine_BeatsPerMinute = 0
            Assert.NotEqual(BeatColor.ToArgb, Pixel(h, h.TL.pBlock, h.TL.TimeToPixel(2), y).ToArgb)
            ' The cursor line on the ruler follows the pointer over the ruler and the block view.
            h.Mouse(h.TL.pRuler, "OnMouseMove", 100, 5)
            ' The cursor line on the ruler follows the pointer from 100 on the ruler to 150 over
            ' the block view, and the old column is cleared.
            Assert.Equal(SystemColors.ControlLight.ToArgb, Pixel(h, h.TL.pRuler, 100, 2).ToArgb)
            h.Mouse(h.TL.pBlock, "OnMouseMove", 150, 5)
            Assert.Equal(SystemColors.ControlLight.ToArgb, Pixel(h, h.TL.pRuler, 150, 2).ToArgb)
            Assert.NotEqual(SystemColors.ControlLight.ToArgb, Pixel(h, h.TL.pRuler, 100, 2).ToArgb)
        End Using
    End Sub
End Class
