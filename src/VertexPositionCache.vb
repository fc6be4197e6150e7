Imports System.Drawing

''' <summary>
''' Caches vertex positions and the mouse position for the duration of a frame,
''' so that all geometry in one frame is calculated from the same positions.
''' </summary>
Public Module VertexPositionCache

    ''' <summary>
    ''' Module-level state shared by every caller, holding one frame at a time.
    ''' </summary>
    Private cachedMousePosition As PointF?
    Private cachedPositions As New Dictionary(Of Vertex, PointF)
    Private cacheActive As Boolean = False

    ''' <summary>
    ''' Captures the positions of all shape vertices and active vertices and activates the cache.
    ''' </summary>
    ''' <param name="drawingModel">The drawing model whose vertices are cached</param>
    ''' <param name="mousePos">The mouse position for this frame</param>
    Public Sub BeginFrame(drawingModel As DrawingModel, mousePos As PointF?)
        ' Clearing first drops vertices deleted since the last frame, so they neither return
        ' old positions nor stay referenced.
        cachedPositions.Clear()

        If drawingModel IsNot Nothing Then
            ' Cache positions of all vertices in the shapes
            For Each shape As PolylineShape In drawingModel.Shapes
                For Each shapeVertex As Vertex In shape.Vertices
                    ' A vertex reached twice, through another shape or the active line, is
                    ' stored once; it is the same instance, so the position is identical.
                    If Not cachedPositions.ContainsKey(shapeVertex) Then
                        cachedPositions(shapeVertex) = shapeVertex.Position
                    End If
                Next
            Next

            ' Cache positions of the active line's vertices
            For Each activeVertex As Vertex In drawingModel.ActiveVertices
                If Not cachedPositions.ContainsKey(activeVertex) Then
                    cachedPositions(activeVertex) = activeVertex.Position
                End If
            Next
        End If

        ' A Nothing mouse position is kept as Nothing, so GetMousePosition also returns
        ' Nothing for an active frame that had no mouse.
        cachedMousePosition = mousePos
        cacheActive = True
    End Sub

    ''' <summary>
    ''' Deactivates the cache at the end of a frame.
    ''' </summary>
    Public Sub EndFrame()
        ' Positions stay in the dictionary but are ignored until the next BeginFrame clears
        ' them.
        cacheActive = False
    End Sub

    ''' <summary>
    ''' Gets the cached position of a vertex, or its current position if not cached.
    ''' </summary>
    Public Function GetPosition(vertex As Vertex) As PointF
        If vertex Is Nothing Then
            ' Nothing returns PointF.Empty, that is (0, 0), rather than throwing.
            Return PointF.Empty
        ElseIf cacheActive AndAlso cachedPositions.ContainsKey(vertex) Then
            ' Vertices added after BeginFrame are not in the dictionary and fall back to their
            ' live position below.
            Return cachedPositions(vertex)
        Else
            Return vertex.Position
        End If
    End Function

    ''' <summary>
    ''' Gets the cached mouse position, or Nothing when the cache is not active.
    ''' </summary>
    Public Function GetMousePosition() As PointF?
        If cacheActive Then
            Return cachedMousePosition
        Else
            Return Nothing
        End If
    End Function

    ''' <summary>
    ''' Gets whether the cache is currently active.
    ''' </summary>
    Public Function IsCacheActive() As Boolean
        Return cacheActive
    End Function

    ''' <summary>
    ''' Creates a copy of a vertex at its cached position with the same bend settings.
    ''' </summary>
    Public Function CreateCachedVertex(originalVertex As Vertex) As Vertex
        If originalVertex Is Nothing Then
            Return Nothing
        End If

        Dim cachedPosition As PointF = GetPosition(originalVertex)
        ' Only position, BendRadius, TangentDistance and BulgeFactor are set from the
        ' original. Asymmetric tangents and stored geometry are not, so a bend computed from
        ' this copy uses the symmetric values.
        Return New Vertex(cachedPosition, originalVertex.BendRadius) With {
            .TangentDistance = originalVertex.TangentDistance,
            .BulgeFactor = originalVertex.BulgeFactor
        }
    End Function

End Module
