Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Linq

''' <summary>
''' A drag from the selection onto another shape creates anchors to it.
''' </summary>
Public Class AnchorDragHandler
    Implements IDragHandler

    Private ReadOnly _sourceShapes As List(Of PolylineShape)
    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _dragStartPos As PointF
    Private _dragEndPos As PointF

    ''' <summary>
    ''' The drag start position only seeds the end point. The arrow always starts at the centre of
    ''' the selection bounds, computed once here.
    ''' </summary>
    Public Sub New(sourceShapes As List(Of PolylineShape), dragStartWorldPos As PointF, drawingModel As DrawingModel)
        Me._sourceShapes = sourceShapes
        Me._drawingModel = drawingModel
        Me._dragEndPos = dragStartWorldPos ' Initialize to start position
        ' Calculate center point of selection bounds for arrow start
        Dim bounds = SelectionManager.GetOverallSelectionBounds()
        Me._dragStartPos = New PointF(bounds.Left + bounds.Width / 2, bounds.Top + bounds.Height / 2)
    End Sub

    Public Sub HandleDragMove(form As Form1, currentMousePos As PointF) Implements IDragHandler.HandleDragMove
        ' Track the current mouse position as the end position
        _dragEndPos = currentMousePos
    End Sub

    ''' <summary>
    ''' Returns Nothing, so no command is made, when no shape is hit or the hit shape is one of the
    ''' sources.
    ''' </summary>
    Public Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand Implements IDragHandler.FinalizeDrag
        ' Get the target shape first
        Dim zoomFactor As Single = ViewManager.GetZoomFactor()
        Dim hitTolerance As Single = 5.0F / zoomFactor
        Dim targetShape = HitTestManager.HitTestShape(_drawingModel, endMousePos, hitTolerance)

        ' Validate that we have a target shape
        If targetShape Is Nothing Then
            Return Nothing
        End If

        ' Check if the target shape is in the source shapes list (prevent anchoring to itself)
        If _sourceShapes.Contains(targetShape) Then
            Return Nothing
        End If

        ' Create and return the CreateAnchorsCommand
        Return New CreateAnchorsCommand(_drawingModel, targetShape, _sourceShapes)
    End Function

    Public Sub RenderPreview(ctx As RenderContext, form As Form1) Implements IDragHandler.RenderPreview
        ' Draw a line from center of selection to current mouse position
        Dim arrowPen As Pen = GdiCache.GetPen(Color.DarkOrchid, ctx.StandardPenWidth(), DashStyle.Dash)
        ctx.G.DrawLine(arrowPen, _dragStartPos, _dragEndPos)

        ' Draw a small indicator at the current mouse position
        Dim indicatorFont As Font = GdiCache.GetFont(TextResources.IconFontName(), ctx.IconFontSize(), FontStyle.Regular)
        Dim indicatorBrush As SolidBrush = GdiCache.GetBrush(Color.DarkOrchid)
        ' The glyph's top-left corner is placed at the cursor.
        ctx.G.DrawString(TextResources.AnchorGlyph(), indicatorFont, indicatorBrush, _dragEndPos)
    End Sub

End Class
