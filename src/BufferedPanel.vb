''' <summary>
''' Panel that does its own painting, with all painting in the paint message, double buffering, and
''' a repaint on every resize.
''' </summary>
Public Class BufferedPanel
    Inherits Panel

    Public Sub New()
        SetStyle(ControlStyles.UserPaint, True)

        ' EXPERIMENTAL: These might reduce flickering.
        SetStyle(ControlStyles.AllPaintingInWmPaint, True)
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)
        SetStyle(ControlStyles.ResizeRedraw, True)

        ' Applies the style flags set above to the control so that they take effect.
        UpdateStyles()
    End Sub

End Class
