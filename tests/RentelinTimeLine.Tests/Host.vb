<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class TestSequence
    Inherits TBaseSequence
End Class

Public Class TestTrack
    Inherits TBaseTrack
    Public Sub New(Sequence As TBaseSequence, Name As String)
        MyBase.New(Sequence)
        Me.Name = Name
    End Sub
End Class

Public Class TestBlock
    Inherits TBaseBlock
    Public Disposed As Boolean = False
    Protected Overrides Sub Dispose(disposing As Boolean)
        Disposed = True
    End Sub
End Class

''' <summary>
''' A form holding a TimeLineControl, as a program joins it, with the sequence: A (a container
''' with A1 and A2), B and C, each 24 px high, so that row i spans 24*i to 24*i+24.
''' </summary>
Public Class Host
    Implements IDisposable
    Public Form As New Form
    Public TL As New TimeLineControl With {.Dock = DockStyle.Fill}
    Public Seq As New TestSequence With {.SequenceLenght = 300}
    Public A, A1, A2, B, C As TestTrack

    Public Sub New()
        Core.TimeLeft = 0 : Core.TimeWidth = 60 : Core.TrackZoomFactor = 1
        A = New TestTrack(Seq, "A") With {.IsContainer = True}
        A1 = New TestTrack(Seq, "A1") : A2 = New TestTrack(Seq, "A2")
        B = New TestTrack(Seq, "B") : C = New TestTrack(Seq, "C")
        A.AddTrack(A1) : A.AddTrack(A2)
        Seq.TracksInHirachy.AddRange({A, B, C})
        Form.ClientSize = New Size(1000, 400)
        Form.Controls.Add(TL)
        Form.Show()
        TL.Init(Seq)
        PaintAll()
    End Sub

    Public Shared Function Row(i As Integer) As Integer
        Return 24 * i + 12
    End Function

    Public Sub Fire(c As Control, Name As String, e As EventArgs)
        c.GetType().GetMethod(Name, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, {e.GetType()}, Nothing).Invoke(c, {e})
    End Sub

    Public Sub Mouse(c As Control, Name As String, X As Integer, Y As Integer, Optional Delta As Integer = 0)
        Fire(c, Name, New MouseEventArgs(MouseButtons.Left, 1, X, Y, Delta))
    End Sub

    Public Sub Click(c As Control, X As Integer, Y As Integer)
        Mouse(c, "OnMouseDown", X, Y)
        Mouse(c, "OnMouseUp", X, Y)
    End Sub

    ''' <summary>
    ''' Paints the panel through its own Paint handler into a bitmap, which it returns.
    ''' </summary>
    Public Function Paint(c As Control) As Bitmap
        Dim bmp As New Bitmap(c.Width, c.Height)
        Using g = Graphics.FromImage(bmp)
            Fire(c, "OnPaint", New PaintEventArgs(g, New Rectangle(0, 0, c.Width, c.Height)))
        End Using
        Return bmp
    End Function

    Public Sub PaintAll()
        TL.UpdateTimeLine(TimeLineControl.TimeLineViewTypes.All)
        For Each c As Control In {TL.pTrack, TL.pBlock, TL.pRuler, TL.pMarker}
            Paint(c).Dispose()
        Next
    End Sub

    ''' <summary>
    ''' Makes every track 100 px high, so that the track view can scroll.
    ''' </summary>
    Public Sub TallTracks()
        For Each t In Seq.GetAllTracks()
            t.Height = 100
        Next
        PaintAll()
    End Sub

    ''' <summary>
    ''' Holds a modifier key on the X display (xdotool) while the action runs.
    ''' </summary>
    Public Sub WithKey(Key As String, Action As Action)
        Dim p As Point = TL.pBlock.PointToScreen(New Point(10, 10))
        Xdotool("mousemove " & p.X & " " & p.Y & " keydown " & Key)
        Try
            Action()
        Finally
            Xdotool("keyup " & Key)
        End Try
    End Sub

    Private Sub Xdotool(Args As String)
        Process.Start("xdotool", Args).WaitForExit()
        For i As Integer = 1 To 20
            Application.DoEvents()
            Threading.Thread.Sleep(10)
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Form.Dispose()
    End Sub
End Class
