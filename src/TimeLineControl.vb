' Hosts a time-line editor made of four panels: a track list (pTrack), a block area (pBlock), a
' time ruler (pRuler) and a marker strip (pMarker), all reading the shared view state in Core
' (TimeLeft, TimeWidth, TrackZoomFactor) to map time to pixels. Each panel paints from a cached
' bitmap that is rebuilt only when its Update_ flag is set; UpdateTimeLine sets flags and
' invalidates, while RefreshTimeLine only invalidates, so live overlays such as the cursor and
' song pointer are redrawn over the cached image. Painting the track view records each drawn
' track's rectangle in allVisibleTracks, and every hit test in the track and block panels reads
' that list, so mouse handling follows the last paint. Mouse and drag events are forwarded to
' tracks and blocks and re-raised to listeners, with drag coordinates turned into panel
' coordinates, and dragging a track's grip reorders or re-parents tracks. Init must be given a
' sequence before most handlers do anything.
Imports Rentelin.[Shared]

Public Class TimeLineControl

    ''' <summary>
    ''' Values are bit flags combined with Or. All is its own bit; UpdateTimeLine and
    ''' RefreshTimeLine expand it to the other three only when it is passed alone.
    ''' </summary>
    Public Enum TimeLineViewTypes
        TrackView = 1
        BlockView = 2
        RulerView = 4
        All = 8
    End Enum

#Region "Zoom Values"
    ''' <summary>
    ''' Bounds for Core.TrackZoomFactor when Shift plus the mouse wheel changes row height; each
    ''' notch moves the factor by 0.1 within them.
    ''' </summary>
    Const TrackZoom_Min As Single = 0.6
    Const TrackZoom_Max As Single = 4
#End Region


    ''' <summary>
    ''' Selection rectangle in block-panel pixels, built by CalculateSelectionFrame; an empty
    ''' rectangle means no frame, which DrawSelectionFrame and SelectionRectExist test.
    ''' </summary>
    Dim _SelectionFrame As Rectangle
    ''' <summary>
    ''' Raised by DropTrack before a dragged track is moved; a handler sets Cancel to True to leave
    ''' the tree unchanged. DestinationTrack is Nothing when the drop lands below all rows.
    ''' </summary>
    Public Event BeforeTrackDrop(ByVal DragingTrack As TBaseTrack, ByVal DestinationTrack As TBaseTrack, ByRef Cancel As Boolean)


    ''' <summary>
    ''' Locator times; the ruler draws them and JumpToLeftLocator reads the left one. Setting them
    ''' through the properties does not repaint.
    ''' </summary>
    Dim _LeftLocator As Double = 0
    Dim _RightLocator As Double = 0
    ''' <summary>
    ''' Grid that Quantize snaps blocks to and that the song pointers and the ruler's block
    ''' timecodes use; assigning through Resolution re-quantizes every block.
    ''' </summary>
    Dim _Resolution As Globals.TimeCodeResolution = Globals.TimeCodeResolution.QuarterFrame
    Public Sequence As TBaseSequence


    ''' <summary>
    ''' Track and position of the green drop line drawn in DrawTrack; set from outside and shown on
    ''' the next track-view rebuild.
    ''' </summary>
    Public DropMarkerTrack As TBaseTrack
    Public Enum DropMarkerPositions
        Top
        Middle
        Bottom
    End Enum
    Public DropMarkerPosition As DropMarkerPositions
    ''' <summary>
    ''' Times drawn as full-height lines by DrawSnapLines; the list is cleared on every block-panel
    ''' mouse up.
    ''' </summary>
    Public SnapPositions As New List(Of Double)
    Public SnappingEnabled As Boolean = True


    Public Sub New()

        ' Dieser Aufruf ist für Windows Forms-Designer erforderlich.
        InitializeComponent()

        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.
        ' The shared state is set before any panel paints or takes the mouse.
        Core.BlockPictureBox = pBlock
        Core.TimeLine = Me

    End Sub

    ''' <summary>
    ''' Sets the edited sequence and binds every track returned by GetAllTracks to this control.
    ''' Assigning Resolution rather than the field also runs Quantize, so blocks of the loaded
    ''' sequence are snapped to its editor resolution at once. Passing Nothing keeps the control in
    ''' its empty state, where the block panel shows the hint text.
    ''' </summary>
    Public Sub Init(ByVal EditSequence As TBaseSequence)
        Sequence = EditSequence
        If Sequence Is Nothing = False Then
            Me.Resolution = Sequence.EditorResolution
            ' The tracks show the mute, solo and child states they hold at once, before any paint
            ' or button click.
            For Each TRK In Sequence.GetAllTracks()
                TRK.TimeLine = Me
            Next
            Sequence.CheckIfTrackIsSolo()
            Sequence.UpdateButtonIntermediateState()
        End If
        ' Drops are accepted on the track, block and ruler panels; the marker strip gets no
        ' AllowDrop here.
        pTrack.AllowDrop = True
        pBlock.AllowDrop = True
        pRuler.AllowDrop = True
    End Sub

    Public Property LeftLocator As Double
        Get
            Return _LeftLocator
        End Get
        Set(ByVal value As Double)
            _LeftLocator = value
        End Set
    End Property
    Public Property RightLocator As Double
        Get
            Return _RightLocator
        End Get
        Set(ByVal value As Double)
            _RightLocator = value
        End Set
    End Property
    ''' <summary>
    ''' Reads the sequence directly, so a sequence must be loaded.
    ''' </summary>
    Public ReadOnly Property SongPosition As Double
        Get
            Return Sequence._SongPosition
        End Get
    End Property

    ''' <summary>
    ''' Returns the sequence's root-level list, the one DrawTracks and DrawBlocks walk and DropTrack
    ''' inserts into; Nothing without a sequence.
    ''' </summary>
    Public Function Tracks() As List(Of TBaseTrack)
        If Sequence Is Nothing Then Return Nothing
        Return Sequence.TracksInHirachy
    End Function
    ''' <summary>
    ''' Appends at root level and clears the parent link; without a sequence the track is ignored.
    ''' No view is refreshed here.
    ''' </summary>
    Public Sub AddTrack(ByVal NewTrack As TBaseTrack)
        If Sequence Is Nothing = False Then
            NewTrack.ParentTrack = Nothing
            Sequence.TracksInHirachy.Add(NewTrack)
        End If
    End Sub

    ''' <summary>
    ''' Modifiers equals Keys.Alt only when Alt is the sole modifier; such key presses are marked
    ''' handled.
    ''' </summary>
    Private Sub AltKeyDownCheck(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles MyClass.KeyDown
        If e.Modifiers.Equals(Keys.Alt) Then e.Handled = True
    End Sub

    ''' <summary>
    ''' Moves the song position to the left locator and scrolls only when the locator lies outside
    ''' the visible time range, in which case it becomes the left edge. Example: TimeLeft 10 and
    ''' TimeWidth 20 with a locator at 35 give TimeLeft 35; a locator at 25 leaves the view as is.
    ''' </summary>
    Public Sub JumpToLeftLocator()
        If Sequence Is Nothing = False Then
            Sequence._SongPosition = _LeftLocator
        End If
        If _LeftLocator < Core.TimeLeft Or _LeftLocator > Core.TimeLeft + Core.TimeWidth Then
            Core.TimeLeft = _LeftLocator
        End If
        UpdateTimeLine(TimeLineViewTypes.BlockView Or TimeLineViewTypes.RulerView)
    End Sub
    ''' <summary>
    ''' Requires a loaded sequence; resets both the song position and the view to time 0.
    ''' </summary>
    Public Sub JumpToStart()
        Sequence._SongPosition = 0
        Core.TimeLeft = 0
        UpdateTimeLine(TimeLineViewTypes.BlockView Or TimeLineViewTypes.RulerView)
    End Sub
    ''' <summary>
    ''' Places the end three quarters of the way across the view; length 300 s and width 100 s give
    ''' TimeLeft 225. A shorter sequence starts the view at 0. Requires a loaded Sequence.
    ''' </summary>
    Public Sub JumpToEnd()
        Sequence._SongPosition = Sequence.SequenceLenght
        Core.TimeLeft = Sequence.SequenceLenght - Core.TimeWidth * 0.75
        If Core.TimeLeft < 0 Then Core.TimeLeft = 0
        UpdateTimeLine(TimeLineViewTypes.BlockView Or TimeLineViewTypes.RulerView)
    End Sub


    ''' <summary>
    ''' Clamps v to the scroll bar's range before assigning. Setting Value does not raise the Scroll
    ''' event, so Core.TimeLeft and the views are not changed here.
    ''' </summary>
    Public Sub SetHScrollBar(ByVal v As Integer)
        If v < HScrollBar1.Minimum Then v = HScrollBar1.Minimum
        If v > HScrollBar1.Maximum Then v = HScrollBar1.Maximum
        HScrollBar1.Value = v
    End Sub

#Region "Time Ruler-View"

    ''' <summary>
    ''' Font for the ruler's timecode labels, read through its backing field in
    ''' DrawRulerSecondLines.
    ''' </summary>
    Public Property Font_Ruler As Font = Font
    ''' <summary>
    ''' Set by UpdateTimeLine and cleared by DrawImage_Ruler; while False, paints reuse Image_Ruler.
    ''' </summary>
    Private Update_Ruler As Boolean = True
    Private Image_Ruler As Image

    ''' <summary>
    ''' Time under the pointer, set from ruler and block-panel mouse moves and drawn as a line on
    ''' both the ruler and the marker strip.
    ''' </summary>
    Private _CursorTime As Double = 0


    Public Event OnRuler_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event OnRuler_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event OnRuler_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    Public Event OnRuler_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    Public Event OnRuler_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    Public Event OnRuler_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event OnRuler_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)


    Public Property BlockViewBackColor As Color
        Get
            Return pBlock.BackColor
        End Get
        Set(value As Color)
            pBlock.BackColor = value
        End Set
    End Property
    Public Property TrackViewBackColor As Color
        Get
            Return pTrack.BackColor
        End Get
        Set(value As Color)
            pTrack.BackColor = value
        End Set
    End Property
    Public Property RulerViewBackColor As Color
        Get
            Return pRuler.BackColor
        End Get
        Set(value As Color)
            pRuler.BackColor = value
        End Set
    End Property

    ''' <summary>
    ''' Rebuilds the ruler bitmap at the panel's current size when flagged, then blits it. A rebuild
    ''' also flags the marker strip, so the two strips stay in step. If no bitmap exists yet, the
    ''' flag is forced and the method calls itself once; that second call takes the rebuild branch,
    ''' so it cannot recurse further.
    ''' </summary>
    Private Sub Paint_Ruler(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pRuler.Paint
        If Update_Ruler = True Then
            Update_Marker = True
            If Image_Ruler Is Nothing = False Then
                ' The previous bitmap is disposed before it is replaced, so its GDI memory is
                ' released at once.
                Image_Ruler.Dispose()
                Image_Ruler = Nothing
            End If
            Image_Ruler = New Bitmap(pRuler.Width, pRuler.Height)
            Dim g As Graphics = Graphics.FromImage(Image_Ruler)
            DrawImage_Ruler(g)
            g.Dispose()
            BlitImage_Ruler(e.Graphics)
        Else
            If BlitImage_Ruler(e.Graphics) = False Then
                Update_Ruler = True
                Paint_Ruler(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the cached image, then the cursor and song pointer on top; these two are not cached,
    ''' so moving them needs only RefreshTimeLine. Returns False when no image has been built yet.
    ''' </summary>
    Private Function BlitImage_Ruler(ByVal g As Graphics) As Boolean
        If Image_Ruler Is Nothing Then
            Return False
        End If
        g.DrawImageUnscaled(Image_Ruler, 0, 0)
        DrawCursor(g)
        DrawSongPointerRuler(g)
        Return True
    End Function
    ''' <summary>
    ''' Clears the flag first; layers are drawn in order, so later ones (locators, end-of-sequence
    ''' shading, end line and its time text) cover the earlier tick marks.
    ''' </summary>
    Private Sub DrawImage_Ruler(ByVal g As Graphics)
        Update_Ruler = False

        DrawRulerSecondLines(g)
        DrawRulerSelectedBlocks(g)
        DrawLeftRightLocator(g)
        DrawEndOfSequence(g)
        DrawEndOfSequenceMarkerButton(g)
        DrawEndOfSequenceTimeText(g)
    End Sub
    ''' <summary>
    ''' Draws labelled major ticks every Z and short minor ticks every ZFine, with Z and ZFine
    ''' chosen from the visible width by GetRulerStepWidth.
    ''' </summary>
    Private Sub DrawRulerSecondLines(ByVal g As Graphics)
        Dim Z As Double = 1
        Dim ZFine As Double = 0.1
        GetRulerStepWidth(Z, ZFine)
        If pRuler Is Nothing Then Exit Sub

        Core.BlockPictureBox = pBlock
        Core.TimeLine = Me
        Dim BottomY As Integer = pRuler.Height


        'Fine Lines
        Dim StartTime As Double = Int(Core.TimeLeft / Z) * Z - Z
        ' Covers the panel width converted to time plus two extra steps, so the right edge is
        ' filled too.
        Dim EndTime As Double = StartTime + Core.PixelToTime(pRuler.Width) + Z * 2
        For t As Double = StartTime To EndTime Step Z
            'Calculation
            Dim StartTimeReal As String = TimeToTimeCodeString(t)
            Dim xs As Single = Core.TimeToPixel(t - Core.TimeLeft)


            'Draw
            g.DrawLine(SystemPens.ControlLight, New Point(xs, BottomY - 10), New Point(xs, BottomY))
            g.DrawString(StartTimeReal, _Font_Ruler, SystemBrushes.ControlText, New Point(xs, BottomY - 25))

        Next
        'Second Lines
        If Z = 1 Then
            For t As Double = StartTime To EndTime Step 1 / _Resolution
                Dim xs As Single = Core.TimeToPixel(t - Core.TimeLeft)
                g.DrawLine(SystemPens.ControlLight, New Point(xs, BottomY - 5), New Point(xs, BottomY))
            Next
        Else
            For t As Double = StartTime To EndTime Step ZFine
                Dim xs As Single = Core.TimeToPixel(t - Core.TimeLeft)
                g.DrawLine(SystemPens.ControlLight, New Point(xs, BottomY - 5), New Point(xs, BottomY))
            Next
        End If
    End Sub
    ''' <summary>
    ''' For each selected block visible in time and vertically within the block panel, draws green
    ''' lines at its start and end across the bottom 30 px and labels them: the start time ends at
    ''' the start line, the end time begins at the end line.
    ''' </summary>
    Private Sub DrawRulerSelectedBlocks(ByVal g As Graphics)
        Dim aBlockList As List(Of TBaseBlock) = GetSelectedBlocks()
        For Each aBlock As TBaseBlock In aBlockList
            Dim Visible As Boolean = True
            If aBlock.StartTime > Core.TimeLeft + Core.TimeWidth Then Visible = False
            If aBlock.StartTime + aBlock.LengthTime < Core.TimeLeft Then Visible = False
            If aBlock.DrawingRectangle.Top > pBlock.DisplayRectangle.Bottom Then Visible = False
            If aBlock.DrawingRectangle.Bottom < 0 Then Visible = False
            If Visible = True Then
                Dim xs As Integer = Core.TimeToPixel(aBlock.StartTime - Core.TimeLeft)
                Dim xe As Integer = Core.TimeToPixel(aBlock.StartTime + aBlock.LengthTime - Core.TimeLeft)
                ' Markers are drawn only while the block's start pixel is inside the panel width;
                ' a block that begins left of the view gets none.
                If xs > 0 And xs < pBlock.DisplayRectangle.Width Then
                    g.DrawLine(Pens.Green, xs, g.VisibleClipBounds.Bottom - 30, xs, g.VisibleClipBounds.Bottom)
                    g.DrawLine(Pens.Green, xe, g.VisibleClipBounds.Bottom - 30, xe, g.VisibleClipBounds.Bottom)

                    Dim sStartTime As String = New Globals.TTimeCode(aBlock.StartTime, _Resolution).ToString
                    Dim sEndTime As String = New Globals.TTimeCode(aBlock.StartTime + aBlock.LengthTime, _Resolution).ToString

                    Dim ss As SizeF = g.MeasureString(sStartTime, Font)
                    g.DrawString(sStartTime, Font, Brushes.Green, xs - ss.Width, 2)
                    ' When start and end map to the same pixel only the start label is drawn, so
                    ' the two texts do not overlap.
                    If xs <> xe Then
                        g.DrawString(sEndTime, Font, Brushes.Green, xe, 2)
                    End If
                End If
            End If
        Next
    End Sub
    ''' <summary>
    ''' Draws a triangle at each locator and a bar between them along the ruler's bottom; nothing is
    ''' drawn when the whole range lies outside the view. H is the triangle height and D its width
    ''' in pixels.
    ''' </summary>
    Private Sub DrawLeftRightLocator(ByVal g As Graphics)
        If _RightLocator < Core.TimeLeft Then Exit Sub
        If _LeftLocator > (Core.TimeLeft + Core.TimeWidth) Then Exit Sub
        Dim H As Integer = 9
        Dim D As Integer = 8
        Dim LeftPos As Integer = Core.TimeToPixel(_LeftLocator - Core.TimeLeft)
        Dim RightPos As Integer = Core.TimeToPixel(_RightLocator - Core.TimeLeft)
        Dim y As Integer = g.VisibleClipBounds.Bottom - H
        Dim LeftPoints() As Point = {New Point(LeftPos, y + H), New Point(LeftPos, y), New Point(LeftPos + D, y + H)}
        Dim RightPoints() As Point = {New Point(RightPos - D - 1, y + H), New Point(RightPos, y), New Point(RightPos, y + H)}
        g.FillPolygon(SystemBrushes.Highlight, LeftPoints)
        g.FillPolygon(SystemBrushes.Highlight, RightPoints)
        g.FillRectangle(SystemBrushes.Highlight, LeftPos, CSng(y + H * 0.8), RightPos - LeftPos, H)
    End Sub

    ''' <summary>
    ''' Draws the song pointer as a five-point arrow whose tip sits 25 px above the ruler bottom,
    ''' plus a line from the tip down. The position is quantized first, so the pointer sits on the
    ''' resolution grid even between grid steps; without a sequence it is drawn at time 0.
    ''' </summary>
    Private Sub DrawSongPointerRuler(ByVal g As Graphics)
        Dim SPosition As Double = 0
        If Sequence Is Nothing = False Then
            SPosition = Sequence._SongPosition
        End If
        SPosition = Core.GetQuantizeTime(_Resolution, SPosition)
        SPosition -= Core.TimeLeft
        Dim xp As Integer = Core.TimeToPixel(SPosition)
        Dim yp As Integer = pRuler.Height - 25
        Dim y2 As Integer = 16
        Dim PointPfeil As New List(Of Point)
        ' Points: the tip, two shoulders 4 px up and 4 px to each side, and two top corners 16 px
        ' above the tip.
        PointPfeil.AddRange({New Point(xp, yp), New Point(xp - 4, yp - 4), New Point(xp - 4, yp - y2), _
                  New Point(xp + 4, yp - y2), New Point(xp + 4, yp - 4)})

        g.FillPolygon(SystemBrushes.Info, PointPfeil.ToArray)
        g.DrawLine(SystemPens.Info, New Point(xp, yp), New Point(xp, pRuler.Height))
    End Sub
    ''' <summary>
    ''' Uses the same quantized song position as the ruler pointer, drawn as a full-height line over
    ''' the cached block image; requires a loaded sequence.
    ''' </summary>
    Private Sub DrawSongPointerBlocks(ByVal g As Graphics)
        Dim SPosition As Double = Sequence._SongPosition
        SPosition = Core.GetQuantizeTime(_Resolution, SPosition)
        SPosition -= Core.TimeLeft
        Dim xp As Integer = Core.TimeToPixel(SPosition)
        g.DrawLine(SystemPens.Info, New Point(xp, 0), New Point(xp, pBlock.Height))
    End Sub
    ''' <summary>
    ''' Prints the sequence length as timecode just right of the end line, only when that line falls
    ''' within the strip's width.
    ''' </summary>
    Private Sub DrawEndOfSequenceTimeText(ByVal g As Graphics)
        If Sequence Is Nothing Then Exit Sub
        Dim x As Integer = TimeToPixel(Sequence.SequenceLenght - LeftTime)
        If x < 0 Then Exit Sub
        If x > g.VisibleClipBounds.Width Then Exit Sub
        Dim s As String = TimeToTimeCodeString(Sequence.SequenceLenght)
        g.DrawString(s, Globals.Fonts.DefaultFont, SystemBrushes.Highlight, New Point(x + 4, 2))
    End Sub
    Private Sub DrawCursor(ByVal g As Graphics)
        Dim Pixel As Single = Core.TimeToPixel(_CursorTime - Core.TimeLeft)
        g.DrawLine(SystemPens.ControlLight, Pixel, 0, Pixel, g.VisibleClipBounds.Bottom)
    End Sub


    ''' <summary>
    ''' Picks major step Z and minor step ZFine from Core.TimeWidth; the tests run in ascending
    ''' order, so the last threshold met wins. Example: TimeWidth 200 passes 150 but not 500, giving
    ''' Z 30 and ZFine 5.
    ''' </summary>
    Private Sub GetRulerStepWidth(ByRef Z As Double, ByRef ZFine As Double)
        Z = 1 : ZFine = 0.1
        If Core.TimeWidth >= 0 Then Z = 1 : ZFine = 0.1
        If Core.TimeWidth >= 15 Then Z = 5 : ZFine = 1
        If Core.TimeWidth >= 80 Then Z = 10 : ZFine = 1
        If Core.TimeWidth >= 150 Then Z = 30 : ZFine = 5
        If Core.TimeWidth >= 500 Then Z = 60 : ZFine = 10
        If Core.TimeWidth >= 1400 Then Z = 300 : ZFine = 30
        If Core.TimeWidth >= 4500 Then Z = 600 : ZFine = 60
        If Core.TimeWidth >= 10000 Then Z = 1800 : ZFine = 300
        If Core.TimeWidth >= 31000 Then Z = 18000 : ZFine = 3600
    End Sub


    Private Sub picRuler_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pRuler.MouseDown
        RaiseEvent OnRuler_MouseDown(sender, e)
    End Sub
    Private Sub picRuler_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pRuler.MouseMove
        ' The cursor time is the panel X converted to time plus the view's left time; only an
        ' invalidate follows, since the cursor is drawn at blit time.
        _CursorTime = Core.PixelToTime(e.X) + Core.TimeLeft
        RefreshTimeLine(TimeLineViewTypes.RulerView)
        RaiseEvent OnRuler_MouseMove(sender, e)
    End Sub
    Private Sub picRuler_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pRuler.MouseUp
        RaiseEvent OnRuler_MouseUp(sender, e)
    End Sub

    ''' <summary>
    ''' WinForms supplies screen coordinates; they are turned into ruler-panel coordinates in a new
    ''' args object for listeners, and the effect a listener chooses is copied back so it reaches
    ''' the drag source. DragOver and DragDrop here and the block-panel drag handlers use the same
    ''' pattern.
    ''' </summary>
    Private Sub picRuler_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pRuler.DragEnter
        Dim newP As Point = pRuler.PointToClient(New Point(e.X, e.Y))
        Dim de As New DragEventArgs(e.Data, e.KeyState, newP.X, newP.Y, e.AllowedEffect, e.Effect)
        RaiseEvent OnRuler_DragEnter(sender, de)
        e.Effect = de.Effect
    End Sub
    Private Sub picRuler_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pRuler.DragOver
        Dim newP As Point = pRuler.PointToClient(New Point(e.X, e.Y))
        Dim de As New DragEventArgs(e.Data, e.KeyState, newP.X, newP.Y, e.AllowedEffect, e.Effect)
        RaiseEvent OnRuler_DragOver(sender, de)
        e.Effect = de.Effect
    End Sub
    Private Sub picRuler_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pRuler.DragLeave
        RaiseEvent OnRuler_DragLeave(sender, e)
    End Sub
    Private Sub picRuler_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pRuler.DragDrop
        Dim newP As Point = pRuler.PointToClient(New Point(e.X, e.Y))
        Dim de As New DragEventArgs(e.Data, e.KeyState, newP.X, newP.Y, e.AllowedEffect, e.Effect)
        RaiseEvent OnRuler_DragDrop(sender, de)
        e.Effect = de.Effect
    End Sub

#End Region

#Region "Time Marker-View"

    ''' <summary>
    ''' Set by UpdateTimeLine together with the ruler flag and by each ruler rebuild; cleared by
    ''' DrawImage_Marker.
    ''' </summary>
    Private Update_Marker As Boolean = True
    Private Image_Marker As Image

    Public Event OnMarker_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event OnMarker_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event OnMarker_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    ''' <summary>
    ''' Marker whose time is printed beside it in DrawMarkerLines; set from outside.
    ''' </summary>
    Public CurrentMarker As TBaseSequenceMarker = Nothing


    Private Sub picMarker_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pMarker.MouseDown
        RaiseEvent OnMarker_MouseDown(sender, e)
    End Sub
    Private Sub picMarker_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pMarker.MouseMove
        RaiseEvent OnMarker_MouseMove(sender, e)
    End Sub
    Private Sub picMarker_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pMarker.MouseUp
        RaiseEvent OnMarker_MouseUp(sender, e)
    End Sub


    ''' <summary>
    ''' Same cached-bitmap scheme as Paint_Ruler, but nothing is drawn without a sequence, leaving
    ''' the panel's background.
    ''' </summary>
    Private Sub Paint_Marker(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pMarker.Paint
        If Sequence Is Nothing Then Exit Sub
        If Update_Marker = True Then
            If Image_Marker Is Nothing = False Then
                Image_Marker.Dispose()
                Image_Marker = Nothing
            End If
            Image_Marker = New Bitmap(pMarker.Width, pMarker.Height)
            Dim g As Graphics = Graphics.FromImage(Image_Marker)
            DrawImage_Marker(g)
            g.Dispose()
            BlitImage_Marker(e.Graphics)
        Else
            If BlitImage_Marker(e.Graphics) = False Then
                Update_Marker = True
                Paint_Marker(sender, e)
            End If
        End If
    End Sub
    ''' <summary>
    ''' The cursor and a song pointer line are drawn over the cached image at each paint.
    ''' </summary>
    Private Function BlitImage_Marker(ByVal g As Graphics) As Boolean
        If Image_Marker Is Nothing Then Return False

        g.DrawImageUnscaled(Image_Marker, 0, 0)
        DrawCursor(g)
        DrawSongPointerMarker(g)
        Return True
    End Function
    Private Sub DrawImage_Marker(ByVal g As Graphics)
        Update_Marker = False
        DrawMarkerLines(g)
        DrawEndOfSequence(g)
        DrawEndOfSequenceMarkerButton(g)
    End Sub
    ''' <summary>
    ''' Each marker paints itself; the current one also gets its timecode. The label goes 15 px
    ''' right of the marker's drawing width when it fits within the block panel's width, otherwise
    ''' left of the marker, and then only when the marker's x is positive.
    ''' </summary>
    Private Sub DrawMarkerLines(ByVal g As Graphics)
        For Each Marker As TBaseSequenceMarker In Sequence.AllMarker

            Marker.OnPaint(g)
            If Marker Is CurrentMarker Then
                Dim xs As Integer = TimeToPixel(Marker.MarkerTime - LeftTime)
                Dim s As String = TimeToTimeCodeString(Marker.MarkerTime)
                Dim ss As SizeF = g.MeasureString(s, Font)
                If xs + Marker.DrawingRectangle.Width + 15 + ss.Width < pBlock.Width Then
                    g.DrawString(s, Font, SystemBrushes.Info, xs + Marker.DrawingRectangle.Width + 15, 2)
                Else
                    If xs > 0 Then
                        g.DrawString(s, Font, SystemBrushes.Info, xs - ss.Width - 15, 2)
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Like the other song pointers, quantized and shifted by TimeLeft; without a sequence it marks
    ''' time 0.
    ''' </summary>
    Private Sub DrawSongPointerMarker(ByVal g As Graphics)
        Dim SPosition As Double = 0
        If Sequence Is Nothing = False Then
            SPosition = Sequence._SongPosition
        End If
        SPosition = Core.GetQuantizeTime(_Resolution, SPosition)
        SPosition -= Core.TimeLeft
        Dim xp As Integer = Core.TimeToPixel(SPosition)
        g.DrawLine(SystemPens.InactiveCaptionText, New Point(xp, 0), New Point(xp, pMarker.Height))
    End Sub

#End Region

#Region "Track-View"

    ''' <summary>
    ''' Flag for the track bitmap; set through UpdateTimeLine with TrackView, cleared in DrawTracks.
    ''' </summary>
    Private Update_Track As Boolean = True
    Private Image_Track As Image

    ''' <summary>
    ''' Tracks painted in the last track-view rebuild, in drawing order: pinned tracks first, then
    ''' the scrolled ones depth-first. GetTrackAtPoint, GetBlockAtPoint and SelectFromRect all
    ''' search it.
    ''' </summary>
    Private allVisibleTracks As New List(Of TBaseTrack)
    ''' <summary>
    ''' Total scaled height of the scrolled (not pinned) rows, expanded children included, summed by
    ''' DrawTrack and used for the vertical scroll range.
    ''' </summary>
    Private AllHeigth As Integer = 0

    Public Event OnTrackView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event OnTrackView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event OnTrackView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)


    Public Event OnTrackView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    Public Event OnTrackView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    Public Event OnTrackView_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event OnTrackView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)

    ''' <summary>
    ''' Track the pointer was last over, so OnMouseEnter and OnMouseLeave fire once per change of
    ''' row.
    ''' </summary>
    Private LastOverTrack As TBaseTrack = Nothing
    ''' <summary>
    ''' Track being dragged by its grip; set in CheckTrackDrag, read by CheckAllowDrop and
    ''' DropTrack, and cleared after a drop and on mouse down and up.
    ''' </summary>
    Private TrackToDrop As TBaseTrack

    ''' <summary>
    ''' Cached-bitmap painting as in the ruler; without a sequence nothing is drawn.
    ''' </summary>
    Private Sub Paint_Tracks(sender As Object, e As System.Windows.Forms.PaintEventArgs) Handles pTrack.Paint
        If Sequence Is Nothing Then Exit Sub
        If Update_Track = True Then
            If Image_Track Is Nothing = False Then
                Image_Track.Dispose()
                Image_Track = Nothing
            End If
            Image_Track = New Bitmap(pTrack.Width, pTrack.Height)
            Dim g As Graphics = Graphics.FromImage(Image_Track)
            DrawTracks(g)
            g.Dispose()
            BlitImage_Tracks(e.Graphics)
        Else
            If BlitImage_Tracks(e.Graphics) = False Then
                Update_Track = True
                Paint_Tracks(sender, e)
            End If
        End If
    End Sub
    Private Function BlitImage_Tracks(ByVal g As Graphics) As Boolean
        If Image_Track Is Nothing Then Return False
        g.DrawImageUnscaled(Image_Track, 0, 0)
        Return True
    End Function
    ''' <summary>
    ''' Fills the background, then draws tracks with LockOnTop at fixed positions from the top,
    ''' unaffected by scrolling. The rest are drawn below them, shifted up by the vertical scroll
    ''' value and clipped to the area under the pinned rows so they cannot cover them.
    ''' </summary>
    Private Sub DrawTracks(ByVal g As Graphics)
        Dim SolidBrush_BackColor As New SolidBrush(Color.FromArgb(25, 25, 25))
        g.FillRectangle(SolidBrush_BackColor, pTrack.DisplayRectangle)
        SolidBrush_BackColor.Dispose()

        Update_Track = False
        Dim ypos As Integer = 0
        allVisibleTracks.Clear()


        For Each Track As TBaseTrack In Tracks()
            If Track.LockOnTop = True Then
                DrawTrack(g, Track, ypos, 0)
            End If
        Next
        Dim ClipR As New Rectangle(0, ypos, pTrack.Width, pTrack.Height - ypos)
        g.SetClip(ClipR)
        ypos += VScrollBar1.Value * -1
        ' Reset after the pinned rows, so only scrollable rows count toward the scroll range.
        AllHeigth = 0
        For Each Track As TBaseTrack In Tracks()
            If Track.LockOnTop = False Then
                DrawTrack(g, Track, ypos, 0)
            End If
        Next
        g.ResetClip()
        ' The scroll maximum is the scrollable height minus the panel height plus a 60 px margin,
        ' never below 0. Example: 900 px of rows in a 500 px panel gives 460.
        Dim ScrollWert As Integer = AllHeigth - pTrack.Height + 60
        If ScrollWert < 0 Then ScrollWert = 0
        ' After ResetClip the clip bounds are the whole bitmap, so LargeChange is a tenth of the
        ' panel height.
        VScrollBar1.LargeChange = g.VisibleClipBounds.Height / 10
        VScrollBar1.Maximum = ScrollWert
    End Sub
    ''' <summary>
    ''' Draws one row and, when it is expanded, its children right after it, so rows stack
    ''' depth-first. pxTop is ByRef and advances by each scaled height, giving the next row its top;
    ''' children are indented 15 px per level. Example: height 40 at zoom 1.5 takes 60 px, so its
    ''' first child starts 60 px lower and 15 px further right.
    ''' </summary>
    Private Sub DrawTrack(ByVal g As Graphics, ByVal Track As TBaseTrack, ByRef pxTop As Integer, ByVal Level As Integer)
        'Root-Tracks
        Dim xl As Integer = 15 * Level

        Dim R As New Rectangle(xl, pxTop, pTrack.Width - xl, Track.Height * Core.TrackZoomFactor)
        ' DrawingRectangle is the rectangle every hit test uses; rows of collapsed parents are not
        ' visited and keep their last rectangle.
        Track.DrawingRectangle = R
        Track.TimeLine = Me
        Dim Visible As Boolean = True
        If R.Top > pTrack.Bottom Then Visible = False
        If R.Bottom < 0 Then Visible = False
        ' Only rows that reach the panel are painted and added to allVisibleTracks, yet every
        ' visited row still advances pxTop and AllHeigth.
        If Visible = True Then
            Track.PaintTrack(g)
            allVisibleTracks.Add(Track)
        End If
        AllHeigth += Track.Height * Core.TrackZoomFactor
        pxTop += Track.Height * Core.TrackZoomFactor

        If Track.Expandet = True Then
            For Each NestedTrack As TBaseTrack In Track._Tracks
                DrawTrack(g, NestedTrack, pxTop, Level + 1)
            Next
        End If

        ' The drop line is drawn after any children, within this row's own rectangle: 4 px below
        ' its top, at half its height, or 4 px above its bottom.
        If Track Is DropMarkerTrack = False Then Exit Sub

        Select Case DropMarkerPosition
            Case DropMarkerPositions.Top
                g.DrawLine(Pens.Green, R.Left, R.Top + 4, R.Right, R.Top + 4)
            Case DropMarkerPositions.Middle
                Dim hm As Integer = R.Height / 2
                g.DrawLine(Pens.Green, R.Left, R.Top + hm, R.Right, R.Top + hm)
            Case DropMarkerPositions.Bottom
                g.DrawLine(Pens.Green, R.Left, R.Bottom - 4, R.Right, R.Bottom - 4)
        End Select
    End Sub


    ''' <summary>
    ''' Clears any earlier drag, forwards the press to the track under the pointer, raises the
    ''' listener event, and only then checks for a drag, so track and listeners see the press first.
    ''' DoDragDrop in CheckTrackDrag runs the whole drag before it returns.
    ''' </summary>
    Private Sub picTrack_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pTrack.MouseDown
        If Sequence Is Nothing Then Exit Sub
        TrackToDrop = Nothing

        Dim Track As TBaseTrack = GetTrackAtPoint(e.Location)
        If Track Is Nothing = False Then
            Track.OnMouseDown(sender, e)
        End If
        RaiseEvent OnTrackView_MouseDown(sender, e)
        If Track Is Nothing = False Then CheckTrackDrag(Track, e)

    End Sub
    ''' <summary>
    ''' Compares with LastOverTrack to send leave to the old track and enter to the new one only
    ''' when the row under the pointer changes, then forwards the move.
    ''' </summary>
    Private Sub picTrack_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pTrack.MouseMove
        If Sequence Is Nothing Then Exit Sub
        Dim Track As TBaseTrack = GetTrackAtPoint(e.Location)
        If Track Is LastOverTrack = False Then
            If LastOverTrack Is Nothing = False Then
                LastOverTrack.OnMouseLeave(sender, New System.EventArgs)
            End If
            If Track Is Nothing = False Then
                Track.OnMouseEnter(sender, New System.EventArgs)
            End If
            LastOverTrack = Track
        End If

        If Track Is Nothing = False Then
            Track.OnMouseMove(sender, e)
        End If

        RaiseEvent OnTrackView_MouseMove(sender, e)
    End Sub
    Private Sub picTrack_MouseLeave(ByVal sender As Object, ByVal e As System.EventArgs) Handles pTrack.MouseLeave
        If LastOverTrack Is Nothing = False Then
            LastOverTrack.OnMouseLeave(sender, e)
            LastOverTrack = Nothing
        End If
    End Sub
    ''' <summary>
    ''' A release over no row deselects all blocks; TrackToDrop is cleared after listeners have run.
    ''' </summary>
    Private Sub picTrack_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pTrack.MouseUp
        If Sequence Is Nothing Then Exit Sub
        Dim Track As TBaseTrack = GetTrackAtPoint(e.Location)
        If Track Is Nothing = False Then
            Track.OnMouseUp(sender, e)
        Else
            DeSelectAllBlocks()
        End If
        RaiseEvent OnTrackView_MouseUp(sender, e)
        TrackToDrop = Nothing
    End Sub
    ''' <summary>
    ''' The wheel over the track list behaves exactly like the wheel over the block panel.
    ''' </summary>
    Private Sub picTrack_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pTrack.MouseWheel
        If Sequence Is Nothing Then Exit Sub
        picBlock_MouseWheel(sender, e)

    End Sub

    ''' <summary>
    ''' Unlike the ruler and block views, DragEnter and DragOver pass e on unchanged, so X and Y
    ''' here are screen coordinates. The drop effect is set first, so the program's handler may
    ''' still change it.
    ''' </summary>
    Private Sub picTrack_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pTrack.DragEnter
        If Sequence Is Nothing Then Exit Sub
        CheckAllowDrop(sender, e)
        RaiseEvent OnTrackView_DragEnter(sender, e)
    End Sub
    Private Sub picTrack_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pTrack.DragOver
        If Sequence Is Nothing Then Exit Sub
        CheckAllowDrop(sender, e)
        RaiseEvent OnTrackView_DragOver(sender, e)
    End Sub
    Private Sub picTrack_DragLeave(sender As Object, ByVal e As System.EventArgs) Handles pTrack.DragLeave
        If Sequence Is Nothing Then Exit Sub
        RaiseEvent OnTrackView_DragLeave(sender, e)
    End Sub
    ''' <summary>
    ''' The track move is done first; listeners then get client coordinates and see the tree already
    ''' changed.
    ''' </summary>
    Private Sub picTrack_DragDrop(sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pTrack.DragDrop
        If Sequence Is Nothing Then Exit Sub
        DropTrack(sender, e)

        Dim newP As Point = pTrack.PointToClient(New Point(e.X, e.Y))
        Dim de As New DragEventArgs(e.Data, e.KeyState, newP.X, newP.Y, e.AllowedEffect, e.Effect)
        RaiseEvent OnTrackView_DragDrop(sender, de)

    End Sub
    ''' <summary>
    ''' Clears the selection on every track returned by GetSelectedTracks; no repaint follows.
    ''' </summary>
    Public Sub DeSelectAllTracks()
        For Each Track As TBaseTrack In GetSelectedTracks()
            Track.Selected = False
        Next
    End Sub
    ''' <summary>
    ''' A drag starts only for tracks that allow it and only when the press lands in the track's
    ''' grip rectangle; the effects offered are Move and Scroll, which CheckAllowDrop uses as its
    ''' two kinds of drop.
    ''' </summary>
    Private Sub CheckTrackDrag(ByVal T As TBaseTrack, ByVal e As System.Windows.Forms.MouseEventArgs)
        If T.AllowDragDrop = False Then Exit Sub
        If T.rc_DragDropGrid.Contains(e.Location) Then
            TrackToDrop = T
            DoDragDrop(T, DragDropEffects.Move Or DragDropEffects.Scroll)

        Else
            TrackToDrop = Nothing
        End If

    End Sub
    ''' <summary>
    ''' Chooses the drop effect that DropTrack later acts on: None over the dragged track itself or
    ''' any track inside it, Move over empty space (append at root) or a container (become its
    ''' child), and Scroll over any other track (insert beside it). When no track drag is active and
    ''' the pointer is over no row, both references are Nothing, so the effect is None.
    ''' </summary>
    Private Sub CheckAllowDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
        Dim pbc As Point = pTrack.PointToClient(New Point(e.X, e.Y))
        Dim DestTrack As TBaseTrack = GetTrackAtPoint(New Point(pbc.X, pbc.Y))

        If DestTrack Is TrackToDrop Then
            e.Effect = DragDropEffects.None
            Exit Sub
        End If

        If DestTrack Is Nothing Then
            e.Effect = DragDropEffects.Move
            Exit Sub
        End If

        If CheckRecursion(DestTrack, TrackToDrop) = True Then
            e.Effect = DragDropEffects.None
        ElseIf DestTrack.IsContainer = True Then
            e.Effect = DragDropEffects.Move
        Else
            e.Effect = DragDropEffects.Scroll
        End If
    End Sub
    ''' <summary>
    ''' Walks T1's parent chain upward and returns True when T2 is one of T1's ancestors; dropping
    ''' onto such a track would place a track inside its own subtree.
    ''' </summary>
    Private Function CheckRecursion(ByVal T1 As TBaseTrack, ByVal T2 As TBaseTrack) As Boolean
        If T1.ParentTrack Is Nothing Then Return False
        If T1.ParentTrack Is T2 Then Return True
        Return CheckRecursion(T1.ParentTrack, T2)
    End Function
    ''' <summary>
    ''' Does nothing and returns False when no track drag is active or a listener cancels. Otherwise
    ''' it unlinks the dragged track from its parent's ChildTracks or from the root list, relinks it
    ''' according to the drop effect, rebuilds every view and clears the drag.
    ''' </summary>
    Private Function DropTrack(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) As Boolean
        If TrackToDrop Is Nothing Then Return False

        Dim pbc As Point = pTrack.PointToClient(New Point(e.X, e.Y))
        Dim DestTrack As TBaseTrack = GetTrackAtPoint(New Point(pbc.X, pbc.Y))

        Dim Cancel As Boolean = False
        RaiseEvent BeforeTrackDrop(TrackToDrop, DestTrack, Cancel)
        If Cancel = True Then
            Return False
        End If


        If TrackToDrop.ParentTrack Is Nothing = False Then
            TrackToDrop.ParentTrack.ChildTracks.Remove(TrackToDrop)
        ElseIf Tracks.Contains(TrackToDrop) Then
            Tracks.Remove(TrackToDrop)
        End If

        ' Index lookups happen after the track was removed, so a move inside one list lands in the
        ' right place. Example: root [A, B, C] with A dropped on the lower half of C: removal
        ' leaves [B, C], C is at index 1, A is inserted at 2, giving [B, C, A].
        If e.Effect = DragDropEffects.Scroll Then
            ' The moved track takes the destination's parent. The upper half of the destination row
            ' inserts before it; the lower half inserts after it.
            TrackToDrop.ParentTrack = DestTrack.ParentTrack
            TrackToDrop.ParentTrackGUID = If(DestTrack.ParentTrack Is Nothing, Guid.Empty, DestTrack.ParentTrack.GUID)
            If pbc.Y <= DestTrack.DrawingRectangle.Top + DestTrack.DrawingRectangle.Height / 2 Then
                If DestTrack.ParentTrack Is Nothing = False Then
                    Dim ibt As Integer = DestTrack.ParentTrack.ChildTracks.IndexOf(DestTrack)
                    DestTrack.ParentTrack.ChildTracks.Insert(ibt, TrackToDrop)
                Else
                    Tracks.Insert(Tracks.IndexOf(DestTrack), TrackToDrop)
                End If
            Else
                If DestTrack.ParentTrack Is Nothing = False Then
                    Dim iat As Integer = DestTrack.ParentTrack.ChildTracks.IndexOf(DestTrack)
                    DestTrack.ParentTrack.ChildTracks.Insert(iat + 1, TrackToDrop)
                Else
                    Tracks.Insert(Tracks.IndexOf(DestTrack) + 1, TrackToDrop)
                End If
            End If
        Else
            ' Move effect: the destination becomes the parent and the track is appended to its
            ' children, or to the root list when the drop landed below all rows. ParentTrackGUID
            ' is updated alongside ParentTrack in both branches.
            TrackToDrop.ParentTrack = DestTrack
            If DestTrack Is Nothing = False Then
                TrackToDrop.ParentTrackGUID = DestTrack.GUID
                DestTrack.ChildTracks.Add(TrackToDrop)
            Else
                TrackToDrop.ParentTrackGUID = Guid.Empty
                Tracks.Add(TrackToDrop)
            End If

        End If
        UpdateTimeLine(TimeLineViewTypes.All)
        TrackToDrop = Nothing
        Return True
    End Function


#End Region

#Region "Block Event"

    ''' <summary>
    ''' Flag for the block bitmap; set through UpdateTimeLine with BlockView, cleared in DrawBlocks.
    ''' </summary>
    Private Update_Block As Boolean = True
    Private Image_Block As Image


    ''' <summary>
    ''' Blocks drawn as ghosts in their parent track's row by DrawGhostBlocks; filled from outside.
    ''' </summary>
    Public GhostBlocks As New List(Of TBaseBlock)


    Public Event OnBlockView_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event OnBlockView_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)
    Public Event OnBlockView_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs)

    Public Event OnBlockView_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    Public Event OnBlockView_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)
    Public Event OnBlockView_DragLeave(ByVal sender As Object, ByVal e As System.EventArgs)
    Public Event OnBlockView_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs)


    ''' <summary>
    ''' Track under the press in the block panel; moves with a button held and the release go to it
    ''' even after the pointer leaves its row.
    ''' </summary>
    Dim LastTrackMouseDown As TBaseTrack

    ''' <summary>
    ''' Without a sequence, draws only the hint text. Otherwise it rebuilds when flagged, layering
    ''' background, time grid, blocks, ghost blocks, selection frame, snap lines and beat lines in
    ''' that order, so beat lines lie over everything else. Core's panel and time-line references
    ''' are refreshed on every paint.
    ''' </summary>
    Private Sub Paint_Blocks(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs) Handles pBlock.Paint
        If Sequence Is Nothing Then
            PaintTipText(sender, e)
            Exit Sub
        End If
        Core.BlockPictureBox = sender
        Core.TimeLine = Me
        If Update_Block = True Then
            If Image_Block Is Nothing = False Then
                Image_Block.Dispose()
                Image_Block = Nothing
            End If
            Image_Block = New Bitmap(pBlock.Width, pBlock.Height)
            Dim g As Graphics = Graphics.FromImage(Image_Block)
            Dim SolidBrush_BackColor As New SolidBrush(Color.FromArgb(25, 25, 25))

            g.FillRectangle(SolidBrush_BackColor, e.ClipRectangle)
            SolidBrush_BackColor.Dispose()
            DrawBlockTimeBars(g)
            DrawBlocks(g)
            DrawGhostBlocks(g)
            DrawSelectionFrame(g)
            DrawSnapLines(g)
            DrawBeatLines(g)
            g.Dispose()
            BlitImage_Blocks(e.Graphics)

        Else
            If Not BlitImage_Blocks(e.Graphics) Then
                Update_Block = True
                Paint_Blocks(sender, e)
            End If
        End If
    End Sub

    ''' <summary>
    ''' The song pointer line is drawn over the cached image at each paint.
    ''' </summary>
    Private Function BlitImage_Blocks(ByVal g As Graphics) As Boolean
        If Image_Block Is Nothing = True Then Return False
        g.DrawImageUnscaled(Image_Block, 0, 0)
        DrawSongPointerBlocks(g)
        Return True
    End Function
    Private Sub PaintTipText(ByVal sender As Object, ByVal e As System.Windows.Forms.PaintEventArgs)
        Dim sf As New StringFormat
        sf.LineAlignment = StringAlignment.Center
        sf.Alignment = StringAlignment.Center
        Dim rc As New Rectangle(0, 0, pBlock.Width, pBlock.Height)

        Dim TextBrush As New SolidBrush(Color.FromArgb(50, 50, 50))
        e.Graphics.DrawString("To open a sequence:" & vbNewLine _
                              & "- double click on a show item within the repository." & vbNewLine _
                              & "- drag & drop a show item from the repository in the top line.", _
                              Globals.Fonts.BigFont, TextBrush, rc, sf)


    End Sub
    ''' <summary>
    ''' Vertical grid lines at the ruler's major step Z, from one step left of the view to two steps
    ''' past its width, so they line up with the ruler labels.
    ''' </summary>
    Private Sub DrawBlockTimeBars(ByVal g As Graphics)
        Dim Z As Double = 1
        Dim ZFine As Double = 0.1
        GetRulerStepWidth(Z, ZFine)

        Dim StartTime As Double = Int(Core.TimeLeft / Z) * Z - Z
        Dim EndTime As Double = StartTime + Core.TimeWidth + Z * 2
        Dim GridPen As New Pen(Color.FromArgb(35, 35, 35))
        For t As Double = StartTime To EndTime Step Z
            Dim st As Single = TimeToPixel(t - Core.TimeLeft)
            g.DrawLine(GridPen, New Point(st, 0), New Point(st, pBlock.Height))
        Next
        GridPen.Dispose()
    End Sub

    ''' <summary>
    ''' Lays block rows out exactly as DrawTracks lays track rows: pinned tracks first from the top,
    ''' then the rest shifted by the vertical scroll value and clipped below the pinned ones, so
    ''' each block row faces its track row.
    ''' </summary>
    Private Sub DrawBlocks(ByVal g As Graphics)
        Core.BlockPictureBox = pBlock
        Core.TimeLine = Me
        Update_Block = False

        g.SmoothingMode = Drawing2D.SmoothingMode.Default

        Dim yp As Integer = 0

        For Each Track As TBaseTrack In Tracks()
            If Track.LockOnTop = True Then
                DrawBlocksFromTrack(g, Track, yp)
            End If
        Next
        Dim R As Rectangle
        R = New Rectangle(0, yp, pBlock.Width, pBlock.Height - yp)
        g.SetClip(R)
        yp += VScrollBar1.Value * -1
        For Each Track As TBaseTrack In Tracks()
            If Track.LockOnTop = False Then
                DrawBlocksFromTrack(g, Track, yp)
            End If
        Next

        g.ResetClip()

        ' The horizontal scroll maximum is the sequence length in pixels minus the panel width and
        ' a 100 px margin, never below 0. Example: 5000 px of sequence in an 800 px panel gives
        ' 4100.
        Dim ScrollWert As Integer = Core.TimeToPixel(Sequence.SequenceLenght)
        ScrollWert -= (pBlock.Width + 100)
        If ScrollWert < 0 Then ScrollWert = 0
        HScrollBar1.Maximum = ScrollWert
        DrawEndOfSequence(g)
    End Sub
    ''' <summary>
    ''' Uses the parent track's _BlockArea set by DrawBlocksFromTrack, so it must run after
    ''' DrawBlocks in the same rebuild. Each ghost's drawing rectangle is recomputed from its times
    ''' and it is drawn only when it overlaps the panel horizontally.
    ''' </summary>
    Private Sub DrawGhostBlocks(ByVal g As Graphics)
        For Each B As TBaseBlock In GhostBlocks

            Dim T As TBaseTrack = B.ParentTrack
            Dim x As Integer = Core.TimeToPixel(B.StartTime - Core.TimeLeft)
            Dim y As Integer = T._BlockArea.Top
            Dim w As Integer = Core.TimeToPixel(B.LengthTime)
            Dim h As Integer = T._BlockArea.Height

            B.DrawingRectangle = New Rectangle(x, y, w, h)
            Dim Vis As Boolean = True
            If B.DrawingRectangle.Right < 0 Then Vis = False
            If B.DrawingRectangle.Left > Core.BlockPictureBox.Width Then Vis = False
            If Vis = True Then
                B.PaintAsGhost(g)
            End If

        Next
    End Sub
    ''' <summary>
    ''' Stores the row's rectangle as the track's _BlockArea and paints its blocks only when the row
    ''' reaches the panel. The selected-visible list is emptied before painting, so the guide lines
    ''' drawn afterwards at the edges of its blocks reflect this paint only. Expanded children
    ''' follow depth-first, and a 2 px separator closes the row.
    ''' </summary>
    Private Sub DrawBlocksFromTrack(ByVal g As Graphics, ByVal Track As TBaseTrack, ByRef pxTop As Integer)
        Track.lstSelectedVisibleBlocks.Clear()
        Dim R As New Rectangle(0, pxTop, pBlock.Width, Int(Track.Height * Core.TrackZoomFactor))
        Track._BlockArea = R
        Dim Visible As Boolean = True
        If pxTop > pBlock.Height Then Visible = False
        If pxTop + R.Height < 0 Then Visible = False

        If Visible = True Then
            Track.PaintBlocks(g)

        End If

        Dim GuidePen As New Pen(Color.FromArgb(0, 40, 60))
        For Each B As TBaseBlock In Track.lstSelectedVisibleBlocks
            Dim xs As Integer = B.DrawingRectangle.Left
            Dim xe As Integer = B.DrawingRectangle.Right
            g.DrawLine(GuidePen, xs, 0, xs, pBlock.Height)
            g.DrawLine(GuidePen, xe, 0, xe, pBlock.Height)
        Next
        GuidePen.Dispose()

        ' pxTop is ByRef; advancing it here gives the next row, child or sibling, its top,
        ' matching DrawTrack.
        pxTop += Track.Height * Core.TrackZoomFactor

        If Track.Expandet = True Then
            For Each NestedTrack As TBaseTrack In Track._Tracks
                DrawBlocksFromTrack(g, NestedTrack, pxTop)
            Next
        End If

        Dim p As New Pen(Color.FromArgb(20, 20, 20), 2)
        g.DrawLine(p, New Point(R.X, R.Bottom), New Point(R.Right, R.Bottom))
        p.Dispose()
    End Sub

    ''' <summary>
    ''' Fills the frame with the highlight colour at alpha 150, so blocks under it stay visible.
    ''' </summary>
    Private Sub DrawSelectionFrame(ByVal g As Graphics)
        If _SelectionFrame.IsEmpty = True Then Exit Sub
        Dim sb As New SolidBrush(Color.FromArgb(150, System.Drawing.SystemColors.Highlight))
        g.FillRectangle(sb, _SelectionFrame)
        sb.Dispose()
    End Sub


    Private Sub DrawSnapLines(ByVal g As Graphics)
        For Each sp As Double In SnapPositions
            Dim xp As Integer = TimeToPixel(sp - LeftTime)
            g.DrawLine(SystemPens.HotTrack, xp, 0, xp, pBlock.Height)
        Next
    End Sub
    ''' <summary>
    ''' Draws subdivision lines first and brighter beat lines over them, from the start offset to
    ''' the sequence end. Example: 120 BPM gives a beat every 0.5 s; with BeatLine_Tackt 4 the
    ''' subdivisions are 0.125 s apart. The BPM check keeps the step from being infinite or
    ''' negative.
    ''' </summary>
    Private Sub DrawBeatLines(ByVal g As Graphics)
        If Sequence.BeatLine_Visible = False Then Exit Sub
        If Sequence.BeatLine_BeatsPerMinute <= 0 Then Exit Sub
        Dim BeatTime As Double = 60 / Sequence.BeatLine_BeatsPerMinute

        Dim PenDarkGreen As New Pen(Color.FromArgb(0, 46, 60))
        Dim pend As New Pen(Color.FromArgb(0, 66, 80))
        For t As Double = Sequence.BeatLine_StartTimeOffset To Sequence.SequenceLenght Step BeatTime / Sequence.BeatLine_Tackt
            Dim xs As Integer = TimeToPixel(t - LeftTime)
            If xs >= 0 And xs <= pBlock.Width Then
                g.DrawLine(PenDarkGreen, xs, 0, xs, pBlock.Height)
            End If
        Next
        For t As Double = Sequence.BeatLine_StartTimeOffset To Sequence.SequenceLenght Step BeatTime
            Dim xs As Integer = TimeToPixel(t - LeftTime)
            If xs >= 0 And xs <= pBlock.Width Then
                g.DrawLine(pend, xs, 0, xs, pBlock.Height)
            End If
        Next
        PenDarkGreen.Dispose()
        pend.Dispose()
    End Sub


    ''' <summary>
    ''' The press goes to the block under the pointer, then to the track row, and that row is
    ''' remembered for later moves and the release.
    ''' </summary>
    Private Sub picBlock_MouseDown(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pBlock.MouseDown

        Dim aBlock As TBaseBlock = GetBlockAtPoint(e.Location)
        If aBlock Is Nothing = False Then
            aBlock.OnMouseDown(sender, e)
        End If
        Dim aTrack As TBaseTrack = GetTrackAtPoint(e.Location)
        If aTrack Is Nothing = False Then
            aTrack.OnBlockMouseDown(sender, e)
        End If
        LastTrackMouseDown = aTrack


        RaiseEvent OnBlockView_MouseDown(sender, e)
    End Sub
    ''' <summary>
    ''' Updates the cursor and forwards the move to the block under the pointer, then to a track:
    ''' the row under the pointer when no button is held, or the row where the press happened during
    ''' a drag.
    ''' </summary>
    Private Sub picBlock_MouseMove(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pBlock.MouseMove
        _CursorTime = Core.PixelToTime(e.X) + Core.TimeLeft
        RefreshTimeLine(TimeLineViewTypes.RulerView)
        Dim aBlock As TBaseBlock = GetBlockAtPoint(e.Location)
        If aBlock Is Nothing = False Then
            aBlock.OnMouseMove(sender, e)
        End If

        If e.Button = System.Windows.Forms.MouseButtons.None Then
            Dim aTrack As TBaseTrack = GetTrackAtPoint(e.Location)
            If aTrack Is Nothing = False Then
                aTrack.OnBlockMouseMove(sender, e)
            End If
        Else
            If LastTrackMouseDown Is Nothing = False Then
                LastTrackMouseDown.OnBlockMouseMove(sender, e)
            End If
        End If


        RaiseEvent OnBlockView_MouseMove(sender, e)

        ' While a left or right button drag is outside the panel, Timer1 keeps scrolling toward
        ' the pointer; coming back inside stops it.
        If e.Button = Windows.Forms.MouseButtons.Left Or e.Button = Windows.Forms.MouseButtons.Right Then
            If pBlock.ClientRectangle.Contains(e.Location) = False Then
                Timer1.Enabled = True
                Exit Sub
            End If
            Timer1.Enabled = False
        End If
    End Sub
    ''' <summary>
    ''' After listeners handle the release, all blocks are quantized, visible tracks resorted and
    ''' snap lines cleared, then the block and ruler bitmaps are rebuilt.
    ''' </summary>
    Private Sub picBlock_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pBlock.MouseUp
        Timer1.Enabled = False

        Dim aBlock As TBaseBlock = GetBlockAtPoint(e.Location)
        If aBlock Is Nothing = False Then
            aBlock.OnMouseUp(sender, e)
        End If

        If LastTrackMouseDown Is Nothing = False Then
            LastTrackMouseDown.OnBlockMouseUp(sender, e)
        End If

        RaiseEvent OnBlockView_MouseUp(sender, e)

        Quantize()
        SortBlocks()
        SnapPositions.Clear()

        UpdateTimeLine(TimeLineViewTypes.BlockView Or TimeLineViewTypes.RulerView)
    End Sub

    Private Sub pBlock_MouseDoubleClick(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles pBlock.MouseDoubleClick
        Dim aTrack As TBaseTrack = GetTrackAtPoint(e.Location)
        If aTrack Is Nothing = False Then
            aTrack.OnBlockMouseDoubleClick(sender, e)
        End If
    End Sub

    Private Sub picBlock_DragEnter(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pBlock.DragEnter
        Dim pbc As Point = pBlock.PointToClient(New Point(e.X, e.Y))
        Dim de As New DragEventArgs(e.Data, e.KeyState, pbc.X, pbc.Y, e.AllowedEffect, e.Effect)

        RaiseEvent OnBlockView_DragEnter(sender, de)
        e.Effect = de.Effect
    End Sub
    Private Sub picBlock_DragOver(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pBlock.DragOver
        Dim pbc As Point = pBlock.PointToClient(New Point(e.X, e.Y))
        Dim de As New DragEventArgs(e.Data, e.KeyState, pbc.X, pbc.Y, e.AllowedEffect, e.Effect)

        RaiseEvent OnBlockView_DragOver(sender, de)
        e.Effect = de.Effect
    End Sub
    Private Sub picBlock_DragLeave(sender As Object, ByVal e As System.EventArgs) Handles pBlock.DragLeave
        RaiseEvent OnBlockView_DragLeave(sender, e)
    End Sub
    Private Sub picBlock_DragDrop(ByVal sender As Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles pBlock.DragDrop
        Dim pbc As Point = pBlock.PointToClient(New Point(e.X, e.Y))
        Dim de As New DragEventArgs(e.Data, e.KeyState, pbc.X, pbc.Y, e.AllowedEffect, e.Effect)


        RaiseEvent OnBlockView_DragDrop(sender, de)
        e.Effect = de.Effect
    End Sub

    ''' <summary>
    ''' Ctrl scrolls horizontally, Shift changes row height, Alt zooms time and no modifier scrolls
    ''' the rows; each branch ends by running the matching scroll handler or UpdateTimeLine, so the
    ''' views rebuild.
    ''' </summary>
    Private Sub picBlock_MouseWheel(sender As Object, e As System.Windows.Forms.MouseEventArgs) Handles pBlock.MouseWheel
        If My.Computer.Keyboard.CtrlKeyDown = True Then
            ' A notch moves by a fortieth of the visible time, converted to pixels; wheel up moves
            ' left. Example: TimeWidth 80 gives a step of 2.
            Dim fScroll As Double = Core.TimeWidth / 40
            If e.Delta > 0 Then fScroll *= -1
            Dim ScrollDX As Integer = Core.TimeToPixel(fScroll)
            Dim ScrollWert As Integer = HScrollBar1.Value + ScrollDX
            If ScrollWert < 0 Then ScrollWert = 0
            If ScrollWert > HScrollBar1.Maximum Then ScrollWert = HScrollBar1.Maximum
            HScrollBar1.Value = ScrollWert
            HScrollBar1_Scroll(HScrollBar1, Nothing)
        ElseIf My.Computer.Keyboard.ShiftKeyDown = True Then
            Dim Z As Single = 0.1
            ' Wheel up lowers the zoom by 0.1 and wheel down raises it, clamped to
            ' TrackZoom_Min..TrackZoom_Max.
            If e.Delta > 0 Then Z *= -1

            Dim NewZoom As Single = Core.TrackZoomFactor + Z
            If NewZoom < TrackZoom_Min Then NewZoom = TrackZoom_Min
            If NewZoom > TrackZoom_Max Then NewZoom = TrackZoom_Max
            Core.TrackZoomFactor = NewZoom
            VScrollBar1_Scroll(VScrollBar1, Nothing)
        ElseIf My.Computer.Keyboard.AltKeyDown = True Then
            ' Zooms by a tenth of the visible width while keeping the time under the pointer
            ' fixed: the left edge shifts by the width change times the pointer's fraction of the
            ' panel width. Example: TimeLeft 50, width 100, pointer at x 400 of 800, wheel up:
            ' width 90, change -10, TimeLeft 55; the pointer time stays 100.
            Dim AllTime As Double = Core.TimeWidth
            Dim AllTimeLeft As Double = Core.TimeLeft
            Dim OldWidth As Double = AllTime
            If e.Delta > 0 Then
                AllTime = AllTime - AllTime / 10
            Else
                AllTime = AllTime + AllTime / 10
            End If
            Dim WidthChange As Double = AllTime - OldWidth
            ' At the lower bound of 1 the left edge is kept unchanged; at the upper bound of 86400
            ' the change is recomputed from the clamped width.
            If AllTime < 1 Then AllTime = 1 : WidthChange = 0
            If AllTime > 86400 Then AllTime = 86400 : WidthChange = AllTime - OldWidth
            Dim PointerFraction As Single = 1.0F / pBlock.Width * e.X

            AllTimeLeft = AllTimeLeft - WidthChange * PointerFraction
            If AllTimeLeft < 0 Then AllTimeLeft = 0
            Core.TimeLeft = AllTimeLeft
            Core.TimeWidth = AllTime

            UpdateTimeLine(TimeLineViewTypes.BlockView Or TimeLineViewTypes.RulerView)
        Else
            ' The plain wheel scrolls rows 10 px per notch, wheel up moving toward the top,
            ' clamped to the scroll range.
            Dim ScrollDY As Integer = 10
            If e.Delta > 0 Then ScrollDY *= -1

            Dim ScrollWert As Integer = VScrollBar1.Value + ScrollDY
            If ScrollWert < 0 Then ScrollWert = 0
            If ScrollWert > VScrollBar1.Maximum Then ScrollWert = VScrollBar1.Maximum
            VScrollBar1.Value = ScrollWert
            VScrollBar1_Scroll(VScrollBar1, Nothing)
        End If

    End Sub

#End Region


    ''' <summary>
    ''' The bitmaps are sized to the panels, so any size change rebuilds every view.
    ''' </summary>
    Private Sub ViewResize(ByVal sender As Object, ByVal e As System.EventArgs) Handles pBlock.Resize
        UpdateTimeLine(TimeLineViewTypes.All)
    End Sub
    Private Sub ViewSizeChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles pBlock.SizeChanged
        UpdateTimeLine(TimeLineViewTypes.All)
    End Sub
    ''' <summary>
    ''' Vertical scrolling shifts track and block rows, so both rebuild; the ruler does not depend
    ''' on it.
    ''' </summary>
    Private Sub VScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles VScrollBar1.Scroll
        UpdateTimeLine(TimeLineViewTypes.TrackView Or TimeLineViewTypes.BlockView)
    End Sub
    ''' <summary>
    ''' The scroll bar's value is in pixels; converting it gives the new left time, and blocks and
    ''' ruler rebuild.
    ''' </summary>
    Private Sub HScrollBar1_Scroll(ByVal sender As Object, ByVal e As System.Windows.Forms.ScrollEventArgs) Handles HScrollBar1.Scroll
        Core.TimeLeft = Core.PixelToTime(HScrollBar1.Value)
        UpdateTimeLine(TimeLineViewTypes.BlockView Or TimeLineViewTypes.RulerView)
    End Sub

    ''' <summary>
    ''' Frame start as a time and a content Y (panel Y plus the scroll value when it was set), so
    ''' the start stays attached to the content while the view scrolls during a drag.
    ''' </summary>
    Dim SelFrameTime1 As Double
    Dim SelFrameY1 As Integer
    Dim SelFrameTime2 As Double
    Dim SelFrameY2 As Integer
    ''' <summary>
    ''' Last pointer position of the frame's far corner in panel pixels; Timer1_Tick recomputes the
    ''' frame from it while scrolling.
    ''' </summary>
    Private MousePoint2 As Point

    ''' <summary>
    ''' Records the frame's starting corner; call it before SelectionFrame_SetPoint2.
    ''' </summary>
    Public Sub SelectionFrame_SetPoint1(ByVal PointMouseDown As Point)
        SelFrameTime1 = Core.PixelToTime(PointMouseDown.X) + Core.TimeLeft
        SelFrameY1 = PointMouseDown.Y + VScrollBar1.Value
    End Sub
    Public Sub SelectionFrame_SetPoint2(ByVal PointMouseMove As Point)
        MousePoint2 = PointMouseMove
        CalculateSelectionFrame()
    End Sub
    ''' <summary>
    ''' Converts both corners to panel pixels with the current scroll and TimeLeft and orders them
    ''' so width and height are not negative. Example: a start at content Y 300 with scroll 100
    ''' gives panel Y 200; a pointer at Y 150 makes the frame run from 150 to 200.
    ''' </summary>
    Private Sub CalculateSelectionFrame()
        SelFrameTime2 = Core.PixelToTime(MousePoint2.X) + Core.TimeLeft
        SelFrameY2 = MousePoint2.Y

        Dim y1 As Integer = SelFrameY1 - VScrollBar1.Value
        Dim y2 As Integer = SelFrameY2
        If y1 > y2 Then
            y1 = SelFrameY2
            y2 = SelFrameY1 - VScrollBar1.Value
        End If

        Dim x1 As Integer = Core.TimeToPixel(SelFrameTime1 - Core.TimeLeft)
        Dim x2 As Integer = Core.TimeToPixel(SelFrameTime2 - Core.TimeLeft)
        If x1 > x2 Then
            Dim Swap As Integer = x1
            x1 = x2
            x2 = Swap
        End If
        _SelectionFrame = New Rectangle(x1, y1, x2 - x1, y2 - y1)
    End Sub

    ''' <summary>
    ''' Assigning Nothing yields an empty Rectangle, which stops the frame from drawing and makes
    ''' SelectionRectExist return False.
    ''' </summary>
    Public Sub SelectionFrame_Reset()
        _SelectionFrame = Nothing
    End Sub

    ''' <summary>
    ''' Runs while a button drag is outside the block panel: the frame is recomputed, then each axis
    ''' scrolls 10 px toward the pointer's side, clamped to the bar's range, through the normal
    ''' scroll handlers.
    ''' </summary>
    Private Sub Timer1_Tick(sender As Object, e As System.EventArgs) Handles Timer1.Tick
        'Scroll
        If _SelectionFrame.IsEmpty = False Then
            CalculateSelectionFrame()
        End If

        Dim Distance As Integer = 10
        Dim p As Point = pBlock.PointToClient(Control.MousePosition)

        If p.X > pBlock.Width Then
            Dim ScrollWert As Integer = HScrollBar1.Value
            ScrollWert += Distance
            If ScrollWert > HScrollBar1.Maximum Then ScrollWert = HScrollBar1.Maximum
            HScrollBar1.Value = ScrollWert
            HScrollBar1_Scroll(HScrollBar1, Nothing)
        ElseIf p.X < 0 Then
            Dim ScrollWert As Integer = HScrollBar1.Value
            ScrollWert -= Distance
            If ScrollWert < 0 Then ScrollWert = 0
            HScrollBar1.Value = ScrollWert
            HScrollBar1_Scroll(HScrollBar1, Nothing)
        End If


        If p.Y > pBlock.Height Then
            Dim ScrollWert As Integer = VScrollBar1.Value
            ScrollWert += Distance
            If ScrollWert > VScrollBar1.Maximum Then ScrollWert = VScrollBar1.Maximum
            VScrollBar1.Value = ScrollWert
            VScrollBar1_Scroll(VScrollBar1, Nothing)
        ElseIf p.Y < 0 Then
            Dim ScrollWert As Integer = VScrollBar1.Value
            ScrollWert -= Distance
            If ScrollWert < 0 Then ScrollWert = 0
            VScrollBar1.Value = ScrollWert
            VScrollBar1_Scroll(VScrollBar1, Nothing)
        End If
    End Sub

    ''' <summary>
    ''' Marks the chosen bitmaps for rebuild, then invalidates those panels. The ruler flag also
    ''' marks the marker strip.
    ''' </summary>
    Public Sub UpdateTimeLine(ByVal Type As TimeLineViewTypes)

        If Type = TimeLineViewTypes.All Then Type = TimeLineViewTypes.RulerView Or TimeLineViewTypes.BlockView Or TimeLineViewTypes.TrackView
        If (Type And TimeLineViewTypes.BlockView) = TimeLineViewTypes.BlockView Then Update_Block = True
        If (Type And TimeLineViewTypes.TrackView) = TimeLineViewTypes.TrackView Then Update_Track = True
        If (Type And TimeLineViewTypes.RulerView) = TimeLineViewTypes.RulerView Then Update_Ruler = True : Update_Marker = True

        RefreshTimeLine(Type)
    End Sub
    ''' <summary>
    ''' Only invalidates, so paints reuse the cached bitmaps and redraw just the live overlays;
    ''' RulerView invalidates both the ruler and the marker strip.
    ''' </summary>
    Public Sub RefreshTimeLine(ByVal Type As TimeLineViewTypes)
        If Type = TimeLineViewTypes.All Then Type = TimeLineViewTypes.RulerView Or TimeLineViewTypes.BlockView Or TimeLineViewTypes.TrackView

        If (Type And TimeLineViewTypes.RulerView) = TimeLineViewTypes.RulerView Then
            'Ruler
            pRuler.Invalidate()
            pMarker.Invalidate()
        End If
        If (Type And TimeLineViewTypes.BlockView) = TimeLineViewTypes.BlockView Then
            'Blocks
            pBlock.Invalidate()
        End If
        If (Type And TimeLineViewTypes.TrackView) = TimeLineViewTypes.TrackView Then
            pTrack.Invalidate()
        End If

    End Sub


    ''' <summary>
    ''' Collects selected tracks from each root track's own GetSelectedTracks; empty without a
    ''' sequence.
    ''' </summary>
    Public Function GetSelectedTracks() As List(Of TBaseTrack)
        Dim LL As New List(Of TBaseTrack)
        If Sequence Is Nothing Then Return LL
        For Each T As TBaseTrack In Sequence.TracksInHirachy
            LL.AddRange(T.GetSelectedTracks())
        Next
        Return LL
    End Function
    ''' <summary>
    ''' Gathers selected blocks from each root track, passing True to each track's lookup; the
    ''' result is a new list, so callers may change track block lists while looping over it.
    ''' </summary>
    Public Function GetSelectedBlocks() As List(Of TBaseBlock)

        Dim LB As New List(Of TBaseBlock)
        If Sequence Is Nothing = False Then
            For Each T As TBaseTrack In Sequence.TracksInHirachy
                LB.AddRange(T.GetSelectedBlocks(True))
            Next
        End If

        Return LB
    End Function
    ''' <summary>
    ''' Same walk as GetSelectedBlocks, but for every block.
    ''' </summary>
    Public Function GetAllBlocks() As List(Of TBaseBlock)

        Dim lstAllBlocks As New List(Of TBaseBlock)
        If Sequence Is Nothing = False Then
            For Each T As TBaseTrack In Sequence.TracksInHirachy
                lstAllBlocks.AddRange(T.GetAllBlocks(True))
            Next
        End If

        Return lstAllBlocks
    End Function
    ''' <summary>
    ''' Horizontal overlap filter over the blocks of GetAllVisibleTracks, based on drawing
    ''' rectangles from the last paint.
    ''' </summary>
    Public Function GetAllVisibleBlocks() As List(Of TBaseBlock)
        Dim allVisBlocks As New List(Of TBaseBlock)
        For Each V As TBaseTrack In GetAllVisibleTracks()
            For Each B As TBaseBlock In V.Blocks
                Dim Vis As Boolean = True
                If B.DrawingRectangle.Right < 0 Then Vis = False
                If B.DrawingRectangle.Left > pBlock.Width Then Vis = False
                If Vis = True Then
                    allVisBlocks.Add(B)
                End If
            Next
        Next
        Return allVisBlocks
    End Function
    ''' <summary>
    ''' Keeps tracks whose last drawing rectangle overlaps the block panel vertically and whose
    ''' direct parent, if any, is expanded; only the direct parent is checked.
    ''' </summary>
    Public Function GetAllVisibleTracks() As List(Of TBaseTrack)

        Dim lstAllTracks As List(Of TBaseTrack)
        Dim lstVisTracks As New List(Of TBaseTrack)
        If Sequence Is Nothing = False Then
            lstAllTracks = Sequence.GetAllTracks()
            For Each T As TBaseTrack In lstAllTracks
                If T.DrawingRectangle.Bottom > 0 And T.DrawingRectangle.Top < pBlock.Height Then
                    Dim Vis As Boolean = True
                    If Not T.ParentTrack Is Nothing Then
                        If T.ParentTrack.Expandet = False Then Vis = False
                    End If
                    If Vis = True Then lstVisTracks.Add(T)
                End If
            Next
        End If
        Return lstVisTracks
    End Function

    ''' <summary>
    ''' Each block is recorded with the undo manager before it leaves its track's list and is
    ''' disposed. The views are not refreshed here.
    ''' </summary>
    Public Sub DeleteSelectedBlocks()
        For Each B As TBaseBlock In GetSelectedBlocks()


            UndoRedo.UndoManager.DeleteObject(B.ParentTrack.Blocks, B)
            B.ParentTrack.Blocks.Remove(B)
            B.Dispose()
        Next
    End Sub
    Public Sub DeSelectAllBlocks()
        For Each B As TBaseBlock In GetSelectedBlocks()
            B.Selected = False
        Next
    End Sub

    Public Function SelectionRectExist() As Boolean
        Return _SelectionFrame.IsEmpty = False
    End Function
    ''' <summary>
    ''' Within one undo action, picks rows whose vertical middle lies inside the frame and selects a
    ''' block when its start or its end falls in the frame's time range. A block covering the whole
    ''' range with both ends outside it is not selected, and already selected blocks stay selected.
    ''' </summary>
    Public Sub SelectFromRect()
        UndoRedo.UndoManager.BeginAction("Selection")

        Dim t1 As Double = Core.PixelToTime(_SelectionFrame.Left) + Core.TimeLeft
        Dim t2 As Double = Core.PixelToTime(_SelectionFrame.Right) + Core.TimeLeft

        For Each T As TBaseTrack In allVisibleTracks
            Dim MiddleY As Integer = T.DrawingRectangle.Y + T.DrawingRectangle.Height / 2
            If MiddleY >= _SelectionFrame.Top And MiddleY <= _SelectionFrame.Bottom Then
                For Each B As TBaseBlock In T.Blocks
                    ' Each block's Selected state is recorded before any change, so undo restores
                    ' the earlier selection.
                    UndoRedo.UndoManager.BeforePropertyChange(B, "Selected")
                    If B.StartTime >= t1 And B.StartTime <= t2 Then
                        B.Selected = True
                    End If
                    If B.StartTime + B.LengthTime >= t1 And B.StartTime + B.LengthTime <= t2 Then
                        B.Selected = True
                    End If

                Next
            End If
        Next
        UndoRedo.UndoManager.EndAction()
    End Sub

#Region "Positions-Functions"

    Public Function TrackPointToClient(ByVal P As Point) As Point
        Return pTrack.PointToClient(P)
    End Function

    ''' <summary>
    ''' Returns the first painted row whose vertical span holds Location.Y; X is ignored. Top and
    ''' Bottom are both inclusive, so a pixel shared by adjacent rows goes to the row drawn first,
    ''' and pinned rows win over scrolled ones. Block-panel handlers call it too, since both panels
    ''' place rows at the same heights.
    ''' </summary>
    Public Function GetTrackAtPoint(ByVal Location As Point) As TBaseTrack
        If allVisibleTracks Is Nothing Then Return Nothing
        For Each Track As TBaseTrack In allVisibleTracks
            If Location.Y >= Track.DrawingRectangle.Top And Location.Y <= Track.DrawingRectangle.Bottom Then
                Return Track
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>
    ''' Finds the row first, then asks that track for its block at the point.
    ''' </summary>
    Public Function GetBlockAtPoint(ByVal Location As Point) As TBaseBlock
        If allVisibleTracks Is Nothing Then Return Nothing
        Dim Track As TBaseTrack = GetTrackAtPoint(Location)
        If Track Is Nothing = False Then
            Return Track.GetBlockAtPoint(Location)
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' Converts OnTime straight to a pixel x and asks the track for its block at that x with y 0.
    ''' </summary>
    Public Function GetBlockAtTime(ByVal Track As TBaseTrack, ByVal OnTime As Double) As TBaseBlock
        Dim x As Integer = Core.TimeToPixel(OnTime)
        Return Track.GetBlockAtPoint(New Point(x, 0))
    End Function
#End Region

    ''' <summary>
    ''' Snaps the start and length of every block to the resolution grid and stores the snapped
    ''' start in Memo_StartTime.
    ''' </summary>
    Private Sub Quantize()
        For Each B As TBaseBlock In GetAllBlocks()
            B.StartTime = Core.GetQuantizeTime(_Resolution, B.StartTime)
            B.Memo_StartTime = B.StartTime
            B.LengthTime = Core.GetQuantizeTime(_Resolution, B.LengthTime)
        Next
    End Sub

    ''' <summary>
    ''' Only tracks returned by GetAllVisibleTracks are resorted.
    ''' </summary>
    Private Sub SortBlocks()
        For Each VT As TBaseTrack In GetAllVisibleTracks()
            VT.SortBlocks()
        Next

    End Sub

#Region "Properties"
    Public Function PixelToTime(ByVal px As Integer) As Double
        Return Core.PixelToTime(px)
    End Function
    Public Function TimeToPixel(ByVal t As Double) As Integer
        Return Core.TimeToPixel(t)
    End Function

    ''' <summary>
    ''' Forwards to Core; setting does not repaint.
    ''' </summary>
    Public Property LeftTime As Double
        Get
            Return Core.TimeLeft
        End Get
        Set(ByVal value As Double)
            Core.TimeLeft = value
        End Set
    End Property
    Public Property WidthTime() As Double
        Get
            Return Core.TimeWidth
        End Get
        Set(ByVal value As Double)
            Core.TimeWidth = value
        End Set
    End Property
    Public ReadOnly Property WidthBlockPixel As Integer
        Get
            Return pBlock.Width
        End Get
    End Property

    ''' <summary>
    ''' Setting the resolution re-quantizes every block at once but does not repaint.
    ''' </summary>
    Public Property Resolution() As Globals.TimeCodeResolution
        Get
            Return _Resolution
        End Get
        Set(ByVal value As Globals.TimeCodeResolution)
            _Resolution = value
            Quantize()
        End Set
    End Property


    ''' <summary>
    ''' Darkens everything right of the sequence end with black at alpha 150; nothing is drawn when
    ''' the end lies at or past the right edge. Ruler, marker strip and block panel all use it.
    ''' </summary>
    Private Sub DrawEndOfSequence(ByVal g As Graphics)
        If Sequence Is Nothing Then Exit Sub
        Dim EndOfSeq As Double = Sequence.SequenceLenght
        If EndOfSeq >= LeftTime + PixelToTime(pBlock.Width) Then Exit Sub
        Dim x As Integer = TimeToPixel(EndOfSeq - LeftTime)
        Dim r As New Rectangle(x, 0, g.VisibleClipBounds.Width - x, g.VisibleClipBounds.Height)
        Dim SolidBrush_BackColor As New SolidBrush(Color.FromArgb(150, 0, 0, 0))
        g.FillRectangle(SolidBrush_BackColor, r)
        SolidBrush_BackColor.Dispose()
    End Sub
    ''' <summary>
    ''' Draws the end as a dark and a light one-pixel line side by side, leaving 1 px at top and
    ''' bottom; skipped when the end is off the strip.
    ''' </summary>
    Private Sub DrawEndOfSequenceMarkerButton(ByVal g As Graphics)
        If Sequence Is Nothing Then Exit Sub
        Dim x As Integer = TimeToPixel(Sequence.SequenceLenght - LeftTime)
        If x < 0 Then Exit Sub
        If x > g.VisibleClipBounds.Width Then Exit Sub
        Dim d As Integer = 1
        Dim PenDark As New Pen(Color.FromArgb(0, 80, 155))
        Dim PenLight As New Pen(Color.FromArgb(0, 180, 255))
        g.DrawLine(PenDark, New Point(x - 1, d), New Point(x - 1, g.VisibleClipBounds.Height - d))
        g.DrawLine(PenLight, New Point(x, d), New Point(x, g.VisibleClipBounds.Height - d))
        PenDark.Dispose()
        PenLight.Dispose()
    End Sub


    ''' <summary>
    ''' True when the pointer is within 2 px of the sequence end, a 5 px wide hit zone; always False
    ''' while playing or recording.
    ''' </summary>
    Public Function CheckMouseOverEndOfSequenceMarker(MousePixel As Point) As Boolean
        If Sequence Is Nothing Then Return False
        If Sequence.GetState = TBaseSequence.SequencePlayStates.Play Then Return False
        If Sequence.GetState = TBaseSequence.SequencePlayStates.Recording Then Return False

        Dim x As Integer = TimeToPixel(Sequence.SequenceLenght - LeftTime)
        If MousePixel.X >= x - 2 And MousePixel.X <= x + 2 Then
            Return True
        Else
            Return False
        End If
    End Function


#End Region


End Class
