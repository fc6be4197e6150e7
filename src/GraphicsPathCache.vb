Imports System.Drawing.Drawing2D

''' <summary>
''' Caches GraphicsPath objects for shapes to avoid rebuilding on every frame.
'''
''' A cached path is rebuilt only when the newest vertex timestamp of its shape
''' differs from the timestamp recorded when the path was cached.
'''
''' IMPLEMENTATION:
'''
''' 1. During OnPaint, use GraphicsPathCache.GetPath(shape, drawingModel)
'''    - Returns cached path if fresh (timestamp matches)
'''    - Rebuilds path if stale (vertex changed)
'''
''' 2. GetStatistics() reports cache hits/rebuilds for debugging
'''
''' RETENTION POLICY:
'''
''' To prevent unbounded growth:
'''   - Entries are only retained if used since the previous BeginFrame()
'''   - Unused entries are disposed and removed in BeginFrame()
''' </summary>
Public Module GraphicsPathCache
    ''' <summary>
    ''' Cache structure: Maps each PolylineShape to its cached GraphicsPath.
    ''' Also stores the LastUpdatedTimestamp when path was cached (to detect stale paths).
    '''
    ''' NOTE: Uses object reference equality (PolylineShape uses DefaultEqualityComparer).
    ''' </summary>
    Private ReadOnly pathCache As New Dictionary(Of PolylineShape, CachedPath)

    ''' <summary>
    ''' Per-frame statistics for cache effectiveness.
    ''' </summary>
    Private pathsUsedThisFrame As Integer = 0
    Private pathsRebuiltThisFrame As Integer = 0

    ''' <summary>
    ''' Shared empty path returned for shapes with fewer than two vertices.
    ''' </summary>
    Private ReadOnly emptyPath As New GraphicsPath()

    ''' <summary>
    ''' Clears per-frame usage statistics and removes paths not used since the last call.
    '''
    ''' RATIONALE: If a cached path is not used in a frame, it is removed to free memory,
    ''' so paths of shapes that are no longer drawn do not stay in the cache forever.
    ''' </summary>
    Public Sub BeginFrame()
        ' Remove stale/unused cached paths
        Dim pathsToRemove As New List(Of PolylineShape)
        ' An entry survives only if GetPath created or reused it since the previous BeginFrame. A
        ' shape that is not drawn for one whole frame loses its path at the next call.
        For Each kvp In pathCache
            If Not kvp.Value.UsedThisFrame Then
                ' Entry NOT used in last frame - remove it
                kvp.Value.CachedGraphicsPath?.Dispose()
                pathsToRemove.Add(kvp.Key)
            Else
                ' Entry was used - reset flag for the new frame
                kvp.Value.UsedThisFrame = False
            End If
        Next

        ' Removal runs after the For Each ends, so the dictionary is not modified while it is
        ' being enumerated.
        For Each shape In pathsToRemove
            pathCache.Remove(shape)
        Next

        ' Reset statistics
        pathsUsedThisFrame = 0
        pathsRebuiltThisFrame = 0
    End Sub

    ''' <summary>
    ''' Cached path entry storing GraphicsPath and its metadata timestamp.
    ''' </summary>
    Private Class CachedPath
        ''' <summary>The cached GraphicsPath object</summary>
        Public CachedGraphicsPath As GraphicsPath

        ''' <summary>The LastUpdatedTimestamp when this path was created</summary>
        Public VertexTimestampWhenCached As DateTime

        ''' <summary>Marks this path as used in the current frame (prevents eviction)</summary>
        Public UsedThisFrame As Boolean

        Public Sub New(path As GraphicsPath, timestamp As DateTime)
            CachedGraphicsPath = path
            VertexTimestampWhenCached = timestamp
            ' A new entry starts as used, so it survives the first BeginFrame after it was built.
            UsedThisFrame = True  ' Mark as used when created
        End Sub
    End Class

    ''' <summary>
    ''' Gets or rebuilds GraphicsPath for a PolylineShape.
    '''
    ''' Decision logic:
    ''' 1. Check if cached path exists and timestamp matches
    ''' 2. If fresh: return cached path
    ''' 3. If stale: rebuild path and update cache
    '''
    ''' Caller must ensure single-threaded access (WinForms UI thread)
    ''' </summary>
    Public Function GetPath(shape As PolylineShape, drawingModel As DrawingModel) As GraphicsPath
        ' Shapes with fewer than two vertices get one shared empty path that is not stored in the
        ' cache and stays owned by this module.
        If shape Is Nothing OrElse shape.VertexCount < 2 Then
            Return emptyPath
        End If

        ' Get the max timestamp from all vertices in this shape
        Dim currentMaxTimestamp As DateTime = GetMaxVertexTimestamp(shape)

        ' Check if we have a cached path AND it's still fresh
        Dim cachedPath As CachedPath = Nothing
        If pathCache.TryGetValue(shape, cachedPath) Then
            ' Any difference counts as stale, not only a newer timestamp.
            If cachedPath.VertexTimestampWhenCached = currentMaxTimestamp Then
                ' Path is fresh - mark as used and reuse cached GraphicsPath
                cachedPath.UsedThisFrame = True
                pathsUsedThisFrame += 1
                ' The returned path stays owned by the cache. Invalidate, Clear, a later rebuild
                ' of this shape, or a BeginFrame after a frame without use all dispose it, so
                ' callers must neither dispose it nor keep it beyond the frame.
                Return cachedPath.CachedGraphicsPath
            Else
                ' Path is stale - remove old cache entry
                cachedPath.CachedGraphicsPath?.Dispose()
                pathCache.Remove(shape)
            End If
        End If

        ' Either no cache exists or cache is stale: rebuild
        pathsRebuiltThisFrame += 1
        ' First-time builds also count as rebuilds, so a frame full of new shapes reports a low
        ' hit rate.
        Dim newPath As GraphicsPath = RebuildPath(shape, drawingModel)

        ' Create or update cache entry with NEW GraphicsPath and NEW timestamp
        pathCache(shape) = New CachedPath(newPath, currentMaxTimestamp)

        Return newPath
    End Function

    ''' <summary>
    ''' Invalidates cache for a specific shape.
    ''' </summary>
    Public Sub Invalidate(shape As PolylineShape)
        ' Nothing is ignored. After removal, the next GetPath for this shape rebuilds its path.
        If shape Is Nothing Then Return

        Dim cachedPath As CachedPath = Nothing
        If pathCache.TryGetValue(shape, cachedPath) Then
            cachedPath.CachedGraphicsPath?.Dispose()
            pathCache.Remove(shape)
        End If
    End Sub

    ''' <summary>
    ''' Clears all cached paths. Used for cleanup or memory pressure.
    ''' </summary>
    Public Sub Clear()
        For Each kvp In pathCache.Values
            kvp.CachedGraphicsPath?.Dispose()
        Next
        pathCache.Clear()
        pathsUsedThisFrame = 0
        pathsRebuiltThisFrame = 0
    End Sub

    ''' <summary>
    ''' Gets cache statistics for performance diagnostics.
    ''' Format: "12 cached, 8 used, 4 rebuilt (67% hit rate)"
    ''' </summary>
    Public Function GetStatistics() As String
        Dim total As Integer = pathsUsedThisFrame + pathsRebuiltThisFrame
        ' Example: 8 used and 4 rebuilt give 8 / 12 * 100 = 66.7, shown as 67 by F0. With no calls
        ' the text reads N/A%.
        Dim hitRate As String = If(total > 0, (pathsUsedThisFrame / total * 100).ToString("F0"), "N/A")
        Return $"{pathCache.Count} cached, {pathsUsedThisFrame} used, {pathsRebuiltThisFrame} rebuilt ({hitRate}% hit rate)"
    End Function

    ' ==================== PRIVATE HELPERS ====================

    ''' <summary>
    ''' Gets the maximum LastUpdatedTimestamp across all vertices in a shape.
    '''
    ''' RATIONALE:
    ''' If ANY vertex changes, the shape path changes. Using max timestamp
    ''' catches changes to any vertex in the shape efficiently.
    ''' </summary>
    Private Function GetMaxVertexTimestamp(shape As PolylineShape) As DateTime
        ' MinValue is returned only for a shape with no vertices, which GetPath never passes in.
        Dim maxTimestamp As DateTime = DateTime.MinValue

        For Each vertex In shape.Vertices
            If vertex.LastUpdatedTimestamp > maxTimestamp Then
                maxTimestamp = vertex.LastUpdatedTimestamp
            End If
        Next

        Return maxTimestamp
    End Function

    ''' <summary>
    ''' Rebuilds a GraphicsPath for a shape.
    ''' Uses existing PathBuilder logic but isolated here for clarity.
    ''' </summary>
    Private Function RebuildPath(shape As PolylineShape, drawingModel As DrawingModel) As GraphicsPath
        Dim path As New GraphicsPath()

        ' A partial path left by a failing builder is returned and cached under the current
        ' timestamp like a complete one. It is reused until a vertex timestamp changes or the
        ' entry is invalidated.
        Try
            If Not shape.IsClosed Then
                ' OPEN SHAPE: Use per-vertex PathBuilder
                PathBuilder_OpenShapes.AddPolylineShapeUsingStoredGeometry(path, shape, drawingModel)
            Else
                ' CLOSED SHAPE: Use per-edge PathBuilder
                PathBuilder_ClosedShapes.BuildPathClosedShape(path, shape, drawingModel)
            End If
        Catch ex As Exception
            ' If path rebuilding fails, return the path built so far
        End Try

        Return path
    End Function
End Module
