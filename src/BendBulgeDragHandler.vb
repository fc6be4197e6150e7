Imports System.Drawing
Imports System.Drawing.Drawing2D


''' <summary>
''' Dragging a bend handle changes the corner's bulge factor. The model is edited live and restored
''' before the command is returned.
''' </summary>
Public Class BendBulgeDragHandler
    Implements IDragHandler

    Private ReadOnly _draggedHandle As Vertex
    Private ReadOnly _drawingModel As DrawingModel
    Private ReadOnly _originalBulgeFactor As Single
    Private ReadOnly _originalTangentDistance As Single
    Private ReadOnly _parentShape As PolylineShape

    ' Throttling for real-time measurement updates during drag
    Private _lastMeasurementUpdateTime As DateTime = DateTime.MinValue

    ''' <summary>
    ''' Creates a new bulge drag handler.
    ''' </summary>
    ''' <param name="draggedHandle">The bend connection handle vertex being dragged</param>
    ''' <param name="drawingModel">The drawing model containing the vertex</param>
    Public Sub New(draggedHandle As Vertex, drawingModel As DrawingModel)
        ' The draggedHandle is actually a bend connection vertex, not a corner vertex
        ' We need to get the parent corner vertex for manipulation
        Me._draggedHandle = draggedHandle.BendConnectionParent
        Me._drawingModel = drawingModel
        ' Captured before InitializeDefaultTangentDistance can reset bulge to 1.0, so finalizing
        ' restores the value from before that reset.
        Me._originalBulgeFactor = Me._draggedHandle.BulgeFactor
        Me._originalTangentDistance = Me._draggedHandle.TangentDistance
        Me._parentShape = Me._drawingModel.FindShapesContaining(Me._draggedHandle).FirstOrDefault()

        ' Ensure the bend has a tangent distance set - calculate default if needed
        If Me._draggedHandle.TangentDistance <= 0F Then
            InitializeDefaultTangentDistance()
        End If
    End Sub

    ''' <summary>
    ''' Initializes a reasonable default tangent distance for the bend.
    ''' </summary>
    Private Sub InitializeDefaultTangentDistance()
        ' Get the current bend tangent points using existing business logic
        Dim bendPoints = GeometryUtils_Connections.GetBendConnectionPoints(_drawingModel, Me._draggedHandle)
        If bendPoints.HasBend Then
            ' Calculate distance between tangent points as a reasonable default
            Dim tangentDistance = GeometryUtils_Core.Distance(bendPoints.StartTangent, bendPoints.EndTangent)
            ' The default is half the distance between the tangent points, at least 0.01; tangent
            ' points 10 apart give 5. Without a bend the tangent distance is left as it was.
            Dim defaultTangentDistance = Math.Max(0.01F, tangentDistance * 0.5F) ' Use half the tangent distance as default

            Me._draggedHandle.TangentDistance = defaultTangentDistance

            ' CRITICAL: Set the bulge factor to match the original geometry (1.0)
            Me._draggedHandle.BulgeFactor = 1.0F

            ' CRITICAL: Update bend connections so BendConnectionParent is populated
            ' This is needed for measurement display during backend-only updates
            _drawingModel.UpdateBendConnections(Me._draggedHandle)
        End If
    End Sub

    ''' <summary>
    ''' Handles drag movement for bulge adjustment.
    ''' The mouse position projected onto the center-to-corner direction sets the bulge factor.
    ''' </summary>
    Public Sub HandleDragMove(form As Form1, currentMousePos As PointF) Implements IDragHandler.HandleDragMove
        If Me._draggedHandle IsNot Nothing Then
            ' Invalidate the area around the bend connection before updating
            InvalidateBendConnectionArea()

            ' Get current tangent points to understand the bend geometry
            Dim bendPoints = GeometryUtils_Connections.GetBendConnectionPoints(_drawingModel, Me._draggedHandle)

            ' The mouse is projected onto the axis from the tangent midpoint to the corner and
            ' divided by distance squared, so 0 is the midpoint and 1 is the corner. A gap under
            ' 0.1 changes nothing.
            If bendPoints.HasBend Then
                ' Calculate the center point between the tangent points
                Dim tangentCenter As New PointF(
                    (bendPoints.StartTangent.X + bendPoints.EndTangent.X) / 2.0F,
                    (bendPoints.StartTangent.Y + bendPoints.EndTangent.Y) / 2.0F)

                ' Get the current corner vertex position
                Dim cornerPos As PointF = Me._draggedHandle.Position

                ' Calculate the current distance from center to corner
                Dim currentDistance As Single = GeometryUtils_Core.Distance(tangentCenter, cornerPos)

                ' Avoid division by zero
                If Not (currentDistance < 0.1F) Then
                    ' Calculate the direction from center to corner
                    Dim directionToCorner As New PointF(
                        cornerPos.X - tangentCenter.X,
                        cornerPos.Y - tangentCenter.Y)

                    ' Calculate vector from center to current mouse position
                    Dim toMouse As New PointF(
                        currentMousePos.X - tangentCenter.X,
                        currentMousePos.Y - tangentCenter.Y)

                    ' Calculate dot product to get distance along the direction to corner
                    Dim dotProduct As Single = (toMouse.X * directionToCorner.X + toMouse.Y * directionToCorner.Y) / (currentDistance * currentDistance)

                    ' Ensure reasonable bounds and set the new bulge factor
                    If dotProduct > 0.01F Then ' Minimum distance
                        ' Bulge is twice the projection. With a corner 10 away, a mouse 5 along
                        ' the axis gives 0.5, so bulge is 1.0. A mouse at or behind the midpoint
                        ' leaves bulge unchanged.
                        Me._draggedHandle.BulgeFactor = dotProduct / 0.5F
                    End If

                    ' Update the actual corner position based on new bulge factor
                    UpdateBendConnectionsForDrag()

                    ' Re-invalidate after updating to ensure new bend renders on next paint
                    InvalidateBendConnectionArea()

                    ' Throttled real-time measurement update (30ms throttle)
                    If (DateTime.Now - _lastMeasurementUpdateTime).TotalMilliseconds > 30 Then
                        ' Measurement refresh happens at most every 30 ms. The MinValue start lets
                        ' the first move update.
                        Dim positionUpdates = DragHandlerUtils.ExpandWithConnectedHandles(
                            New Dictionary(Of Vertex, PointF) From {{Me._draggedHandle, Me._draggedHandle.Position}},
                            Me._drawingModel)
                        MeasurementUpdateManager.UpdateFromVertexPositions(positionUpdates, Me._drawingModel, True)
                        _lastMeasurementUpdateTime = DateTime.Now
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finalizes the drag operation by returning a command for the bend bulge adjustment.
    ''' </summary>
    Public Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand Implements IDragHandler.FinalizeDrag
        ' The command's Execute applies the final bulge, so the live edits must be undone first.
        If Me._draggedHandle Is Nothing Then Return Nothing

        ' Invalidate the area around the bend connection before updating
        InvalidateBendConnectionArea()

        ' Get the final bulge factor that was set during the drag
        Dim finalBulgeFactor As Single = Me._draggedHandle.BulgeFactor
        Dim finalTangentDistance As Single = Me._draggedHandle.TangentDistance

        ' Reset the handle to its original state BEFORE we create the final command
        ' The command's Execute() method will apply the final state.
        Me._draggedHandle.BulgeFactor = Me._originalBulgeFactor
        Me._draggedHandle.TangentDistance = Me._originalTangentDistance

        ' Update the bend connections to reflect the restored original state
        UpdateBendConnectionsForDrag()

        ' Invalidate again to replace the final state image with the original state image
        InvalidateBendConnectionArea()

        ' Only create a command if the value actually changed
        If Math.Abs(finalBulgeFactor - Me._originalBulgeFactor) > 0.01F Then
            ' Create and return a command for the bend bulge adjustment, with the tangent distance
            ' the drag gave a plain radius bend
            Dim bulgeCommand = MoveVertexCommand.CreateForBulgeAdjust(Me._draggedHandle, Me._originalBulgeFactor, finalBulgeFactor, Me._drawingModel)
            Dim command As New CompositeCommand(bulgeCommand.ToString())
            command.AddCommand(MoveVertexCommand.CreateForTangentAdjust(Me._draggedHandle, Me._originalTangentDistance, finalTangentDistance, Me._drawingModel))
            command.AddCommand(bulgeCommand)
            Return command
        End If

        ' A change of 0.01 or less yields no command and leaves the original bulge in place.
        Return Nothing
    End Function

    ''' <summary>
    ''' No overlay is drawn, because the live model edits already show the drag.
    ''' </summary>
    Public Sub RenderPreview(ctx As RenderContext, form As Form1) Implements IDragHandler.RenderPreview

    End Sub

    ''' <summary>
    ''' Updates bend connections using shared drag handler utility.
    ''' </summary>
    Private Sub UpdateBendConnectionsForDrag()
        DragHandlerUtils.UpdateBendConnectionsForDrag(Me._draggedHandle, Me._drawingModel)
    End Sub

    ''' <summary>
    ''' Marks the affected space dirty for bend bulge drag operations.
    ''' Includes surrounding space to accommodate bends extending into adjacent line segments,
    ''' and also marks any stored bend geometry to ensure proper clearing.
    ''' </summary>
    Private Sub InvalidateBendConnectionArea()
        ' Check if measurements are visible - if so, do a simple full invalidation
        ' This ensures measurements clear in old location when vertices move
        If DragHandlerUtils.ForceFullInvalidateIfMeasurementsVisible() Then
            Return
        End If

        ' Mark the vertex's position dirty with large margin to catch bends on adjacent line segments
        ' Use 80px margin to account for bends that can extend far beyond the corner
        DirtyRegionTracker.MarkPointDirty(Me._draggedHandle.Position, 80.0F)

        ' Also mark stored bend geometry locations to ensure proper invalidation
        If Me._draggedHandle.HasStoredBendGeometry Then
            DirtyRegionTracker.MarkPointDirty(Me._draggedHandle.StoredBendCenter, 40.0F)
            DirtyRegionTracker.MarkPointDirty(Me._draggedHandle.StoredBendTangent1, 40.0F)
            DirtyRegionTracker.MarkPointDirty(Me._draggedHandle.StoredBendTangent2, 40.0F)
        End If

        ' If we have a parent shape, also mark adjacent vertices dirty since bends connect to them
        If Me._parentShape IsNot Nothing Then
            ' The tangent points lie on the neighbouring segments, so the neighbours' areas are
            ' marked too. The index checks skip a missing neighbour at either end.
            Dim vertexIndex = Me._parentShape.GetVertexIndex(Me._draggedHandle)

            ' Mark adjacent vertices dirty since bend tangent points lie on line segments between vertices
            If vertexIndex > 0 Then
                DirtyRegionTracker.MarkPointDirty(Me._parentShape.GetVertexAt(vertexIndex - 1).Position, 40.0F)
            End If
            If vertexIndex < Me._parentShape.VertexCount - 1 Then
                DirtyRegionTracker.MarkPointDirty(Me._parentShape.GetVertexAt(vertexIndex + 1).Position, 40.0F)
            End If
        End If
    End Sub
End Class
