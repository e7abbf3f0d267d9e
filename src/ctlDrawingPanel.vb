''' <summary>
''' A panel that the timeline paints itself, double-buffered and repainted when resized. It takes
''' the focus when the pointer enters it: the wheel goes to the focused control (under Mono too).
''' </summary>
Public Class ctlDrawingPanel
    Inherits Panel

    Public Sub New()
        SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or
                 ControlStyles.ResizeRedraw Or ControlStyles.Selectable, True)
    End Sub

    Protected Overrides Sub OnMouseEnter(e As EventArgs)
        MyBase.OnMouseEnter(e)
        Focus()
    End Sub
End Class
