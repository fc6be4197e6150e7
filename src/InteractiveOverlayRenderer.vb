' Draws the edit-mode overlays onto the world-space graphics. When the inspector is visible, a
' translucent anchor circle is drawn at each vertex of the completed shapes, except
' bend-connection vertices. In snap mode, outside the drawing phase, blue-filled node circles are
' drawn on the hovered shape. Both overlays are gated by LevelOfDetail.ShouldRenderVertexHandles.
' Sizes are given in screen pixels and converted with ctx.ToWorld, so handles keep the same
' on-screen size at any zoom. Pens and brushes come from GdiCache and are not disposed here.
Imports System.Windows.Forms
Imports System.Runtime.InteropServices

Public Module InteractiveOverlayRenderer

    Private Const AnchorHandleSize As Single = 8.0F
    Private Const HoveredNodeSize As Single = 8.0F

    Public Sub DrawEditModeOverlays(ctx As RenderContext, isInspectorVisible As Boolean, completedDrawings As IReadOnlyList(Of PolylineShape), form As Form1)
        ' Anchors need both an existing inspector control and a detail level that allows vertex
        ' handles; isInspectorVisible is checked again inside DrawVertexHandles.
        If form.InspectorControl IsNot Nothing AndAlso LevelOfDetail.ShouldRenderVertexHandles() Then
            DrawVertexHandles(ctx, isInspectorVisible, completedDrawings)
        End If
    End Sub

    Private Sub DrawVertexHandles(ctx As RenderContext, isInspectorVisible As Boolean, completedDrawings As IReadOnlyList(Of PolylineShape))
        If isInspectorVisible Then
            ' The 8 px handle becomes a world length, and half of it centres the circle on the
            ' vertex position. At zoom 2, for example, the size is 4 world units and the offset is
            ' 2.
            Dim anchorSize = ctx.ToWorld(AnchorHandleSize)
            Dim Offset = anchorSize / 2
            Dim anchorPen = GdiCache.GetPen(RenderingConstants.ANCHOR_COLOR, ctx.FinePenWidth())
            Dim anchorBrush = GdiCache.GetBrush(RenderingConstants.WithAlpha(Color.LightGray, 100))

            For Each shape In completedDrawings
                For Each v In shape.Vertices
                    ' --- START: Skip anchor rendering for bend connection vertices ---
                    If v.IsBendConnection Then Continue For
                    ' --- ENDE: Skip anchor rendering for bend connection vertices ---
                    ctx.G.FillEllipse(anchorBrush, v.Position.X - Offset, v.Position.Y - Offset, anchorSize, anchorSize)
                    ctx.G.DrawEllipse(anchorPen, v.Position.X - Offset, v.Position.Y - Offset, anchorSize, anchorSize)
                Next
            Next
        End If
    End Sub
    Public Sub DrawHoveredShapeNodes(ctx As RenderContext, isInSnapMode As Boolean)
        If LevelOfDetail.ShouldRenderVertexHandles() Then
            ' Hover nodes appear only while snapping and never during the drawing phase, so the
            ' shape being drawn does not get node circles.
            If isInSnapMode AndAlso InteractionState.Phase <> InteractionPhase.Drawing AndAlso InteractionState.HoveredShape IsNot Nothing Then
                Dim nodeSize = ctx.ToWorld(HoveredNodeSize)
                Dim nodeOffset = nodeSize / 2
                Dim nodeBrush = GdiCache.GetBrush(Color.FromArgb(180, 70, 130, 255))
                Dim nodePen = GdiCache.GetPen(Color.White, ctx.StandardPenWidth())
                For Each v In InteractionState.HoveredShape.Vertices
                    ctx.G.DrawEllipse(nodePen, v.Position.X - nodeOffset, v.Position.Y - nodeOffset, nodeSize, nodeSize)
                    ctx.G.FillEllipse(nodeBrush, v.Position.X - nodeOffset, v.Position.Y - nodeOffset, nodeSize, nodeSize)
                Next
            End If
        End If
    End Sub
End Module
