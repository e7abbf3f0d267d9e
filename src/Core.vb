''' <summary>
''' The state that the panels of the timeline share: the control, the block view whose width in
''' pixels shows TimeWidth seconds, the time at its left edge and the track height zoom.
''' </summary>
Public Module Core
    Public TimeLine As TimeLineControl
    Public BlockPictureBox As Control
    Public TimeLeft As Double = 0
    Public TimeWidth As Double = 60
    Public TrackZoomFactor As Single = 1

    Public Function TimeToPixel(t As Double) As Integer
        Return CInt(t * BlockPictureBox.Width / TimeWidth)
    End Function

    Public Function PixelToTime(px As Integer) As Double
        Return px * TimeWidth / BlockPictureBox.Width
    End Function

    ''' <summary>
    ''' t rounded to a multiple of 1/Resolution s; TimeLineControl.Quantize rounds the blocks with it.
    ''' </summary>
    Public Function GetQuantizeTime(Resolution As Globals.TimeCodeResolution, t As Double) As Double
        Return Math.Round(t * Resolution) / Resolution
    End Function

    Public Function TimeToTimeCodeString(t As Double) As String
        Return New Globals.TTimeCode(t, TimeLine.Resolution).ToString()
    End Function
End Module
