''' <summary>
''' Showing the sequence, the track buttons, expanding and moving tracks, and the drag events.
''' </summary>
Public Class ViewTests

    <Fact>
    Public Sub ShowsTracksAtTheirRowsAndHidesChildrenOfACollapsedContainer()
        Using h As New Host
            Dim Order = {h.A, h.A1, h.A2, h.B, h.C}
            ' Row(i) is the middle of the i-th visible row, in the order A, A1, A2, B, C.
            For i As Integer = 0 To 4
                Assert.Same(Order(i), h.TL.GetTrackAtPoint(New Point(100, Host.Row(i))))
            Next
            ' A child track is indented 15 px.
            Assert.Equal(15, h.A1.DrawingRectangle.X)
            h.A.Expandet = False
            h.PaintAll()
            Assert.DoesNotContain(h.A1, h.TL.GetAllVisibleTracks())
            ' With A collapsed, its children leave the visible list and B moves up to row 1.
            Assert.Same(h.B, h.TL.GetTrackAtPoint(New Point(100, Host.Row(1))))
        End Using
    End Sub

    Private Sub ClickButton(h As Host, Track As TBaseTrack, Index As Integer)
        ' Clicks 8 px into the button and 12 px below the track's top, the middle of a 24 px row,
        ' then repaints so that the button rectangles are laid out again.
        h.Click(h.TL.pTrack, Track.TrackButtons(Index).LeftPosition + 8, Track.DrawingRectangle.Top + 12)
        h.PaintAll()
    End Sub

    <Fact>
    Public Sub MuteSoloAndLockButtonsFlipTheirTrackFlags()
        Using h As New Host
            ClickButton(h, h.A, 0)
            Assert.True(h.A.Muted)
            ' Button 0 mutes; muting the container mutes its child through TrackIsMuted, while B
            ' is unaffected.
            Assert.True(h.A1.TrackIsMuted())
            Assert.False(h.B.TrackIsMuted())
            ClickButton(h, h.B, 1)
            Assert.True(h.B.Solo)
            Assert.True(h.Seq.TrackIsSolo)
            Assert.False(h.B.TrackIsMuted())
            ' Button 1 makes B solo, which mutes every track that is not solo, here C.
            Assert.True(h.C.TrackIsMuted())
            ClickButton(h, h.A1, 2)
            Assert.True(h.A1.Locked)
            ' Button 2 locks A1, and its parent reports ChildLocked.
            Assert.True(h.A.ChildLocked)
        End Using
        ' Init applies a solo set before it, also to a track that has not been painted yet.
        Using h As New Host
            ' D is added after the Host constructor has painted, so Init must apply the earlier
            ' solo of A1 to a track that has never been drawn, muting D and greying its block
            ' brush.
            Dim D As New TestTrack(h.Seq, "D")
            h.Seq.TracksInHirachy.Add(D)
            h.A1.Solo = True
            h.TL.Init(h.Seq)
            Assert.True(D.TrackIsMuted())
            Dim Grey = Globals.GDIHelper.GDITools.WhiteScaleColor(SystemColors.ControlLightLight, 0.6, 255)
            Assert.Equal(Grey, CType(D.brush_blk_bg, SolidBrush).Color)
            Assert.True(h.A.ChildSolo)
        End Using
    End Sub

    <Fact>
    Public Sub TrackButtonRules()
        Using h As New Host
            ' A child's mute is ignored under a muted parent.
            ClickButton(h, h.A, 0)
            ClickButton(h, h.A1, 0)
            ' The mute click on A1 under the muted A leaves A1.Muted false.
            Assert.False(h.A1.Muted)
            ' While a track is solo, mute is disabled.
            ClickButton(h, h.B, 1)
            ClickButton(h, h.C, 0)
            ' With B solo, a mute click on C is ignored.
            Assert.False(h.C.Muted)
            ' A press on one button and a release on another is no click.
            h.Mouse(h.TL.pTrack, "OnMouseDown", h.C.TrackButtons(1).LeftPosition + 8, Host.Row(4))
            h.Mouse(h.TL.pTrack, "OnMouseUp", h.C.TrackButtons(2).LeftPosition + 8, Host.Row(4))
            ' Down on the solo button and up on the lock button changes neither flag.
            Assert.False(h.C.Solo)
            Assert.False(h.C.Locked)
            ' An extra check button flips itself and is drawn with its own state.
            Dim Extra As New TTrackButton(h.C) With {.CheckButton = True}
            Dim Clicks As Integer = 0
            AddHandler Extra.Click, Sub(s) Clicks += 1
            h.C.TrackButtons.Add(Extra)
            h.PaintAll()
            ' The extra button is index 3, after mute, solo and lock; one click raises Click once
            ' and checks it.
            ClickButton(h, h.C, 3)
            Assert.Equal(1, Clicks)
            Assert.True(Extra.Checked)
        End Using
    End Sub

    <Fact>
    Public Sub TheToggleSquareExpandsAndCollapsesAContainer()
        Using h As New Host
            ' The toggle rectangle is captured once, and the second click reuses it, since A stays
            ' in row 0.
            Dim Toggle = h.A.rc_ExpandCollaps
            h.Click(h.TL.pTrack, Toggle.X + 6, Toggle.Y + 6)
            Assert.False(h.A.Expandet)
            h.PaintAll()
            h.Click(h.TL.pTrack, Toggle.X + 6, Toggle.Y + 6)
            Assert.True(h.A.Expandet)
            ' A track without children keeps its state.
            h.Click(h.TL.pTrack, h.B.rc_ExpandCollaps.X + 6, h.B.rc_ExpandCollaps.Y + 6)
            ' B has no children, so its toggle square does nothing.
            Assert.True(h.B.Expandet)
        End Using
    End Sub

    Private Cancel As Boolean = False
    Private Sub OnBeforeTrackDrop(Track As TBaseTrack, Destination As TBaseTrack, ByRef Cancel As Boolean)
        ' Copies the test's Cancel flag into the ByRef parameter, so setting the field makes the
        ' control refuse the drop.
        Cancel = Me.Cancel
    End Sub

    ''' <summary>
    ''' Drags Track, as a press on its grip does, over the track view at Y and drops it there.
    ''' </summary>
    Private Function DragTrack(h As Host, Track As TBaseTrack, Y As Integer) As DragDropEffects
        ' Sets the private TrackToDrop field directly, in place of the press on the grip, and
        ' passes screen coordinates as a real drag would.
        GetType(TimeLineControl).GetField("TrackToDrop", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(h.TL, Track)
        Dim p As Point = h.TL.pTrack.PointToScreen(New Point(100, Y))
        Dim e As New DragEventArgs(New DataObject(Track), 0, p.X, p.Y, DragDropEffects.Move Or DragDropEffects.Scroll, DragDropEffects.None)
        h.Fire(h.TL.pTrack, "OnDragOver", e)
        ' The drop is fired only when DragOver accepted the drag, just as WinForms does.
        If e.Effect <> DragDropEffects.None Then h.Fire(h.TL.pTrack, "OnDragDrop", e)
        h.PaintAll()
        Return e.Effect
    End Function

    <Fact>
    Public Sub TracksMoveByDragAndDrop()
        Using h As New Host
            AddHandler h.TL.BeforeTrackDrop, AddressOf OnBeforeTrackDrop
            ' Into a container.
            Assert.Equal(DragDropEffects.Move, DragTrack(h, h.C, Host.Row(0)))
            Assert.Same(h.A, h.C.ParentTrack)
            Assert.Same(h.C, h.A.ChildTracks.Last)
            ' Before a root-level track.
            Assert.Equal(DragDropEffects.Scroll, DragTrack(h, h.A1, h.B.DrawingRectangle.Top + 2))
            Assert.Equal({h.A, h.A1, h.B}, h.Seq.TracksInHirachy.ToArray)
            Assert.Null(h.A1.ParentTrack)
            Assert.Equal(Guid.Empty, h.A1.ParentTrackGUID)
            ' After a child track.
            DragTrack(h, h.B, h.A2.DrawingRectangle.Bottom - 2)
            Assert.Equal({h.A2, h.B, h.C}, h.A.ChildTracks.ToArray)
            Assert.Equal(h.A.GUID, h.B.ParentTrackGUID)
            ' Refused over its own descendant, also a plain one.
            Assert.Equal(DragDropEffects.None, DragTrack(h, h.A, h.A2.DrawingRectangle.Top + 2))
            Assert.Equal({h.A, h.A1}, h.Seq.TracksInHirachy.ToArray)
            ' Cancelled by the program.
            Cancel = True
            ' With Cancel set, the drop over A is refused and A1 stays at the root.
            DragTrack(h, h.A1, Host.Row(0))
            Assert.Null(h.A1.ParentTrack)
            Assert.Equal({h.A, h.A1}, h.Seq.TracksInHirachy.ToArray)
        End Using
    End Sub

    <Fact>
    Public Sub DragsOverRulerAndBlockViewReachTheProgramInClientCoordinates()
        Using h As New Host
            Dim Seen As Point
            Dim Handler = Sub(s As Object, e As DragEventArgs)
                              Seen = New Point(e.X, e.Y)
                              e.Effect = DragDropEffects.Copy
                          End Sub
            AddHandler h.TL.OnRuler_DragOver, Handler
            AddHandler h.TL.OnBlockView_DragEnter, Handler
            ' Each pair fires one drag event on the ruler or the block view at a screen point; the
            ' handler must see the client point (40, 10), and the effect it sets must come back in
            ' e.
            For Each Pair In {Tuple.Create(CType(h.TL.pRuler, Control), "OnDragOver"), Tuple.Create(CType(h.TL.pBlock, Control), "OnDragEnter")}
                Dim p As Point = Pair.Item1.PointToScreen(New Point(40, 10))
                Dim e As New DragEventArgs(Nothing, 0, p.X, p.Y, DragDropEffects.All, DragDropEffects.None)
                h.Fire(Pair.Item1, Pair.Item2, e)
                Assert.Equal(New Point(40, 10), Seen)
                Assert.Equal(DragDropEffects.Copy, e.Effect)
            Next
        End Using
    End Sub
End Class
