''' <summary>
''' Base of the blocks that a track holds. Times are in seconds; DrawingRectangle is set by whoever
''' paints the block.
''' </summary>
Public MustInherit Class TBaseBlock
    Inherits Globals.TBaseShowTime
    Implements IDisposable

    Public StartTime As Double
    Public LengthTime As Double
    Public Memo_StartTime As Double
    Public Selected As Boolean = False
    Public DrawingRectangle As Rectangle
    Public ParentTrack As TBaseTrack

    Public Function Contains(p As Point) As Boolean
        Return DrawingRectangle.Contains(p)
    End Function

    Public Overridable Sub OnMouseDown(sender As Object, e As MouseEventArgs)

    End Sub
    Public Overridable Sub OnMouseMove(sender As Object, e As MouseEventArgs)

    End Sub
    Public Overridable Sub OnMouseUp(sender As Object, e As MouseEventArgs)

    End Sub

    ''' <summary>
    ''' Draws the block see-through in its DrawingRectangle, in its ParentTrack's colours.
    ''' </summary>
    Public Overridable Sub PaintAsGhost(g As Graphics)
        Using Fill As New SolidBrush(Color.FromArgb(90, ParentTrack.TrackColor)), Border As New Pen(Color.FromArgb(160, ParentTrack.pen_blk_border.Color))
            g.FillRectangle(Fill, DrawingRectangle)
            g.DrawRectangle(Border, DrawingRectangle)
        End Using
    End Sub

    ''' <summary>
    ''' Called by the track after it rebuilt its block brushes and pens.
    ''' </summary>
    Public Overridable Sub UpdateAfterLoad()

    End Sub

    Protected Overridable Sub Dispose(disposing As Boolean)

    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
    End Sub
End Class
