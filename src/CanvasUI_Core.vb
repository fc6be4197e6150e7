Namespace CanvasUI_Core

    ''' <summary>
    ''' Where canvas context menus open.
    ''' </summary>
    Public Module MouseCoordinateBridge

        ''' <summary>
        ''' The mouse position in screen coordinates, as ContextMenuStrip.Show expects it.
        ''' </summary>
        Public Function GetScreenMousePositionRelativeTo(form As Form1) As Point
            Return Cursor.Position
        End Function

    End Module

    ''' <summary>
    ''' A cross click that waits to start a drawing sequence at its snap target.
    ''' </summary>
    Public Module PendingCrossClickHandler

        Public Class PendingCrossClick
            Public Property SnapTargetLocation As PointF
        End Class

        ''' <summary>
        ''' Nothing while no cross click is pending.
        ''' </summary>
        Public Property PendingCross As PendingCrossClick

        Public ReadOnly Property HasPendingCross As Boolean
            Get
                Return PendingCross IsNot Nothing
            End Get
        End Property

    End Module

End Namespace
