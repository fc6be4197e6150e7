''' <summary>
''' Encapsulates all per-frame rendering state including graphics pipeline,
''' zoom factor, and drawing model reference.
''' </summary>
Public Structure RenderContext
    ''' <summary>
    ''' Immutable per-frame values. Every size below is derived from Zoom at call time.
    ''' </summary>
    Public ReadOnly G As Graphics
    Public ReadOnly Zoom As Single
    Public ReadOnly Model As DrawingModel

    ''' <summary>
    ''' Private so that a context only comes from Create, which runs the per-frame setup first.
    ''' </summary>
    Private Sub New(ByVal targetGraphics As Graphics, ByVal zoomFactor As Single, ByVal drawingModel As DrawingModel)
        Me.G = targetGraphics
        Me.Zoom = zoomFactor
        Me.Model = drawingModel
    End Sub

    Public Shared Function Create(ByVal g As Graphics, ByVal drawingModel As DrawingModel) As RenderContext
        ' Centralized frame setup
        GdiCache.BeginFrame()
        GraphicsPathCache.BeginFrame()
        Dim zoomFactor = ViewManager.GetZoomFactor()
        ' The level of detail is updated with the same zoom the context stores, so both agree for
        ' the frame.
        LevelOfDetail.UpdateLOD(zoomFactor)
        Return New RenderContext(g, zoomFactor, drawingModel)
    End Function

    ''' <summary>
    ''' Standard canvas pen width
    ''' </summary>
    Public Function StandardPenWidth() As Single
        ' Dividing by Zoom keeps a constant size on screen. Example: at zoom 2 this is 1 world
        ' unit, which draws 2 pixels wide. A Zoom of 0 gives Infinity rather than an exception.
        Return 2.0F / Zoom
    End Function

    ''' <summary>
    ''' thin pen width.
    ''' Used for things like the lower view's red circle marker.
    ''' </summary>
    Public Function ThinPenWidth() As Single
        Return 1.0F / Zoom
    End Function

    ''' <summary>
    ''' finely divided pen width.
    ''' Used for patterns
    ''' </summary>
    Public Function FinePenWidth() As Single
        Return 1.5F / Zoom
    End Function

    ''' <summary>
    ''' Added pen width for selected objects.
    ''' </summary>
    Public Function SelectionPenWidth() As Single
        Return 3.0F / Zoom
    End Function


    ''' <summary>
    ''' A thick pen for drawing snap lines.
    ''' </summary>
    Public Function SnapPenWidth() As Single
        ' The integer literal is widened to Single, so this returns 5 / Zoom as a Single.
        Return 5 / Zoom
    End Function

    ''' <summary>
    ''' A thicker pen for Movable selected objects.
    ''' Note: Movable elements are Semi-selected elements.
    ''' </summary>
    Public Function MovablePenWidth() As Single
        Return 4 / Zoom
    End Function

    ''' <summary>
    ''' Arrowhead size
    ''' </summary>
    Public Function ArrowSize() As Single
        Return 4 / Zoom
    End Function

    ''' <summary>
    ''' General dot size (e.g., for indicators)
    ''' </summary>
    Public Function DotSize() As Single
        Return 2 / Zoom
    End Function

    ''' <summary>
    ''' Vertex highlight ellipse size
    ''' </summary>
    Public Function VertexHighlightSize() As Single
        Return 12.0F / Zoom
    End Function

    ''' <summary>
    ''' Standard vertex/midpoint marker size (small colored dots during selection/editing)
    ''' </summary>
    Public Function VertexMarkerSize() As Single
        Return 9.0F / Zoom
    End Function

    ''' <summary>
    ''' Movement/edit indicator circle radius (the hollow circles showing drag targets)
    ''' </summary>
    Public Function IndicatorRadius() As Single
        Return 3.0F / Zoom
    End Function

    ''' <summary>
    ''' Dimension line offset from measured element
    ''' </summary>
    Public Function DimensionOffset() As Single
        Return 15.0F / Zoom
    End Function

    ''' <summary>
    ''' Selection/highlight padding
    ''' </summary>
    Public Function SelectionPadding() As Single
        Return 15.0F / Zoom
    End Function

    ''' <summary>
    ''' Selection group bounding box padding
    ''' </summary>
    Public Function GroupPadding() As Single
        Return 10.0F / Zoom
    End Function

    ''' <summary>
    ''' Dimension line extension gap (between geometry and extension line start)
    ''' </summary>
    Public Function ExtensionGap() As Single
        Return 5.0F / Zoom
    End Function

    ''' <summary>
    ''' Text offset from dimension points
    ''' </summary>
    Public Function TextOffset() As Single
        Return 10.0F / Zoom
    End Function

    ''' <summary>
    ''' Standard UI font size for debug/info text
    ''' </summary>
    Public Function StandardFontSize() As Single
        Return 10.0F / Zoom
    End Function

    ''' <summary>
    ''' Icon/status indicator font size (larger for emojis/icons)
    ''' </summary>
    Public Function IconFontSize() As Single
        Return 16.0F / Zoom
    End Function

    ''' <summary>
    ''' Converts screen-space distance to world coordinates.
    ''' Useful for hit testing, snapping, and UI elements that need to stay constant size on screen.
    ''' </summary>
    ''' <param name="screenDistance">Distance in screen pixels</param>
    ''' <returns>Distance in world units</returns>
    Public Function ToWorld(ByVal screenDistance As Single) As Single
        ' Same scaling as the size helpers. Example: 10 pixels at zoom 4 is 2.5 world units.
        Return screenDistance / Zoom
    End Function

End Structure
