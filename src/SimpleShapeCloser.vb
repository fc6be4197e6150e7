' File: Functions/SimpleShapeCloser.vb
Imports System.Drawing
Imports System.Threading.Thread

''' <summary>
''' Module-level state means only one pending closing geometry exists at a time, and storing again
''' replaces it.
''' </summary>
Public Module SimpleShapeCloser
    ' ===== STORED CLOSING GEOMETRY FOR PREVIEW AND COMMIT =====
    Private storedClosingGeometry As ClosingGeometryData
    Private hasStoredClosingGeometry As Boolean = False

    ''' <summary>
    ''' Checks if valid closing geometry is stored for preview and commit use.
    ''' </summary>
    Public ReadOnly Property HasValidClosingGeometry As Boolean
        Get
            ' AndAlso keeps storedClosingGeometry unread until something has been stored.
            Return hasStoredClosingGeometry AndAlso storedClosingGeometry.IsValid
        End Get
    End Property

    ''' <summary>
    ''' Stores complete closing geometry for use by both preview and commit operations.
    ''' This ensures perfect consistency between visual feedback and actual results.
    ''' </summary>
    Public Sub StoreClosingGeometry(ByVal p1 As PointF, ByVal p2 As PointF, ByVal p3 As PointF,
                                   ByVal p4 As PointF, ByVal p5 As PointF,
                                   ByVal tangentOnExisting As PointF,
                                   ByVal arcCenter As PointF,
                                   ByVal radius As Single,
                                   ByVal turnCross As Single,
                                   ByVal targetVertex As Vertex, ByVal secondVertex As Vertex, ByVal lastVertex As Vertex)

        ' Store all essential geometry components with correct P1 and P2 assignments
        storedClosingGeometry = New ClosingGeometryData With {
            .P1_TargetVertex = p1,      ' Target vertex position
            .P2_SecondVertex = p2,      ' Second vertex position  
            .P3_LastClicked = p3,       ' Last clicked vertex position
            .P4_LineStart = p4,         ' Original line start
            .P5_SnapPoint = p5,         ' Snap point position
            .TangentOnExistingSegment = tangentOnExisting,
            .ArcCenter = arcCenter,
            .Radius = radius,
            .TurnCross = turnCross,
            .TargetVertex = targetVertex,
            .SecondVertex = secondVertex,
            .LastVertex = lastVertex,
            .IsValid = True
        }

        ' Storing does not touch ClosingTopologyMap; only ClearClosingGeometry clears it.
        hasStoredClosingGeometry = True

        ' Only capture in debug overlay - this method doesn't create/modify vertices
        ClosedShapeDebugOverlay.CaptureClosingData(storedClosingGeometry)


    End Sub

    ''' <summary>
    ''' Clears stored closing geometry when no longer needed.
    ''' </summary>
    Public Sub ClearClosingGeometry()
        hasStoredClosingGeometry = False
        ' Fields other than IsValid take their defaults. The Closing* properties below do not
        ' check validity, so read HasValidClosingGeometry first.
        storedClosingGeometry = New ClosingGeometryData With {.IsValid = False}
        ' Clear the topology map when geometry is cleared to prevent stale data usage
        ClosingTopologyMap.Clear()

    End Sub

    ''' <summary>
    ''' Closes the active line into a shape using the stored closing geometry. All relationship
    ''' information is derived from the ClosingTopologyMap cache.
    ''' </summary>
    Public Function CloseShapeAsPreview(ByVal drawingModel As DrawingModel) As Boolean
        If Not HasValidClosingGeometry Then Return False

        Dim geom = storedClosingGeometry
        Dim form1Instance = DirectCast(Application.OpenForms(FormNames.Form1Name), Form1)

        Try
            ' Step 1: Get the complete, consistent P5 bend geometry from the cache.
            Dim p5GeomResult = ClosingTopologyMap.GetP5Geometry()
            ' This return happens before any vertex is created, so the active line is left
            ' unchanged.
            If Not p5GeomResult.HasValue OrElse Not p5GeomResult.Value.IsValid Then Return False
            Dim p5Geom = p5GeomResult.Value

            ' Step 2: Create the final vertices using the cached data.
            Dim newVertex5 = drawingModel.CreateVertex(geom.P5_SnapPoint, p5Geom.Radius)
            newVertex5.BendRadius = p5Geom.Radius ' Explicitly set the user's radius
            Dim addV5Cmd = New AddVertexToActiveLineCommand(drawingModel, newVertex5)
            addV5Cmd.Execute()
            ' Bend geometry is stored only after the vertex has been added to the active line.
            newVertex5.StoreBendGeometry(p5Geom.Center, p5Geom.Tangent1, p5Geom.Tangent2, p5Geom.StartAngle, p5Geom.SweepAngle, True)

            ' P2 is added last with radius 0. ApplyCachedTopology removes the last vertex
            ' reference when it lies within 0.01 of the first one.
            Dim newVertex2 = drawingModel.CreateVertex(geom.P2_SecondVertex, 0F)
            Dim addV2Cmd = New AddVertexToActiveLineCommand(drawingModel, newVertex2)
            addV2Cmd.Execute()

            ' Step 3: Reconcile topology using the definitive cache.
            ApplyCachedTopology(drawingModel)

            ' Step 4: Final cleanup
            ClearClosingGeometry()
            InteractionState.TangentSnapData = Nothing
            InteractionState.SnapPoint = Nothing
            InteractionState.CurrentSnapPhase = SnapPhase.Inactive
            form1Instance.UpdateUIState()
            form1Instance.CanvasControl1.Panel.Invalidate() ' Force a repaint
            Return True

        Catch ex As Exception
            Return False
        End Try
    End Function

    Private Sub ApplyCachedTopology(ByVal drawingModel As DrawingModel)
        Dim activeVertices = drawingModel.ActiveVertices.ToList()
        ' Indexes 0 to 2 and Count - 2 are read below, so fewer than three vertices leaves the
        ' line open and unchanged.
        If activeVertices.Count < 3 Then Return

        Dim geometryWasApplied = False
        If ClosingTopologyMap.IsValid AndAlso ClosingTopologyMap.HasCalculatedGeometry Then
            ' This will now find our newly created vertex with the correct stored geometry.
            geometryWasApplied = ClosingTopologyMap.ApplyGeometryToVertices()
        End If

        Dim vertex1 = activeVertices(0)
        Dim vertex2 = activeVertices(1)
        Dim vertex3 = activeVertices(2)
        ' This is the entry before the last one. In the fallback it is the incoming point for
        ' vertex2's bend, matching the closed ring from which vertex1 is removed.
        Dim lastVertex = activeVertices(activeVertices.Count - 2)

        ' This section will now only run if the cache is invalid, which we want to avoid.
        If Not geometryWasApplied Then
            Dim fallbackBendGeom = GeometryUtils_Bends.CalculateBend(lastVertex.Position, vertex2.Position, vertex3.Position, vertex2.BendRadius, vertex2.TangentDistance, vertex2.BulgeFactor)
            If fallbackBendGeom.IsValid Then
                vertex2.StoreBendGeometry(fallbackBendGeom.ArcCenter, fallbackBendGeom.TangentPoint1, fallbackBendGeom.TangentPoint2, fallbackBendGeom.StartAngle, fallbackBendGeom.SweepAngle, True)
            End If
        Else
            ' Optional safety check
            If vertex2.HasStoredBendGeometry Then
                vertex2.StoreBendGeometry(vertex2.StoredBendCenter, vertex2.StoredBendTangent1, vertex2.StoredBendTangent2, vertex2.StoredBendStartAngle, vertex2.StoredBendSweepAngle, True)
            End If
        End If

        ' The first active vertex is not part of the closed shape; the ring starts at vertex2.
        activeVertices.RemoveAt(0)
        Dim closedShape As New PolylineShape()
        closedShape.SetVertexReferences(activeVertices, True)
        Dim firstVertexInList = activeVertices.First()
        Dim lastVertexInList = activeVertices.Last()
        ' First and last vertices closer than 0.01 are one corner, so the duplicate reference at
        ' the end is removed.
        If GeometryUtils_Core.Distance(firstVertexInList.Position, lastVertexInList.Position) < 0.01F Then
            closedShape.RemoveVertexReferenceAt(closedShape.VertexCount - 1)
        End If
        ' The shape is marked closed before its segments are rebuilt.
        closedShape.IsClosed = True
        closedShape.RebuildSegmentsFromVertices()
        drawingModel.ClearActiveLine()
        drawingModel.AddShape(closedShape)
        SelectionManager.ClearSelection(Nothing)
        SelectionManager.ToggleIndividualShape(closedShape)
        drawingModel.RemoveBendConnections(vertex2)
        ClosedShapeGeometryManager.CaptureClosingDirection(closedShape)
        TopologyManager.ReconcileAllBendVertices(drawingModel)
        ClosedShapeDebugOverlay.CaptureActualStoredGeometry(closedShape, True)
    End Sub

    ''' <summary>
    ''' Shows no dialog. It applies the same validity check and commits through CloseShapeAsPreview.
    ''' </summary>
    Public Function ShowClosingDialogAndCommit(ByVal drawingModel As DrawingModel) As Boolean
        If Not HasValidClosingGeometry Then Return False
        Return CloseShapeAsPreview(drawingModel)
    End Function

    Public ReadOnly Property ClosingCircleCenter As PointF
        Get
            Return storedClosingGeometry.ArcCenter  ' Use P5 center
        End Get
    End Property

    Public ReadOnly Property ClosingSnapPoint As PointF
        Get
            Return storedClosingGeometry.P5_SnapPoint
        End Get
    End Property

    Public ReadOnly Property ClosingTargetPoint As PointF
        Get
            Return storedClosingGeometry.P1_TargetVertex
        End Get
    End Property

    Public ReadOnly Property ClosingTurnCross As Single
        Get
            Return storedClosingGeometry.TurnCross
        End Get
    End Property

End Module
