''' <summary>
''' A button in a track row. Its square is LeftPosition to LeftPosition + Size, centred in the
''' height of the track's DrawingRectangle. DrawButton keeps the states it is given, and a press
''' and a release on the same enabled button raise Click.
''' </summary>
Public Class TTrackButton
    Public Image As Image
    Public ImageChecked As Image
    Public CheckedBackgroundColor As Color
    Public CheckButton As Boolean = False
    Public Checked As Boolean = False
    Public Size As Integer = 16
    Public LeftPosition As Integer
    Public Event Click(Sender As Object)

    Private Track As TBaseTrack
    Private Enabled As Boolean = True
    Private Intermediate As Boolean = False
    Private Pressed As Boolean = False
    Private Hover As Boolean = False

    Public Sub New(Track As TBaseTrack)
        Me.Track = Track
    End Sub

    Private Function Bounds() As Rectangle
        Dim r As Rectangle = Track.DrawingRectangle
        Return New Rectangle(LeftPosition, r.Y + (r.Height - Size) \ 2, Size, Size)
    End Function

    Public Sub DrawButton(g As Graphics, Font As Font, Checked As Boolean, Enabled As Boolean, Intermediate As Boolean)
        Me.Checked = Checked
        Me.Enabled = Enabled
        Me.Intermediate = Intermediate
        Dim rc As Rectangle = Bounds()
        If Checked Then
            Using b As New SolidBrush(CheckedBackgroundColor)
                g.FillRectangle(b, rc)
            End Using
        ElseIf Hover And Enabled Then
            Using b As New SolidBrush(Color.FromArgb(60, Color.White))
                g.FillRectangle(b, rc)
            End Using
        End If
        Dim img As Image = If(Checked AndAlso ImageChecked IsNot Nothing, ImageChecked, Image)
        If img IsNot Nothing Then
            If Enabled Then
                g.DrawImage(img, rc)
            Else
                ControlPaint.DrawImageDisabled(g, img, rc.X, rc.Y, Color.Transparent)
            End If
        End If
        ' A child track has the state: a bar in the checked colour along the bottom edge.
        If Not Checked And Intermediate Then
            Using b As New SolidBrush(CheckedBackgroundColor)
                g.FillRectangle(b, rc.X, rc.Bottom - 4, rc.Width, 4)
            End Using
        End If
        g.DrawRectangle(If(Enabled, Pens.Gray, Pens.DimGray), rc)
    End Sub

    Public Sub MouseDown(e As MouseEventArgs)
        Pressed = Bounds().Contains(e.Location)
    End Sub

    Public Sub MouseUp(e As MouseEventArgs)
        Dim Clicked As Boolean = Pressed And Enabled And Bounds().Contains(e.Location)
        Pressed = False
        If Not Clicked Then Exit Sub
        If CheckButton Then Checked = Not Checked
        RaiseEvent Click(Me)
    End Sub

    Public Sub MouseMove(e As MouseEventArgs)
        SetHover(Bounds().Contains(e.Location))
    End Sub

    Public Sub MouseLeave(e As EventArgs)
        SetHover(False)
    End Sub

    Private Sub SetHover(Value As Boolean)
        If Value = Hover Then Exit Sub
        Hover = Value
        Track.TimeLine.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.TrackView)
    End Sub
End Class
