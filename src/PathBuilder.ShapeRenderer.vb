' =====================================================================
' File: PathBuilder.ShapeRenderer.vb
' Purpose: Improved shape rendering with simplified hover logic
' =====================================================================

Option Strict On
Option Explicit On
Option Infer On

Imports System.Drawing.Drawing2D
Imports System.Collections.Generic

Public Module ShapeRenderer
    '─────────────────────────────────────────────────────────────
    '  Constants
    '─────────────────────────────────────────────────────────────
    Private Const HitTestWidth As Single = 1.0F      ' 1 screen pixel extra for hit-test

    '─────────────────────────────────────────────────────────────
    ' DrawCompletedShapes – MAIN ENTRY POINT  (renamed)
    '─────────────────────────────────────────────────────────────
    ' Parameters updated for the shapeUnderMouse refactor
    Public Sub DrawCompletedShapes(ctx As RenderContext,
                               completedShapes As IReadOnlyList(Of PolylineShape))

        ' An empty list returns before any pens are fetched or changed.
        If completedShapes.Count = 0 Then Return

        ' Unified hovered shape reference
        Dim hovered As PolylineShape = InteractionState.HoveredShape

        Dim standardWidth As Single = ctx.StandardPenWidth()
        Dim hitWidth As Single = ctx.ToWorld(3.0F)

        ' Use cached pens for performance during rapid drag operations
        Dim completedPen As Pen = GdiCache.GetPen(COMPLETED_COLOR, standardWidth, Drawing2D.DashStyle.Solid, Drawing2D.LineJoin.Round)
        Dim normalPen As Pen = GdiCache.GetPen(ANCHOR_COLOR, standardWidth, Drawing2D.DashStyle.Solid, Drawing2D.LineJoin.Round)
        Dim hoverPen As Pen = GdiCache.GetPen(Color.LightSkyBlue, hitWidth, Drawing2D.DashStyle.Solid, Drawing2D.LineJoin.Round)

        ' The caps are set on every call, so the cached pens always draw with round ends here.
        completedPen.StartCap = LineCap.Round : completedPen.EndCap = LineCap.Round
        normalPen.StartCap = LineCap.Round : normalPen.EndCap = LineCap.Round
        hoverPen.StartCap = LineCap.Round : hoverPen.EndCap = LineCap.Round

        For Each s In completedShapes

            ' Viewport culling for completed shapes
            If Not ViewportCulling.IsVisible(CalculateShapeBounds(s)) Then GoTo Continue_

            Dim pen As Pen

            '------------------------------------------------------------------
            ' HOVER FEEDBACK - simplified approach:
            '  1) If the shape is currently hovered (InteractionState.HoveredShape),
            '     we draw it with the "hoverPen" (unless it's selected).
            '  2) That's it. No need for redundant flags.
            '------------------------------------------------------------------
            If s Is hovered AndAlso Not SelectionManager.IsShapeSelected(s) Then
                pen = hoverPen
            Else
                ' Only Completed shapes use completedPen. Editable and every other state use
                ' normalPen.
                Select Case s.State
                    Case ShapeState.Editable
                        pen = normalPen
                    Case ShapeState.Completed
                        pen = completedPen
                    Case Else
                        pen = normalPen
                End Select
            End If

            DrawShapeToGdiPlus(ctx, s, pen)

Continue_:   ' Skip invisible shapes
        Next
    End Sub

    Private Sub DrawShapeToGdiPlus(ctx As RenderContext,
                             s As PolylineShape,
                             pen As Pen)

        If s Is Nothing Then Exit Sub

        ' This call will be "free" when figures were built by the Vertex-Modified method.
        Dim gp As GraphicsPath = GraphicsPathCache.GetPath(s, ctx.Model)

        ctx.G.DrawPath(pen, gp)
    End Sub

End Module
