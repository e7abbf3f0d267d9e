' Models one timeline track as a node in a tree: it owns its blocks and child tracks, paints its
' header and blocks, and passes mouse input to its header buttons. Mute, solo and lock are
' inherited down the tree, because the effective state ORs a track's own flag with its ancestors',
' and a track ignores its own button while a parent holds that state. UpdateBlockDrawingResources
' rebuilds the block brushes and pens from TrackColor and the effective mute state. PaintTrack
' positions the buttons and the drag and expand rectangles that later mouse handling tests
' against, so those hit tests depend on a prior paint. Clone copies child tracks and blocks
' recursively and re-parents each copy.
Imports System.Drawing.Drawing2D
Imports Rentelin.Shared
Imports Globals.GDIHelper.GDITools

Public MustInherit Class TBaseTrack
    Inherits Globals.TBaseShowTime
    Implements IDisposable
    Protected Friend _BlockArea As Rectangle '--> x-Min und Y-Max und X-Max müssen festgelegt werden 
    ''' <summary>
    ''' Blocks owned by this track; AddBlock and Clone set each block's ParentTrack to this track.
    ''' </summary>
    Friend _Blocks As New List(Of TBaseBlock)
    Friend _Tracks As New List(Of TBaseTrack)
    ''' <summary>
    ''' PaintBlocks appends each selected block that falls inside the visible block area.
    ''' </summary>
    Friend lstSelectedVisibleBlocks As New List(Of TBaseBlock)
    Public BlockBackGroundImage As Image

    Public TAG As Object
    <System.ComponentModel.Browsable(False)>
    Public Property ParentTrack As TBaseTrack
    <System.ComponentModel.Browsable(False)>
    Public Property ParentTrackGUID As Guid
    Public LockOnTop As Boolean = False

    Public DrawingRectangle As Rectangle
    Public rc_DragDropGrid As Rectangle
    Public rc_ExpandCollaps As Rectangle
    Public Property Name As String

    Private _TrackColor As Color = Color.DarkCyan
    Public Property TrackColor As Color
        Get
            Return _TrackColor
        End Get
        Set(value As Color)
            ' Going through the setter rebuilds the block brushes, so the blocks repaint in the
            ' new color; FromXML also goes through this setter.
            _TrackColor = value
            Me.UpdateBlockDrawingResources()
        End Set
    End Property
    ''' <summary>
    ''' Header fill when the track is not selected; a selected header instead uses SaturateColor of
    ''' Control with 20.
    ''' </summary>
    Public TrackBackgroundColor As Color = SaturateColor(SystemColors.Control, 5)
    Public Expandet As Boolean = True
    Public Height As Integer = 24
    ''' <summary>
    ''' Only a container gets the expand/collapse arrow in PaintTrack; toggling in OnMouseUp depends
    ''' on having child tracks, not on this flag.
    ''' </summary>
    Public IsContainer As Boolean = False
    Public TimeLine As TimeLineControl
    Public MySequence As TBaseSequence = Nothing
    Public AllowDragDrop As Boolean = True

    Public TrackButtons As New List(Of TTrackButton)
    ''' <summary>
    ''' Kept separately from TrackButtons because PaintTrack draws these three with inherited state,
    ''' while buttons from index 3 on draw only their own Checked state.
    ''' </summary>
    Private MuteButton As TTrackButton
    Private SoloButton As TTrackButton
    Private LockedButton As TTrackButton
    ''' <summary>
    ''' Own flags of this track only; the effective values come from TrackIsMuted, IsSolo and
    ''' IsLocked.
    ''' </summary>
    Public Muted As Boolean = False
    Public Solo As Boolean = False
    Public Locked As Boolean = False

    Private _ImgCollaps As Image = My.Resources.Track_Collapsed_24
    Private _ImgExpand As Image = My.Resources.Track_Expandet_24
    Protected TrackImage As Image = Nothing

    <System.ComponentModel.Browsable(False)>
    Public Property Selected As Boolean = False

    ''' <summary>
    ''' Not changed in this class; each is passed as the last argument to the matching DrawButton
    ''' call.
    ''' </summary>
    Friend ChildMuted As Boolean = False
    Friend ChildSolo As Boolean = False
    Friend ChildLocked As Boolean = False


    Public brush_blk_bg As Brush 'Background of block
    Public brush_blk_bg_sel As Brush 'Background Selected Block 
    Public brush_blk_fade_bg As Brush 'Background AudioFaded
    Public brush_blk_fade_bg_sel As Brush 'Background AudioFaded Selected
    Public brush_blk_tracking As Brush 'Background Tracking Block
    Public pen_blk_border As Pen 'Block Border
    Public pen_blk_border_sel As Pen 'Block Border Selected
    Public pen_blk_border_fades As Pen 'Block Border AudioFaded
    Public pen_blk_border_delay As Pen 'Block Border Delayed
    Public blk_hatch_color As Color

    ''' <summary>
    ''' Hatch color and block color follow TrackColor unless the effective state is muted, which
    ''' switches both to system greys. Old brushes are disposed before new ones are made, then every
    ''' block's UpdateAfterLoad runs so it picks up the new resources.
    ''' </summary>
    Public Overridable Sub UpdateBlockDrawingResources()
        ' Returns False while TimeLine is not set, as during the constructor, so the first
        ' resources are built from TrackColor.
        Dim trackMuted As Boolean = Me.TrackIsMuted
        blk_hatch_color = WhiteScaleColor(Me.TrackColor, 0.7, 255)
        Dim colorForBlocks = Me.TrackColor
        If trackMuted Then
            colorForBlocks = SystemColors.ControlLightLight
            Me.blk_hatch_color = SystemColors.ControlDark
        End If
        ' On the first call from the constructor no brushes exist yet, so DisposeBrushes is
        ' skipped.
        If brush_blk_bg IsNot Nothing Then DisposeBrushes()
        CreateBrushes(colorForBlocks)
        ' Must follow CreateBrushes: when muted, the delay pen is the freshly created fade pen;
        ' otherwise it is the shared stock orange pen.
        pen_blk_border_delay = If(trackMuted, Me.pen_blk_border_fades, Pens.Orange)
        For Each b As TBaseBlock In Blocks()
            b.UpdateAfterLoad()
        Next

    End Sub

    ''' <summary>
    ''' Derives all eight resources from one base color with WhiteScaleColor; each selected variant
    ''' uses a higher factor than its plain one (0.7 against 0.6 for fills, 0.8 against 0.65 for
    ''' borders, 0.5 against 0.4 for fades). Existing objects are overwritten, so callers dispose
    ''' them first, as UpdateBlockDrawingResources does.
    ''' </summary>
    Public Sub CreateBrushes(BaseColor As Color)
        'Block
        brush_blk_bg = New SolidBrush(WhiteScaleColor(BaseColor, 0.6, 255))
        brush_blk_bg_sel = New SolidBrush(WhiteScaleColor(BaseColor, 0.7, 255))
        brush_blk_tracking = New SolidBrush(WhiteScaleColor(BaseColor, 0.2, 255))
        pen_blk_border = New Pen(WhiteScaleColor(BaseColor, 0.65, 255))
        pen_blk_border_sel = New Pen(WhiteScaleColor(BaseColor, 0.8, 255))
        pen_blk_border_fades = New Pen(WhiteScaleColor(BaseColor, 0.3, 255))
        brush_blk_fade_bg = New SolidBrush(WhiteScaleColor(BaseColor, 0.4, 255))
        brush_blk_fade_bg_sel = New SolidBrush(WhiteScaleColor(BaseColor, 0.5, 255))
    End Sub
    Public Sub SetBackgroundImage(BGImage As Image)
        BlockBackGroundImage = BGImage
    End Sub
    ''' <summary>
    ''' Only drops the reference; Dispose is not called on the image.
    ''' </summary>
    Public Sub DisposeBackGroundImage()
        BlockBackGroundImage = Nothing
    End Sub
    ''' <summary>
    ''' Requires all eight objects to exist, as after CreateBrushes. Setting them to Nothing
    ''' afterwards is what the brush_blk_bg check in UpdateBlockDrawingResources relies on.
    ''' </summary>
    Public Sub DisposeBrushes()
        brush_blk_bg.Dispose()
        brush_blk_bg_sel.Dispose()
        brush_blk_tracking.Dispose()
        pen_blk_border.Dispose()
        pen_blk_border_sel.Dispose()
        pen_blk_border_fades.Dispose()
        brush_blk_fade_bg.Dispose()
        brush_blk_fade_bg_sel.Dispose()
        brush_blk_bg = Nothing
        brush_blk_bg_sel = Nothing
        brush_blk_tracking = Nothing
        pen_blk_border = Nothing
        pen_blk_border_sel = Nothing
        pen_blk_border_fades = Nothing
        brush_blk_fade_bg = Nothing
        brush_blk_fade_bg_sel = Nothing
    End Sub

    ''' <summary>
    ''' Builds drawing resources before the buttons. Buttons are added as Mute, Solo, Locked at
    ''' indices 0 to 2, which PaintTrack relies on when it draws extra buttons from index 3. Each
    ''' image is a clone, so every button holds its own copy of the resource image.
    ''' </summary>
    Sub New(_Sequence As TBaseSequence)
        Me.MySequence = _Sequence
        UpdateBlockDrawingResources()
        MuteButton = New TTrackButton(Me)
        MuteButton.Image = CType(My.Resources.Mute_Track_16px.Clone, Image)
        MuteButton.CheckedBackgroundColor = Color.FromArgb(181, 0, 0)
        MuteButton.CheckButton = True
        AddHandler MuteButton.Click, AddressOf OnMuteClick

        SoloButton = New TTrackButton(Me)
        SoloButton.Image = CType(My.Resources.Solo_Track_16px.Clone, Image)
        SoloButton.CheckedBackgroundColor = Color.FromArgb(181, 114, 0)
        SoloButton.CheckButton = True
        AddHandler SoloButton.Click, AddressOf OnSoloClick

        LockedButton = New TTrackButton(Me)
        LockedButton.Image = CType(My.Resources.TrackUnlocked_16px.Clone, Image)
        LockedButton.ImageChecked = CType(My.Resources.TrackLocked_16px.Clone, Image)
        LockedButton.CheckedBackgroundColor = Color.FromArgb(3, 66, 102)
        LockedButton.CheckButton = True
        AddHandler LockedButton.Click, AddressOf OnLockedClick

        TrackButtons.Add(MuteButton)
        TrackButtons.Add(SoloButton)
        TrackButtons.Add(LockedButton)
    End Sub
    ''' <summary>
    ''' While any track in the sequence is solo, the solo test replaces the mute flags entirely.
    ''' Example: a track with Muted and Solo set plays while solo is active; an unmuted track
    ''' without solo is muted while another track is solo.
    ''' </summary>
    Public Function TrackIsMuted() As Boolean
        If TimeLine Is Nothing Then Return False
        If TimeLine.Sequence Is Nothing Then Return False
        Dim mute As Boolean = Me.IsMuted
        If TimeLine.Sequence.TrackIsSolo Then mute = Not Me.IsSolo
        Return mute
    End Function
    Private Function IsMuted() As Boolean
        ' Recursive: a track counts as muted if it or any ancestor has Muted set. IsSolo and
        ' IsLocked below work the same way.
        If Me.ParentTrack IsNot Nothing Then Return Me.Muted Or Me.ParentTrack.IsMuted
        Return Me.Muted
    End Function
    Private Function IsParentMuted() As Boolean
        If Me.ParentTrack IsNot Nothing Then Return Me.ParentTrack.IsMuted
        Return False
    End Function
    Private Function IsSolo() As Boolean
        If Me.ParentTrack IsNot Nothing Then Return Me.Solo Or Me.ParentTrack.IsSolo
        Return Me.Solo
    End Function
    Private Function IsParentSolo() As Boolean
        If Me.ParentTrack IsNot Nothing Then Return Me.ParentTrack.IsSolo
        Return False
    End Function
    Private Function IsLocked() As Boolean
        If Me.ParentTrack IsNot Nothing Then Return Me.Locked Or Me.ParentTrack.IsLocked
        Return Me.Locked
    End Function
    Private Function IsParentLocked() As Boolean
        If Me.ParentTrack IsNot Nothing Then Return Me.ParentTrack.IsLocked
        Return False
    End Function
    ''' <summary>
    ''' Ignored while a parent is muted, because toggling the own flag could not change the
    ''' effective state. After the toggle the whole timeline is redrawn and the sequence refreshes
    ''' the intermediate button states.
    ''' </summary>
    Private Sub OnMuteClick(Sender As Object)
        If Me.IsParentMuted Then Return
        Me.Muted = Not Me.Muted
        Me.TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.All)
        Me.TimeLine.Sequence.UpdateButtonIntermediateState()

    End Sub

    Private Sub OnSoloClick(sender As Object)
        If Me.IsParentSolo Then Return
        Me.Solo = Not Me.Solo
        ' Runs before the redraw, whose painting reads TimeLine.Sequence.TrackIsSolo.
        Me.TimeLine.Sequence.CheckIfTrackIsSolo()
        Me.TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.All)
        Me.TimeLine.Sequence.UpdateButtonIntermediateState()
    End Sub

    Private Sub OnLockedClick(sender As Object)
        If Me.IsParentLocked Then Return
        Me.Locked = Not Me.Locked
        Me.TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.All)
        Me.TimeLine.Sequence.UpdateButtonIntermediateState()

    End Sub
    ''' <summary>
    ''' Sorts by Selected, then StartTime. False sorts before True, so unselected blocks come first
    ''' and are painted first, with selected ones drawn over them. Example: A (selected, 5), B (10),
    ''' C (2) become C, B, A.
    ''' </summary>
    Public Sub SortBlocks()
        '=> Sort Blocks by Time
        Dim NewBlockList = (From Block In Blocks() Order By Block.Selected, Block.StartTime)
        ' The LINQ query is lazy over the same list, so it is copied out before Clear; the list
        ' instance returned by Blocks() stays the same.
        Dim blks As New List(Of TBaseBlock)
        blks.AddRange(NewBlockList)
        Blocks.Clear()
        Blocks.AddRange(blks)
    End Sub

    ''' <summary>
    ''' Paints the header from left to right: background, a 12 px color marker with two grip dots,
    ''' the optional expand arrow, a 16 px image, then the name. Buttons are laid out from the right
    ''' edge.
    ''' </summary>
    Public Overridable Sub PaintTrack(g As Graphics)
        Dim brush_Bg As Brush, brush As Brush

        If Selected Then
            brush_Bg = New SolidBrush(SaturateColor(SystemColors.Control, 20))

        Else
            brush_Bg = New SolidBrush(Me.TrackBackgroundColor)
        End If
        brush = New SolidBrush(Me.TrackColor)

        g.FillRectangle(brush_Bg, Me.DrawingRectangle) 'Background

        'Draw Track-Marker + Track-Drag-Drop-Grid
        Dim r As Rectangle = Me.DrawingRectangle
        Dim w As Integer = 12

        Dim rcHandle As New Drawing.Rectangle(r.X, r.Y, w, r.Height)
        g.FillRectangle(brush, rcHandle) 'TrackMarker
        g.SmoothingMode = SmoothingMode.AntiAlias

        Dim trackDragDropColor As Color = Color.FromArgb(CInt(Me.TrackColor.R * 0.8), CInt(Me.TrackColor.G * 0.8), CInt(Me.TrackColor.B * 0.8))

        Dim trackDragDropBrush = New SolidBrush(trackDragDropColor)


        Dim radius As Single = 3
        Dim pt As New Rectangle(0, 0, CInt(radius), CInt(radius))

        ' Two 3 px dots centred in the marker, the second 4 px (radius + 1) below the first.
        g.TranslateTransform(CSng(rcHandle.X + rcHandle.Width / 2 - radius / 2), rcHandle.Y + radius)
        g.FillEllipse(trackDragDropBrush, pt)


        g.TranslateTransform(0, radius + 1)
        g.FillEllipse(trackDragDropBrush, pt)
        g.ResetTransform()

        ' The marker is split into a grab area and a 12 px square below it for expand/collapse.
        ' Example: a 24 px high header gives a 12 px grid on top and a 12x12 expander at the
        ' bottom. OnMouseUp tests against these stored rectangles.
        rc_DragDropGrid = New Rectangle(rcHandle.X, rcHandle.Y, w, rcHandle.Height - w)
        rc_ExpandCollaps = New Rectangle(rcHandle.X, rc_DragDropGrid.Bottom, w, w)

        If Me.IsContainer Then
            Dim Delta As Single = 3
            Dim PtCollapsExpand As PointF() = New PointF() {New PointF(-Delta, -Delta), New PointF(Delta, -Delta), New PointF(0, 0)}
            ' The triangle is 6 px wide and 3 px tall and points down when expanded. When
            ' collapsed it is shifted up by 4 px (Delta / 2 + 2.5) and rotated 180 degrees so it
            ' points up.
            g.TranslateTransform(CInt(rc_ExpandCollaps.X + rc_ExpandCollaps.Width / 2), CSng(rc_ExpandCollaps.Y + 9 - 0.5))
            If Not Me.Expandet Then
                g.TranslateTransform(0, CSng(-Delta / 2 - 2.5))
                g.RotateTransform(-180)
            End If
            g.FillPolygon(Brushes.White, PtCollapsExpand)

            g.ResetTransform()
        End If

        Dim rcImg As Rectangle = New Rectangle(rcHandle.Right + 2, r.Y, 20, r.Height)
        If Me.TrackImage IsNot Nothing Then
            Dim wh As Integer = 8
            ' Centres a 16x16 image in the 20 px slot that starts 2 px right of the marker.
            Dim rcImgBox As New Rectangle(CInt(rcImg.X + rcImg.Width / 2 - wh), CInt(rcImg.Y + rcImg.Height / 2 - wh), wh * 2, wh * 2)
            g.DrawImage(Me.TrackImage, rcImgBox)
        End If

        Dim bdrClr As Color = Color.FromArgb(25, 25, 25)
        Dim brushBorder As Brush = New SolidBrush(bdrClr)
        Dim liComplTrackHead As Integer = r.Right
        ' Places buttons right to left, so the first button is rightmost. Example: r.Right 300 and
        ' 16 px buttons give Mute at 283, Solo at 267 and Locked at 251, leaving liComplTrackHead
        ' at 252 as the limit for the name.
        For i As Integer = 0 To TrackButtons.Count - 1
            Dim TB As TTrackButton = TrackButtons(i)
            TB.LeftPosition = liComplTrackHead - TB.Size - 1
            liComplTrackHead = liComplTrackHead - TB.Size
        Next

        Dim sequenceSoloIsActive As Boolean = Me.TimeLine.Sequence.TrackIsSolo

        ' Mute is drawn disabled while a parent is muted or any solo is active, since solo then
        ' decides the mute state in TrackIsMuted. The checked argument is the effective state, not
        ' the own flag.
        MuteButton.DrawButton(g, Me.TimeLine.Font, Me.TrackIsMuted, Not Me.IsParentMuted And Not sequenceSoloIsActive, Me.ChildMuted)
        SoloButton.DrawButton(g, Me.TimeLine.Font, Me.IsSolo, Not Me.IsParentSolo, Me.ChildSolo)
        LockedButton.DrawButton(g, Me.TimeLine.Font, Me.IsLocked, Not Me.IsParentLocked, Me.ChildLocked)
        If TrackButtons.Count > 3 Then
            For i As Integer = 3 To TrackButtons.Count - 1
                TrackButtons(i).DrawButton(g, Me.TimeLine.Font, TrackButtons(i).Checked, True, False)
            Next
        End If
        ' The name starts 5 px after the image slot and runs to the left edge of the button row
        ' without wrapping.
        Dim rText As New Rectangle(rcImg.Right + 5, r.Y, liComplTrackHead - (rcImg.Right), r.Height)

        Dim fmtText As New StringFormat
        fmtText.Alignment = StringAlignment.Near
        fmtText.FormatFlags = StringFormatFlags.NoWrap
        fmtText.LineAlignment = StringAlignment.Center

        If Selected Then
            g.DrawString(Me.Name, Me.TimeLine.Font, Brushes.White, rText, fmtText)
        Else
            g.DrawString(Me.Name, Me.TimeLine.Font, System.Drawing.SystemBrushes.ControlText, rText, fmtText)
        End If

        Dim pen As New Pen(brushBorder, 2)
        g.DrawRectangle(pen, Me.DrawingRectangle)
        ' Only the objects created during this paint are disposed; the shared block brushes and
        ' pens stay alive.
        brush_Bg.Dispose()
        brush.Dispose()
        trackDragDropBrush.Dispose()
        brushBorder.Dispose()
        pen.Dispose()
        fmtText.Dispose()
    End Sub
    ''' <summary>
    ''' Places each block in _BlockArea at the present TimeLeft and zoom and draws the ones in view. A
    ''' block of zero length is a 16 px mark at its time, the hit area GetBlockAtPoint gives it.
    ''' </summary>
    Public Overridable Sub PaintBlocks(g As Graphics)
        For Each B As TBaseBlock In Blocks()
            Dim x As Integer = Core.TimeToPixel(B.StartTime - Core.TimeLeft)
            B.DrawingRectangle = New Rectangle(x, _BlockArea.Y, Core.TimeToPixel(B.LengthTime), _BlockArea.Height)
            Dim rc As Rectangle = B.DrawingRectangle
            If rc.Width = 0 Then rc = New Rectangle(x - 8, rc.Y, 16, 16)
            ' The test uses the widened 16 px mark for zero-length blocks, so a point block near
            ' the edge is still drawn.
            If rc.Right < 0 Or rc.Left > _BlockArea.Right Then Continue For
            g.FillRectangle(If(B.Selected, brush_blk_bg_sel, brush_blk_bg), rc)
            If BlockBackGroundImage IsNot Nothing Then g.DrawImage(BlockBackGroundImage, rc)
            g.DrawRectangle(If(B.Selected, pen_blk_border_sel, pen_blk_border), rc)
            If B.Selected Then lstSelectedVisibleBlocks.Add(B)
        Next
    End Sub
    Public Overridable Sub OnMouseEnter(sender As Object, e As EventArgs)

    End Sub
    Public Overridable Sub OnMouseLeave(Sender As Object, e As EventArgs)
        ' Forwards the event to every header button, including any added after the three built-in
        ' ones.
        For Each Button In TrackButtons

            Button.MouseLeave(e)

        Next
    End Sub
    Public Overridable Sub OnMouseDown(sender As Object, e As MouseEventArgs)

        For Each Button In TrackButtons

            Button.MouseDown(e)

        Next


    End Sub
    Public Overridable Sub OnMouseMove(sender As Object, e As MouseEventArgs)

        For Each Button In TrackButtons

            Button.MouseMove(e)

        Next


    End Sub
    Public Overridable Sub OnMouseUp(sender As Object, e As MouseEventArgs)
        For Each Button In TrackButtons

            Button.MouseUp(e)

        Next

        ' Toggles only when the track has child tracks and the release falls inside the expander
        ' rectangle from the last paint.
        If ChildTracks.Count > 0 AndAlso Me.rc_ExpandCollaps.Contains(e.Location) Then
            Me.Expandet = Not Me.Expandet
            Me.TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.All)

        End If


    End Sub
    ''' <summary>
    ''' Empty hooks that subclasses can override for block interaction.
    ''' </summary>
    Public Overridable Sub OnBlockMouseDown(sender As Object, e As MouseEventArgs)


    End Sub
    Public Overridable Sub OnBlockMouseMove(sender As Object, e As MouseEventArgs)

    End Sub
    Public Overridable Sub OnBlockMouseUp(sender As Object, e As MouseEventArgs)

    End Sub
    Public Overridable Sub OnBlockMouseDoubleClick(sender As Object, e As MouseEventArgs)


    End Sub

    ''' <summary>
    ''' Returns the live list rather than a copy; adding to it directly skips the parent setup done
    ''' by AddTrack.
    ''' </summary>
    Public Function ChildTracks() As List(Of TBaseTrack)
        Return _Tracks
    End Function
    Public Function Blocks() As List(Of TBaseBlock)
        Return _Blocks
    End Function
    ''' <summary>
    ''' Sets both the object link and the GUID, so the child resolves inherited state and serialises
    ''' its parent.
    ''' </summary>
    Public Sub AddTrack(NewTrack As TBaseTrack)
        NewTrack.ParentTrack = Me
        NewTrack.ParentTrackGUID = Me.GUID
        _Tracks.Add(NewTrack)
    End Sub
    Public Sub AddBlock(NewBlock As TBaseBlock)
        NewBlock.ParentTrack = Me
        _Blocks.Add(NewBlock)
    End Sub
    ''' <summary>
    ''' Lists this track first, if selected, followed by selected descendants in GetAllTracks order.
    ''' </summary>
    Public Function GetSelectedTracks() As List(Of TBaseTrack)
        Dim tl = GetAllTracks()
        Dim lstSelectedTracks As New List(Of TBaseTrack)
        If Selected Then lstSelectedTracks.Add(Me)
        For Each t In tl
            If t.Selected Then lstSelectedTracks.Add(t)
        Next
        Return lstSelectedTracks
    End Function

    Public Function GetSelectedBlocks(Optional ByVal includeBlocksFromChildTracks As Boolean = True) As List(Of TBaseBlock)
        Dim bl = GetAllBlocks(includeBlocksFromChildTracks)
        Dim lstSelectedBlocks As New List(Of TBaseBlock)
        For Each b In bl
            If b.Selected Then lstSelectedBlocks.Add(b)
        Next
        Return lstSelectedBlocks
    End Function
    ''' <summary>
    ''' Lists all direct children before each child's subtree. Example: A with children B and C,
    ''' where B has D, gives B, C, D.
    ''' </summary>
    Public Function GetAllTracks() As List(Of TBaseTrack)
        Dim retList As New List(Of TBaseTrack)
        retList.AddRange(Me._Tracks)
        For Each track In _Tracks
            retList.AddRange(track.GetAllTracks)
        Next
        Return retList
    End Function
    ''' <summary>
    ''' Own blocks first, then each child track's blocks recursively; False returns only this
    ''' track's blocks.
    ''' </summary>
    Public Function GetAllBlocks(Optional ByVal includeBlocksFromChildTracks As Boolean = True) As List(Of TBaseBlock)
        Dim retList As New List(Of TBaseBlock)
        retList.AddRange(Me._Blocks)

        If (includeBlocksFromChildTracks) Then
            For Each track In Me._Tracks
                retList.AddRange(track.GetAllBlocks(True))
            Next
        End If

        Return retList
    End Function
    ''' <summary>
    ''' Searches only this track's own blocks, in reverse list order so the last-painted block wins.
    ''' Hits use DrawingRectangle from the last PaintBlocks.
    ''' </summary>
    Public Function GetBlockAtPoint(Location As Point) As TBaseBlock
        Dim blks As New List(Of TBaseBlock)
        blks.AddRange(_Blocks)
        blks.Reverse()
        For Each Block In blks

            If Block.Contains(Location) Then Return Block
            ' A zero-width block gets the same 16 px mark that PaintBlocks draws for it.
            If Block.DrawingRectangle.Width = 0 Then
                '-> Punkt-Block
                Dim rc As New Rectangle(Block.DrawingRectangle.X - 8, Block.DrawingRectangle.Y, 16, 16)
                If rc.Contains(Location) Then Return Block
            End If
        Next
        Return Nothing
    End Function
    Public Overrides Sub ToXML(n As Xml.XmlNode)
        MyBase.ToXML(n)
        ' Name is written under both Name and Text. The parent GUID is taken from the live
        ' ParentTrack and is written only when one exists.
        XMLIO.AddAttribute(n, "Name", Name, Nothing)
        XMLIO.AddAttribute(n, "Height", Height, Nothing)
        XMLIO.AddAttribute(n, "Text", Name, Nothing)
        XMLIO.AddAttribute(n, "Muted", Muted, Nothing)
        XMLIO.AddAttribute(n, "Solo", Solo, Nothing)
        XMLIO.AddAttribute(n, "TrackColor", TrackColor, Nothing)
        If Me.ParentTrack IsNot Nothing Then
            XMLIO.AddAttribute(n, "ParentTrackGUID", Me.ParentTrack.GUID, Nothing)

        End If
    End Sub
    Public Overrides Sub FromXML(n As Xml.XmlNode)
        MyBase.FromXML(n)
        XMLIO.GetAttribute(n, "Name", Name)
        XMLIO.GetAttribute(n, "Height", Height)
        ' Text is read after Name into the same property.
        XMLIO.GetAttribute(n, "Text", Name)
        XMLIO.GetAttribute(n, "Muted", Muted)
        XMLIO.GetAttribute(n, "Solo", Solo)
        XMLIO.GetAttribute(n, "ParentTrackGUID", ParentTrackGUID)
        ' Read last and assigned through the TrackColor setter, which rebuilds the block brushes.
        XMLIO.GetAttribute(n, "TrackColor", Me.TrackColor)
    End Sub
    Public Overrides Function Clone(UniqueClone As Boolean) As Object

        ' Fresh lists are assigned before filling, so children are added only to the copy's own
        ' lists.
        Dim Ret As TBaseTrack = MyBase.Clone(UniqueClone) 'creates a clone of the Track without ChildTracks and Blocks
        Ret._Tracks = New List(Of TBaseTrack)
        Ret._Blocks = New List(Of TBaseBlock)

        For Each Track In _Tracks
            ' Children are always cloned with False, whatever UniqueClone is, and each copy is
            ' re-parented to Ret by both link and GUID.
            Dim nT = CType(Track.Clone(False), TBaseTrack)
            nT.ParentTrack = Ret
            nT.ParentTrackGUID = Ret.GUID
            Ret._Tracks.Add(nT)

        Next


        For Each Block In _Blocks
            Dim n = CType(Block.Clone(False), TBaseBlock)
            n.ParentTrack = Ret
            Ret._Blocks.Add(n)
        Next

        Return Ret

    End Function

#Region "IDisposable Support"

    Private disposedValue As Boolean ' Dient zur Erkennung redundanter Aufrufe

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' When disposing is True, the first call disposes the blocks this track owns.
        If Not Me.disposedValue Then
            If disposing Then
                For Each block In Blocks()
                    block.Dispose()
                Next
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Ändern Sie diesen Code nicht. Fügen Sie oben in Dispose(disposing As Boolean) Bereinigungscode ein.
        Dispose(True)
    End Sub
#End Region
End Class
