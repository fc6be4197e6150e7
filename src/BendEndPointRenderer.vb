' Marks each bend end point of the context's model with a green plus sign, drawn as two strokes
' with a 2.5-wide pen from GdiCache. Nothing is drawn when there is no model or it has no points.
Option Strict On
Option Explicit On
Option Infer Off

Public Module BendEndPointRenderer

    Private Const BEND_END_SIZE As Single = 5

    ''' <summary>
    ''' Draws bend end points as green crosses (+ shape).
    ''' </summary>
    Public Sub DrawBendEndCrosses(ctx As RenderContext)

        If ctx.Model IsNot Nothing AndAlso ctx.Model.BendEndPoints.Count > 0 Then

            Dim bendEndPen As Pen = GdiCache.GetPen(RenderingConstants.SUCCESS_COLOR, 2.5F)

            For Each bendEndPoint As PointF In ctx.Model.BendEndPoints
                ' Each stroke reaches BEND_END_SIZE either side of the point, so a point at (100,
                ' 50) gets a horizontal stroke from x 95 to 105.
                ctx.G.DrawLine(bendEndPen, bendEndPoint.X - BEND_END_SIZE, bendEndPoint.Y, bendEndPoint.X + BEND_END_SIZE, bendEndPoint.Y)
                ctx.G.DrawLine(bendEndPen, bendEndPoint.X, bendEndPoint.Y - BEND_END_SIZE, bendEndPoint.X, bendEndPoint.Y + BEND_END_SIZE)
            Next

        End If

    End Sub

End Module
