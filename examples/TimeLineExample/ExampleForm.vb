''' <summary>
''' A program's part: it holds the timeline beside a property grid of the sequence, reads and
''' writes the sequence as XML, and drives the control with the mouse and keys.
''' </summary>
Public Class ExampleForm
    Inherits Form

    Private WithEvents TimeLine As New TimeLineControl With {.Dock = DockStyle.Fill}
    Private WithEvents Grid As New PropertyGrid With {.Dock = DockStyle.Right, .Width = 260}
    Private Sequence As ExampleSequence
    Private FileName As String = "sequence.xml"
    ''' <summary>
    ''' Time in seconds under the pointer when a block was pressed; BlockMove measures the drag from
    ''' here.
    ''' </summary>
    Private DragStartTime As Double
    ''' <summary>
    ''' Only one of the two gestures starts on a press, and BlockUp clears both flags on every
    ''' release.
    ''' </summary>
    Private MovingBlocks As Boolean = False
    Private Framing As Boolean = False

    Public Sub New()
        Text = "Timeline example"
        Size = New Size(1200, 700)
        KeyPreview = True
        ' Docking is laid out from the end of the Controls collection, so the grid, added last,
        ' takes its 260 pixels on the right and the timeline fills what is left.
        Controls.Add(TimeLine)
        Controls.Add(Grid)
        Dim Args = Environment.GetCommandLineArgs()
        ' Index 0 holds the program's own path. A name given for a file that does not exist yet is
        ' still kept, so Ctrl+S later writes the built sample there.
        If Args.Length > 1 Then FileName = Args(1)
        If Args.Length > 1 AndAlso File.Exists(FileName) Then LoadSequence() Else BuildSample()
        ' Runs after either branch, because both LoadSequence and BuildSample replace Sequence.
        TimeLine.Init(Sequence)
        Grid.SelectedObject = Sequence
    End Sub

    ''' <summary>
    ''' Builds three top-level tracks, shown in the order OnTop, Container, Plain. Each of the
    ''' container's two children gets an 8 s block at 5·i s: 5 s for i = 1 and 10 s for i = 2.
    ''' </summary>
    Private Sub BuildSample()
        Sequence = New ExampleSequence With {.Name = "Sample", .SequenceLenght = 120}
        Dim Container = New ExampleTrack(Sequence) With {.Name = "Container", .IsContainer = True}
        Dim Plain = New ExampleTrack(Sequence) With {.Name = "Plain track", .TrackColor = Color.Olive}
        Dim OnTop = New ExampleTrack(Sequence) With {.Name = "Locked on top", .LockOnTop = True, .TrackColor = Color.SteelBlue}
        ' Top-level tracks go straight into TracksInHirachy; child tracks go in only through their
        ' container's AddTrack.
        Sequence.TracksInHirachy.AddRange({OnTop, Container, Plain})
        For i As Integer = 1 To 2
            Dim Child = New ExampleTrack(Sequence) With {.Name = "Child " & i, .TrackColor = Color.IndianRed}
            Container.AddTrack(Child)
            Child.AddBlock(New ExampleBlock With {.StartTime = 5 * i, .LengthTime = 8})
        Next
        Container.AddBlock(New ExampleBlock With {.StartTime = 2, .LengthTime = 30})
        Plain.AddBlock(New ExampleBlock With {.StartTime = 12, .LengthTime = 10})
        Plain.AddBlock(New ExampleBlock With {.StartTime = 30, .LengthTime = 0})
        OnTop.AddBlock(New ExampleBlock With {.StartTime = 40, .LengthTime = 20})
        Sequence.AllMarker.Add(New TBaseSequenceMarker With {.Text = "Intro", .MarkerTime = 10})
        Sequence.AllMarker.Add(New TBaseSequenceMarker With {.Text = "Chorus", .MarkerTime = 50})
        TimeLine.LeftLocator = 20
        TimeLine.RightLocator = 40
    End Sub

    ''' <summary>
    ''' Tracks are stored flat, parents first; the tree is rebuilt from ParentTrackGUID.
    ''' </summary>
    Private Sub LoadSequence()
        ' The constructor calls this only after File.Exists, but a file that is not well-formed
        ' XML still makes Load throw.
        Dim Doc As New XmlDocument
        Doc.Load(FileName)
        Sequence = New ExampleSequence
        Sequence.FromXML(Doc.DocumentElement)
        For Each n As XmlNode In Doc.DocumentElement.SelectNodes("Track")
            Dim Track As New ExampleTrack(Sequence)
            Track.FromXML(n)
            For Each b As XmlNode In n.SelectNodes("Block")
                Dim Block As New ExampleBlock
                Block.FromXML(b)
                Track.AddBlock(Block)
            Next
            ' The parent is looked up in the tree built so far. A track whose ParentTrackGUID
            ' matches no track found there is put at the top level, so the file must list parents
            ' before their children, as SaveSequence writes them.
            Dim Parent = Sequence.FindTrackByGUID(Track.ParentTrackGUID)
            If Parent Is Nothing Then Sequence.TracksInHirachy.Add(Track) Else Parent.AddTrack(Track)
        Next
        For Each n As XmlNode In Doc.DocumentElement.SelectNodes("Marker")
            Dim Marker As New TBaseSequenceMarker
            Marker.FromXML(n)
            Sequence.AllMarker.Add(Marker)
        Next
    End Sub

    ''' <summary>
    ''' Writes a flat layout: a Sequence root carrying the sequence's attributes, one Track element
    ''' per track with its Block elements inside, then the Marker elements. These are the paths that
    ''' LoadSequence selects, and the file is overwritten.
    ''' </summary>
    Private Sub SaveSequence()
        Dim Doc As New XmlDocument
        Doc.AppendChild(Doc.CreateElement("Sequence"))
        Sequence.ToXML(Doc.DocumentElement)
        For Each Track In Sequence.GetAllTracks()
            Dim n = Doc.DocumentElement.AppendChild(Doc.CreateElement("Track"))
            Track.ToXML(n)
            For Each Block In Track.Blocks()
                Block.ToXML(n.AppendChild(Doc.CreateElement("Block")))
            Next
        Next
        For Each Marker In Sequence.AllMarker
            Marker.ToXML(Doc.DocumentElement.AppendChild(Doc.CreateElement("Marker")))
        Next
        Doc.Save(FileName)
    End Sub

    ''' <summary>
    ''' A grid edit can change values the control took in Init, such as the length, so the control
    ''' is set up again before the full redraw.
    ''' </summary>
    Private Sub Grid_PropertyValueChanged(s As Object, e As PropertyValueChangedEventArgs) Handles Grid.PropertyValueChanged
        TimeLine.Init(Sequence)
        TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.All)
    End Sub

    Private Sub Form_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
        ' In VB "=" binds tighter than And, so this reads as Control And (KeyCode = S). Because of
        ' KeyPreview, Ctrl+S saves wherever the focus is.
        If e.Control And e.KeyCode = Keys.S Then SaveSequence() : Exit Sub
        ' The other keys act only while the timeline has the focus, so Delete typed in the grid
        ' does not remove blocks.
        If Not TimeLine.ContainsFocus Then Exit Sub
        Select Case e.KeyCode
            Case Keys.Delete : TimeLine.DeleteSelectedBlocks()
            Case Keys.Home : TimeLine.JumpToStart()
            Case Keys.End : TimeLine.JumpToEnd()
            Case Keys.L : TimeLine.JumpToLeftLocator()
            ' Any other key returns before the scroll bar and the redraw below.
            Case Else : Exit Sub
        End Select
        ' The jumps move the view only; the scroll bar is put where the view now starts.
        TimeLine.SetHScrollBar(TimeLine.TimeToPixel(TimeLine.LeftTime))
        TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.All)
    End Sub

    ''' <summary>
    ''' Turns a block-view pixel into absolute time. For example, PixelToTime(150) = 15 s with
    ''' LeftTime = 30 s gives 45 s.
    ''' </summary>
    Private Function TimeAt(X As Integer) As Double
        Return TimeLine.PixelToTime(X) + TimeLine.LeftTime
    End Function

    ''' <summary>
    ''' A press on empty space clears the selection and starts a selection frame. A press on a block
    ''' selects it, replacing the selection unless Ctrl is held, and starts a move of every selected
    ''' block.
    ''' </summary>
    Private Sub TimeLine_BlockDown(sender As Object, e As MouseEventArgs) Handles TimeLine.OnBlockView_MouseDown
        Dim Block = TimeLine.GetBlockAtPoint(e.Location)
        If Block Is Nothing Then
            TimeLine.DeSelectAllBlocks()
            TimeLine.SelectionFrame_SetPoint1(e.Location)
            Framing = True
        Else
            If Not My.Computer.Keyboard.CtrlKeyDown Then TimeLine.DeSelectAllBlocks()
            Block.Selected = True
            DragStartTime = TimeAt(e.X)
            For Each b In TimeLine.GetSelectedBlocks()
                ' A non-unique member-wise copy keeps the GUID, StartTime and DrawingRectangle of
                ' the block as it was at the press, so the ghost stays painted there while the
                ' real block moves.
                TimeLine.GhostBlocks.Add(CType(b.Clone(False), TBaseBlock))
            Next
            MovingBlocks = True
        End If
        TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.BlockView Or TimeLineControl.TimeLineViewTypes.RulerView)
    End Sub

    ''' <summary>
    ''' Moves the selected blocks from where they were at the press (Memo_StartTime) and, while
    ''' snapping is on, onto an edge of another block of the same track within 6 pixels.
    ''' </summary>
    Private Sub TimeLine_BlockMove(sender As Object, e As MouseEventArgs) Handles TimeLine.OnBlockView_MouseMove
        ' Delta is the pointer's shift in seconds since the press. It is applied to each selected
        ' block's Memo_StartTime, so the blocks keep their spacing.
        If Framing Then TimeLine.SelectionFrame_SetPoint2(e.Location)
        If MovingBlocks Then
            Dim Selected = TimeLine.GetSelectedBlocks()
            Dim Delta As Double = TimeAt(e.X) - DragStartTime
            TimeLine.SnapPositions.Clear()
            If TimeLine.SnappingEnabled Then
                ' The edges are compared at the pointer's own shift. The Count = 0 test lets only
                ' the first pair within 6 px snap, and that single Delta then moves the whole
                ' selection. Example at 10 px per second: Delta 4.9 s and a block from 10 s, 5 s
                ' long, puts its end at 19.9 s. An unselected block starting at 20 s is 1 px away,
                ' so Delta becomes 5.0 s and the ends meet.
                Dim Unsnapped As Double = Delta
                For Each b In Selected
                    ' Clamped the same way as the final move, so the edges compared are where the
                    ' block would really land.
                    Dim Start As Double = Math.Max(0, b.Memo_StartTime + Unsnapped)
                    For Each Other In b.ParentTrack.Blocks().Where(Function(o) Not o.Selected)
                        For Each Edge In {Other.StartTime, Other.StartTime + Other.LengthTime}
                            For Each Own In {Start, Start + b.LengthTime}
                                If TimeLine.SnapPositions.Count = 0 AndAlso Math.Abs(TimeLine.TimeToPixel(Edge - Own)) <= 6 Then
                                    TimeLine.SnapPositions.Add(Edge)
                                    Delta += Edge - Own
                                End If
                            Next
                        Next
                    Next
                Next
            End If
            For Each b In Selected
                ' Each block is clamped at 0 on its own, so a group pushed past the start can lose
                ' its spacing. Blocks at 1 s and 3 s with Delta −2 s end at 0 s and 1 s.
                b.StartTime = Math.Max(0, b.Memo_StartTime + Delta)
            Next
        End If
        If Framing Or MovingBlocks Then TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.BlockView Or TimeLineControl.TimeLineViewTypes.RulerView)
    End Sub

    ''' <summary>
    ''' Ghosts are dropped and both flags cleared on any release. A frame is turned into a selection
    ''' only if one was being drawn.
    ''' </summary>
    Private Sub TimeLine_BlockUp(sender As Object, e As MouseEventArgs) Handles TimeLine.OnBlockView_MouseUp
        If Framing Then
            TimeLine.SelectFromRect()
            TimeLine.SelectionFrame_Reset()
        End If
        TimeLine.GhostBlocks.Clear()
        Framing = False
        MovingBlocks = False
    End Sub

    ''' <summary>
    ''' Keeps a single selected track; a press outside every track leaves the selection as it was.
    ''' </summary>
    Private Sub TimeLine_TrackDown(sender As Object, e As MouseEventArgs) Handles TimeLine.OnTrackView_MouseDown
        Dim Track = TimeLine.GetTrackAtPoint(e.Location)
        If Track Is Nothing Then Exit Sub
        TimeLine.DeSelectAllTracks()
        Track.Selected = True
        TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.TrackView)
    End Sub

    Private Sub TimeLine_RulerDown(sender As Object, e As MouseEventArgs) Handles TimeLine.OnRuler_MouseDown
        ' Absolute time under the pointer, and a full redraw so that every view shows the new
        ' position.
        Sequence.MoveSongPointer(TimeAt(e.X))
        TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.All)
    End Sub

    Private Sub TimeLine_RulerMove(sender As Object, e As MouseEventArgs) Handles TimeLine.OnRuler_MouseMove
        ' sender is the ruler panel, so only that panel's cursor changes while the pointer is over
        ' the end-of-sequence marker.
        CType(sender, Control).Cursor = If(TimeLine.CheckMouseOverEndOfSequenceMarker(e.Location), Cursors.SizeWE, Cursors.Default)
    End Sub

    Private Sub TimeLine_MarkerDown(sender As Object, e As MouseEventArgs) Handles TimeLine.OnMarker_MouseDown
        ' Every marker whose rectangle holds the point is assigned, so of overlapping markers the
        ' last in AllMarker wins. A miss leaves CurrentMarker as it was.
        For Each Marker In Sequence.AllMarker
            If Marker.DrawingRectangle.Contains(e.Location) Then TimeLine.CurrentMarker = Marker
        Next
        TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.RulerView)
    End Sub

    ''' <summary>
    ''' Marks the drop place from the effect that the control has set: into a container, or
    ''' before or after a track.
    ''' </summary>
    Private Sub TimeLine_TrackDragOver(sender As Object, e As DragEventArgs) Handles TimeLine.OnTrackView_DragOver
        ' DragEventArgs gives screen coordinates, so they are turned into track-view coordinates
        ' before the hit test.
        Dim p As Point = TimeLine.TrackPointToClient(New Point(e.X, e.Y))
        Dim Track = TimeLine.GetTrackAtPoint(p)
        ' No effect hides the marker, and a Move effect means into the track. Otherwise the top
        ' half of the row means before it. Example with Top 100 and Height 40: Y 120 gives Top and
        ' Y 121 gives Bottom; with no track under the pointer the result is Bottom.
        TimeLine.DropMarkerTrack = If(e.Effect = DragDropEffects.None, Nothing, Track)
        If e.Effect = DragDropEffects.Move Then
            TimeLine.DropMarkerPosition = TimeLineControl.DropMarkerPositions.Middle
        ElseIf Track IsNot Nothing AndAlso p.Y <= Track.DrawingRectangle.Top + Track.DrawingRectangle.Height / 2 Then
            TimeLine.DropMarkerPosition = TimeLineControl.DropMarkerPositions.Top
        Else
            TimeLine.DropMarkerPosition = TimeLineControl.DropMarkerPositions.Bottom
        End If
        TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.TrackView)
    End Sub

    Private Sub TimeLine_TrackDragDrop(sender As Object, e As DragEventArgs) Handles TimeLine.OnTrackView_DragDrop
        ' Only the drop marker is cleared here, and the track view is redrawn without it.
        TimeLine.DropMarkerTrack = Nothing
        TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.TrackView)
    End Sub
End Class
