Imports System.Drawing

''' <summary>
''' Manages rendering quality based on zoom level (Level of Detail, LOD).
'''
''' Problem: At low zoom, text and small details become too small to see,
''' yet drawing them still costs time.
'''
''' Solution: Multi-level detail rendering:
'''
'''   HIGH (zoom >= 0.5x):    Full detail - text, measurements, all vertices visible
'''   MEDIUM (zoom 0.2-0.5x): Moderate detail - measurements and vertex handles
'''   LOW (zoom 0.1-0.2x):    Minimal detail - connection lines and geometry
'''   VERYLOW (zoom < 0.1x):  Geometry only
'''
'''   Detail reduction:
'''     - Skip text rendering when font size * zoom < threshold
'''     - Use fewer segments for tiny arcs
'''     - Skip measurements at low zoom
'''     - Skip vertex indicators below size threshold
'''
'''   Implementation approach:
'''     Once per frame at Paint: UpdateLOD(zoom) sets the global LOD level
'''     During shape draw: Query LOD before rendering optional elements
''' </summary>
Public Module LevelOfDetail
    ''' <summary>
    ''' Zoom level thresholds for rendering detail levels.
    '''
    ''' At 0.5x zoom and above:  HIGH detail
    ''' At 0.2x zoom and above:  MEDIUM detail
    ''' At 0.1x zoom and above:  LOW detail
    ''' Below 0.1x zoom:         VERYLOW detail
    ''' </summary>
    Private Const HIGHDETAIL_ZOOMLEVEL As Single = 0.5F
    ''' <summary>
    ''' The thresholds must stay in descending order so that the If chain in UpdateLOD can reach
    ''' every level.
    ''' </summary>
    Private Const MEDIUMDETAIL_ZOOMLEVEL As Single = 0.2F
    Private Const LOWDETAIL_ZOOMLEVEL As Single = 0.1F

    ''' <summary>
    ''' Minimum screen-pixel sizes for rendering optional elements.
    '''
    ''' Below these thresholds, elements become invisible or unclear:
    '''   - MIN_TEXT_FONT_SIZE: Font must be >= 6 screen pixels to be readable
    '''   - MIN_INDICATOR_SIZE: Vertex indicators must be >= 3 screen pixels to be visible
    '''   - TINY_ARC_PIXELS: Arcs < 10 screen pixels use fewer segments
    ''' </summary>
    Private Const MIN_TEXT_FONT_SIZE As Single = 6.0F
    Private Const MIN_INDICATOR_SIZE = 3.0F
    Private Const TINY_ARC_PIXELS As Single = 10.0F

    ''' <summary>
    ''' Current zoom level drives all LOD decisions.
    ''' Updated at start of each Paint() via UpdateLOD.
    ''' </summary>
    Private _currentZoom As Single = 1.0F

    ''' <summary>
    ''' Current detail level (computed from _currentZoom).
    ''' </summary>
    Private _currentLevel As LODLevel = LODLevel.High

    ''' <summary>
    ''' Statistics: count of LOD decisions during this frame.
    ''' Useful for debugging LOD effectiveness.
    ''' </summary>
    Private skippedTextCount As Integer = 0
    Private skippedIndicatorCount As Integer = 0
    Private reducedArcSegmentCount As Integer = 0

    ''' <summary>
    ''' Updates the current LOD level based on zoom.
    ''' Call once per Paint() before drawing begins.
    ''' </summary>
    Public Sub UpdateLOD(zoom As Single)
        ' Each boundary belongs to the finer level: exactly 0.5 is High, 0.2 is Medium and 0.1 is
        ' Low. A NaN zoom fails every comparison and ends in VeryLow.
        _currentZoom = zoom

        ' Determine detail level based on zoom thresholds
        If zoom >= HIGHDETAIL_ZOOMLEVEL Then
            _currentLevel = LODLevel.High
        ElseIf zoom >= MEDIUMDETAIL_ZOOMLEVEL Then
            _currentLevel = LODLevel.Medium
        ElseIf zoom >= LOWDETAIL_ZOOMLEVEL Then
            _currentLevel = LODLevel.Low
        Else
            _currentLevel = LODLevel.VeryLow
        End If

        ' Reset frame statistics
        skippedTextCount = 0
        skippedIndicatorCount = 0
        reducedArcSegmentCount = 0
    End Sub

    ''' <summary>
    ''' Gets the current detail level.
    ''' </summary>
    Public ReadOnly Property CurrentLevel As LODLevel
        Get
            Return _currentLevel
        End Get
    End Property

    ''' <summary>
    ''' Determines if text should be rendered at current zoom.
    '''
    ''' Decision: Font size * zoom must be >= MIN_TEXT_FONT_SIZE (6 pixels)
    ''' This ensures text is readable and worth rendering.
    '''
    ''' Example:
    '''   Font size 10, zoom 1.0  → 10 pixels (render)
    '''   Font size 10, zoom 0.5  → 5 pixels   (skip)
    '''   Font size 10, zoom 0.2  → 2 pixels   (skip)
    '''
    ''' This is pure zoom-based logic, independent of detail level enum.
    ''' </summary>
    Public Function ShouldRenderText(Optional worldFontSize As Single = 10.0F) As Boolean
        ' This ignores the detail level. The default size 10 needs zoom 0.6 to render, so text is
        ' also skipped in the lower part of the High range. Every skipping call is counted, not
        ' each distinct label.
        Dim screenFontSize = worldFontSize * _currentZoom

        If screenFontSize < MIN_TEXT_FONT_SIZE Then
            skippedTextCount += 1
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Determines if vertex indicators (circles, handles) should be rendered.
    '''
    ''' Decision: Indicator size * zoom must be >= MIN_INDICATOR_SIZE (3 pixels)
    ''' This ensures indicators are large enough to see and interact with.
    ''' </summary>
    Public Function ShouldRenderIndicator(Optional worldSize As Single = 4.0F) As Boolean
        ' With the default size 4, an indicator needs a zoom of 0.75 or more.
        Dim screenSize = worldSize * _currentZoom

        If screenSize < MIN_INDICATOR_SIZE Then
            skippedIndicatorCount += 1
            Return False
        End If

        Return True
    End Function

    Public Function ShouldRenderMeasurements() As Boolean
        ' Show measurements at High and Medium detail levels
        Return CInt(_currentLevel) <= CInt(LODLevel.Medium)
    End Function

    Public Function ShouldRenderVertexHandles() As Boolean
        ' Show vertex handles at High and Medium detail levels
        ' Hide at Low and VeryLow to reduce visual clutter when zoomed out
        Return CInt(_currentLevel) <= CInt(LODLevel.Medium)
    End Function

    Public Function ShouldRenderConnectionLines() As Boolean
        ' Show connection lines at all levels except VeryLow
        Return CInt(_currentLevel) <= CInt(LODLevel.Low)
    End Function

    ''' <summary>
    ''' Determines segment count for arc rendering based on screen size.
    '''
    ''' Large arcs (many pixels): Use many segments for smooth curves
    ''' Small arcs (few pixels): Use few segments (barely visible anyway)
    '''
    ''' The arc length in world space is converted to screen pixels with the current zoom:
    '''   below 10 pixels  → 2 segments
    '''   below 50 pixels  → 4 segments
    '''   below 200 pixels → 8 segments
    '''   otherwise        → 16 segments
    ''' </summary>
    Public Function GetArcSegmentCount(radiusWorld As Single, sweepAngleDegrees As Single) As Integer
        ' Calculate arc length in world space
        Dim circumferenceWorld = System.Math.Abs(radiusWorld * sweepAngleDegrees * Math.PI / 180.0)

        ' Convert to screen space
        Dim circumferenceScreen = circumferenceWorld * _currentZoom

        ' Choose segment count based on screen size
        If circumferenceScreen < 10 Then
            ' Example: radius 10 and sweep 90 give 15.7 world units, which is 4 segments at zoom
            ' 1; at zoom 0.5 that is 7.85 pixels and 2 segments. Negative radius or sweep is taken
            ' by absolute value, and only this branch counts as reduced.
            reducedArcSegmentCount += 1
            Return 2  ' Minimum: barely curved line
        ElseIf circumferenceScreen < 50 Then
            Return 4  ' Low: visible curve
        ElseIf circumferenceScreen < 200 Then
            Return 8  ' Medium: smooth arc
        Else
            Return 16 ' High: very smooth
        End If
    End Function

    ''' <summary>
    ''' Determines if an element is large enough to render on screen.
    '''
    ''' Generic check: Does element span >= minimum pixels on screen?
    ''' Used for hiding tiny shapes and details that can't be seen anyway.
    ''' </summary>
    ''' <param name="worldSize">Size of element in world coordinates</param>
    ''' <param name="minScreenPixels">Minimum visible pixels (default 2)</param>
    Public Function IsLargeEnough(worldSize As Single, Optional minScreenPixels As Single = 2.0F) As Boolean
        Dim screenSize = worldSize * _currentZoom
        ' Example: a 5-unit element at zoom 0.3 spans 1.5 pixels and fails the default 2-pixel
        ' minimum.
        Return screenSize >= minScreenPixels
    End Function

    ''' <summary>
    ''' Gets the adjusted pen width for the current zoom level.
    '''
    ''' Pen widths in world coordinates are scaled by the zoom,
    ''' so thin pens can disappear at low zoom.
    '''
    ''' By keeping pen width at least 0.5 screen pixels, lines remain visible.
    ''' </summary>
    ''' <param name="basePenWidth">Desired width when not zoomed</param>
    ''' <returns>Adjusted pen width that stays visible at all zoom levels</returns>
    Public Function GetAdjustedPenWidth(basePenWidth As Single) As Single
        ' Clamp: at least 0.5 screen pixels
        If basePenWidth * _currentZoom < 0.5F Then
            ' The result is a world width, not a screen width: base 1 at zoom 0.25 returns 2,
            ' which draws 0.5 pixels. Zoom must be positive, because at 0 this Single division
            ' yields infinity rather than an exception.
            Return 0.5F / _currentZoom  ' Ensure 0.5 screen pixels minimum
        End If

        Return basePenWidth
    End Function

    ''' <summary>
    ''' Gets LOD decision statistics for debugging/monitoring.
    '''
    ''' Used to validate that LOD is working effectively:
    '''   - High skipText count = good, removed unreadable text
    '''   - High skipIndicator count = good, removed invisible circles
    '''   - High reducedArcSegment count = good, saved drawing time
    '''   - Zero counts = LOD not helping (check zoom thresholds)
    ''' </summary>
    Public Function GetStatistics() As String
        ' The counts cover calls since the last UpdateLOD, which resets them.
        Return $"LOD:{_currentLevel} Zoom:{_currentZoom:F2}x Texts:{skippedTextCount}skip Ind:{skippedIndicatorCount}skip Arcs:{reducedArcSegmentCount}reduced"
    End Function

    ''' <summary>
    ''' ENUMERATION: Defines the four detail levels for rendering.
    '''
    ''' Hierarchy:
    '''   High > Medium > Low > VeryLow
    '''
    ''' Each level enables more visual features than the next:
    '''   High: Everything visible (text, measurements, small details)
    '''   Medium: Measurements and vertex handles
    '''   Low: Connection lines and geometry
    '''   VeryLow: Geometry only
    '''
    ''' Done as enum so comparison is trivial: If level <= LODLevel.Medium Then ...
    ''' </summary>
    Public Enum LODLevel
        ''' <summary>
        ''' The comparisons in the ShouldRender functions depend on this order, with High = 0 up to
        ''' VeryLow = 3. Reordering the members changes which elements are drawn.
        ''' </summary>
        High      ' Zoom >= 0.5 . Full detail
        Medium    ' Zoom 0.2-0.5 . Moderate detail
        Low       ' Zoom 0.1-0.2 . Minimal detail
        VeryLow   ' Zoom < 0.1 . Geometry only
    End Enum

End Module
