''' <summary>
''' Provides utility methods for various hit-detection tasks.
''' </summary>
Public Module HitDetection

    ''' <summary>
    ''' Represents the result of a connection search, containing structured information
    ''' about the nature of the connection point instead of just a single vertex.
    ''' </summary>
    Public Structure ConnectionInfo
        Public Vertex As Vertex
        Public ConnectionType As BendConnectionType
        Public Position As PointF
        Public IsValid As Boolean

        ''' <summary>
        ''' Passing Nothing yields an invalid result, which is how the finders report no vertex
        ''' within tolerance.
        ''' </summary>
        Public Sub New(v As Vertex)
            Me.Vertex = v
            If v IsNot Nothing Then
                Me.Position = v.Position
                Me.IsValid = True
                If v.IsBendConnection Then
                    Me.ConnectionType = v.BendConnectionType
                Else
                    ' A regular vertex has no bend connection type.
                    Me.ConnectionType = BendConnectionType.None
                End If
            Else
                ' Position is only filler here; read it only when IsValid is True.
                Me.Position = PointF.Empty
                Me.IsValid = False
                Me.ConnectionType = BendConnectionType.None
            End If
        End Sub
    End Structure

    ''' <summary>
    ''' Finds a connection point near the current mouse position, using vertex positions only.
    ''' </summary>
    Private Function FindRegularConnectionAt(drawingModel As DrawingModel, Optional excludeVertex As Vertex = Nothing) As ConnectionInfo
        Dim zoomFactor As Single = ViewManager.GetZoomFactor()
        ' The tolerance is 15 screen pixels in world units, so it stays fixed on screen; at zoom 2
        ' it is 7.5.
        Dim tolerance As Single = 15.0F / zoomFactor
        Dim mouseWorldPos As PointF = InteractionState.CurrentMouseWorldPosition
        Dim bestMatch As Vertex = Nothing
        Dim minDistance As Single = Single.MaxValue

        ' Find the closest vertex by its own position (bend handle offsets are not considered)
        ' EXCLUDE the vertex we're currently dragging to prevent circular references
        For Each v As Vertex In drawingModel.Vertices
            ' The excluded vertex is skipped by reference, so a dragged vertex never snaps onto
            ' itself. With excludeVertex Nothing every vertex is a candidate.
            If v IsNot excludeVertex Then
                Dim d As Single = GeometryUtils_Core.Distance(mouseWorldPos, v.Position)
                ' Strict less-than keeps the earlier vertex in Vertices order when two lie at the
                ' same distance.
                If d < minDistance AndAlso d <= tolerance Then
                    minDistance = d
                    bestMatch = v ' When snapping, the target is the vertex itself.
                End If
            End If
        Next
        Return New ConnectionInfo(bestMatch)
    End Function

    ''' <summary>
    ''' Finds any connection point (including bend handles) near the specified position,
    ''' providing a rich result object.
    ''' </summary>
    Private Function FindAnyConnectionAt(drawingModel As DrawingModel) As ConnectionInfo
        Dim zoomFactor As Single = ViewManager.GetZoomFactor()
        Dim tolerance As Single = 15.0F / zoomFactor
        Dim mouseWorldPos As PointF = InteractionState.CurrentMouseWorldPosition
        Dim bestMatch As Vertex = Nothing
        Dim minDistance As Single = Single.MaxValue

        ' First, check all regular vertices
        For Each v As Vertex In drawingModel.Vertices
            ' SIMPLIFIED HIT DETECTION LOGIC
            ' 1. Determine the hit area based only on the vertex's primary identity.
            Dim handlePos As PointF

            If v.IsBendConnection Then
                ' If this vertex *is* a handle, its hit area is centered on its own position.
                handlePos = v.Position
            Else
                ' If this vertex is a regular vertex, check if it has bend parameters.
                If Math.Abs(v.BendRadius) > 0.01F OrElse v.TangentDistance > 0.01F Then
                    ' Values within 0.01 of zero count as no bend. The handle offset is used only
                    ' when GetBendConnectionPoints reports a bend.
                    Dim bendPoints = GeometryUtils_Connections.GetBendConnectionPoints(drawingModel, v)
                    If bendPoints.HasBend Then
                        ' It has a bend, so its hit area is the offset handle.
                        handlePos = GeometryUtils_Connections.GetParentHandleOffsetPosition(drawingModel, v)
                    Else
                        ' It's a standard vertex with no visible handle. Hit area is its own position.
                        handlePos = v.Position
                    End If
                Else
                    ' It's a standard vertex with no bend. Hit area is its own position.
                    handlePos = v.Position
                End If
            End If

            ' 2. Perform the simple distance check against the calculated handle position.
            Dim d As Single = GeometryUtils_Core.Distance(mouseWorldPos, handlePos)
            ' The distance is measured at the handle, but bestMatch is the owning vertex.
            If d < minDistance AndAlso d <= tolerance Then
                minDistance = d
                bestMatch = v
            End If
        Next

        ' The first active vertex is also considered for a "resume drawing" connection.
        If drawingModel.ActiveVertices.Count > 0 Then
            Dim activeVertex As Vertex = drawingModel.ActiveVertices(0)
            Dim d As Single = GeometryUtils_Core.Distance(mouseWorldPos, activeVertex.Position)
            ' The active vertex is measured at its own position and must be strictly closer; an
            ' equal distance keeps the match from the main loop.
            If d <= tolerance AndAlso d < minDistance Then
                minDistance = d
                bestMatch = activeVertex
            End If
        End If

        Return New ConnectionInfo(bestMatch)
    End Function
    ''' <summary>
    ''' Updates the snap lifecycle state machine and the hovered element state based on the current mouse position and modifier keys.
    ''' </summary>
    Public Sub UpdateHoverState(ByVal drawingModel As DrawingModel, Optional excludeVertex As Vertex = Nothing)
        ' --- 1. GATHER STATE AND TOLERANCES ---
        Dim isShiftDown As Boolean = (Control.ModifierKeys And Keys.Shift) = Keys.Shift
        Dim isAltDown As Boolean = (Control.ModifierKeys And Keys.Alt) = Keys.Alt
        Dim currentPos As PointF = InteractionState.CurrentMouseWorldPosition
        Dim zoomFactor As Single = ViewManager.GetZoomFactor()
        ' Shapes, segments and components use 5 screen pixels, tighter than the 15 for vertices;
        ' at zoom 2 that is 2.5 world units.
        Dim hitTestTolerance As Single = 5.0F / zoomFactor

        ' --- 2. UPDATE THE SNAP LIFECYCLE STATE MACHINE ---
        ' This logic correctly drives the snap lifecycle based on user input.

        If isShiftDown Then
            ' Searching is entered only from Inactive, so while Shift stays held a Locked snap is
            ' not reopened by later calls.
            If InteractionState.CurrentSnapPhase = SnapPhase.Inactive Then
                InteractionState.CurrentSnapPhase = SnapPhase.Searching
            End If
        Else ' Shift is NOT down
            ' Releasing Shift drops any phase, including Locked, back to Inactive on the next
            ' call.
            If InteractionState.CurrentSnapPhase <> SnapPhase.Inactive Then
                InteractionState.CurrentSnapPhase = SnapPhase.Inactive
            End If
        End If

        ' --- 3. EXECUTE CURRENT PHASE LOGIC, including hit testing INSIDE the Select Case ---
        Select Case InteractionState.CurrentSnapPhase
            Case SnapPhase.Searching
                ' --- LOGIC FOR "SEARCHING FOR A TARGET" PHASE ---
                ' This block now runs ONLY if Shift is down.
                InteractionState.ClearHoverState()

                ' With nothing in tolerance the phase stays Searching and hover stays cleared, so
                ' the search repeats each call until a target is found or Shift is released.
                Dim connection As ConnectionInfo = FindRegularConnectionAt(drawingModel, excludeVertex)

                If connection.IsValid Then
                    InteractionState.HoveredVertex = connection.Vertex
                    InteractionState.ActionableVertex = connection.Vertex
                    InteractionState.SnapPoint = connection.Position
                    ' The original position equals the snap point at the moment of locking.
                    InteractionState.SnapTargetOriginalPosition = connection.Position
                    InteractionState.CurrentSnapPhase = SnapPhase.Locked ' Transition to Locked phase
                End If

            Case SnapPhase.Inactive
                ' --- LOGIC FOR "INACTIVE" PHASE (Normal Hovering) ---
                InteractionState.ClearHoverState()

                ' Priority 1: Check for a simple vertex under the cursor.
                Dim connection As ConnectionInfo = FindAnyConnectionAt(drawingModel)
                If connection.IsValid Then
                    ' For a bend handle, HoveredVertex stays the handle while ActionableVertex
                    ' becomes its parent.
                    InteractionState.HoveredVertex = connection.Vertex
                    ' NOTE: We do NOT set SnapPoint here. We only set ActionableVertex and HoveredVertex.
                    InteractionState.ActionableVertex = If(connection.Vertex.IsBendConnection, connection.Vertex.BendConnectionParent, connection.Vertex)
                End If

                ' Priority 2 & 3: Check for components/segments based on Alt key
                If isAltDown Then
                    ' With Alt held the component test replaces shape and segment hover entirely,
                    ' even when a vertex is already hovered.
                    InteractionState.HoveredComponent = HitTestManager.HitTestComponent(drawingModel, currentPos, hitTestTolerance)
                Else
                    ' A hovered vertex decides the hovered shape, so no segment test runs and
                    ' HoveredSegment stays cleared.
                    If InteractionState.ActionableVertex IsNot Nothing Then
                        InteractionState.HoveredShape = InteractionState.ActionableVertex.FindParentShape()
                    Else
                        Dim segmentHit As HitTestManager.SegmentHit = HitTestManager.HitTestSegment(drawingModel, currentPos, hitTestTolerance)
                        If segmentHit.IsValid Then
                            ' Just set the state that can be hovered during normal mode.
                            ' Do not set PreviewHolder in this pure hover function.
                            InteractionState.HoveredSegment = segmentHit.Segment
                            InteractionState.HoveredShape = segmentHit.Segment.ParentShape
                        End If
                    End If
                End If

            ' Nothing here touches hover state, so the values set when the lock was taken persist
            ' until Shift is released.
            Case SnapPhase.Locked
                ' --- LOGIC FOR A "LOCKED" SNAP ---
                ' When locked, a dedicated loop (like DrawingController.SnapResolutionLoop)
                ' is responsible for this. This function does nothing.
                ' The phase will only return to Inactive/Searching when SnapPhase is reset by input.
        End Select
    End Sub

    ''' <summary>
    ''' Checks if drawing can be resumed from or connected to a given vertex.
    ''' This is true if the vertex is an endpoint of a shape that contains it.
    ''' </summary>
    ''' <param name="drawingModel">The drawing model containing the shapes.</param>
    ''' <param name="vertex">The vertex to check.</param>
    ''' <returns>True if the vertex is a valid resume/connection point, otherwise False.</returns>
    Public Function CanResumeFrom(drawingModel As DrawingModel, vertex As Vertex) As Boolean
        ' Bend handles are never resume points. With no shape containing the vertex, Any returns
        ' False.
        If vertex Is Nothing OrElse vertex.IsBendConnection Then Return False

        ' A resume point is valid if it's an endpoint of any shape containing it.
        Return drawingModel.FindShapesContaining(vertex).Any(Function(s) s.IsEndpoint(vertex))
    End Function

    ''' <summary>
    ''' Finds the vertex at the current project mouse position using a simple Cartesian distance check.
    ''' </summary>
    ''' <param name="drawingModel">The DrawingModel to search within.</param>
    Public Function FindVertexAtPoint(ByVal drawingModel As DrawingModel) As Vertex
        ' SIMPLIFIED: This function now delegates directly to the core search function.
        Return FindVertexForGeometricRefinement(drawingModel)
    End Function

    ''' <summary>
    ''' Finds the vertex for geometric refinement.
    ''' Prioritizes the starting vertex or other selected vertices if they are within tolerance,
    ''' otherwise falls back to a general vertex search near the mouse position.
    ''' </summary>
    Public Function FindVertexForGeometricRefinement(ByVal drawingModel As DrawingModel) As Vertex
        Dim zoomFactor As Single = ViewManager.GetZoomFactor()
        ' Selected anchors get 15 pixels but the general search below only 10, so selected
        ' vertices are reachable from further away; at zoom 2 that is 7.5 against 5 world units.
        Dim tolerance As Single = 15.0F / zoomFactor

        If SelectionManager.HasGeometricSelection Then
            ' Priority 1: Check if the current mouse position is directly over the starting vertex or any other selected vertex.
            Dim selectionState = SelectionManager.CurrentGeometricSelection
            Dim selectedAnchors = selectionState.SelectedVertices.Union(selectionState.BoundaryVertices)

            For Each v As Vertex In selectedAnchors
                ' The first anchor within tolerance is returned, not the nearest. Union drops
                ' duplicates and keeps SelectedVertices ahead of BoundaryVertices.
                If GeometryUtils_Core.Distance(InteractionState.CurrentMouseWorldPosition, v.Position) <= tolerance Then
                    Return v
                End If
            Next
            ' If none of the other selected vertices are hot, fall through to the general vertex search.
        End If

        Return drawingModel.FindVertexNear(InteractionState.CurrentMouseWorldPosition, 10.0F / zoomFactor, Nothing)
    End Function

End Module
