' Marks each click point of the context's model with a red plus sign, drawn as two strokes with a
' 2-wide pen from GdiCache. Nothing is drawn when there is no model or it has no points.
Option Strict On
Option Explicit On
Option Infer Off

Public Module ClickPointRenderer

    Private Const CLICK_POINT_SIZE As Single = 5

    ''' <summary>
    ''' Draws click positions as red crosses (+ shape).
    ''' </summary>
    Public Sub DrawClickCrosses(ctx As RenderContext)

        If ctx.Model IsNot Nothing AndAlso ctx.Model.ClickPoints.Count > 0 Then

            Dim clickPen As Pen = GdiCache.GetPen(RenderingConstants.ERROR_COLOR, 2.0F)

            For Each clickPoint As PointF In ctx.Model.ClickPoints
                ' Each stroke reaches CLICK_POINT_SIZE either side of the point, so a point at
                ' (20, 40) gets a horizontal stroke from x 15 to 25.
                ctx.G.DrawLine(clickPen, clickPoint.X - CLICK_POINT_SIZE, clickPoint.Y, clickPoint.X + CLICK_POINT_SIZE, clickPoint.Y)
                ctx.G.DrawLine(clickPen, clickPoint.X, clickPoint.Y - CLICK_POINT_SIZE, clickPoint.X, clickPoint.Y + CLICK_POINT_SIZE)
            Next

        End If

    End Sub

End Module
