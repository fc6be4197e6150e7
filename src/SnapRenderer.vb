''' <summary>
''' Zeichnet die Fangmarkierung an einem Fangpunkt.
''' </summary>
Public Module SnapRenderer

    ''' <summary>
    ''' These sizes are in screen pixels and are converted with ctx.ToWorld on each draw, so the
    ''' marker keeps the same on-screen size at any zoom.
    ''' </summary>
    Private Const OuterRingSize As Single = 14.0F
    Private Const InnerDotSize As Single = 4.0F
    Private Const CrossArmLength As Single = 8.0F

    ''' <summary>
    ''' Nothing is drawn when snapPoint has no value; the color defaults to magenta when customColor
    ''' is not given.
    ''' </summary>
    Public Sub DrawSnappingIndicator(ctx As RenderContext, snapPoint As PointF?, Optional customColor As Color? = Nothing)
        If snapPoint.HasValue Then
            Dim indicatorColor = If(customColor.HasValue, customColor.Value, Color.Magenta)
            Dim outerSize = ctx.ToWorld(OuterRingSize)
            Dim innerSize = ctx.ToWorld(InnerDotSize)
            Dim armLength = ctx.ToWorld(CrossArmLength)
            Dim penWidth = ctx.FinePenWidth()
            Dim x = snapPoint.Value.X
            Dim y = snapPoint.Value.Y
            Dim indicatorPen = GdiCache.GetPen(indicatorColor, penWidth)
            Dim fillBrush = GdiCache.GetBrush(Color.White)
            GdiCache.GetBrush(indicatorColor)

            ' Innerer Punkt
            ctx.G.FillEllipse(fillBrush, x - innerSize / 2, y - innerSize / 2, innerSize, innerSize)
            ctx.G.DrawEllipse(indicatorPen, x - innerSize / 2, y - innerSize / 2, innerSize, innerSize)
            ' Äußerer Ring
            ctx.G.DrawEllipse(indicatorPen, x - outerSize / 2, y - outerSize / 2, outerSize, outerSize)
            ' Fadenkreuz
            ctx.G.DrawLine(indicatorPen, x - armLength, y, x - innerSize, y)
            ctx.G.DrawLine(indicatorPen, x + innerSize, y, x + armLength, y)
            ctx.G.DrawLine(indicatorPen, x, y - armLength, x, y - innerSize)
            ctx.G.DrawLine(indicatorPen, x, y + innerSize, x, y + armLength)
        End If
    End Sub
End Module
