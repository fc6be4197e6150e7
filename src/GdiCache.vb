Imports System.Drawing
Imports System.Drawing.Drawing2D
Imports System.Drawing.Text

''' <summary>
''' Centralized GDI+ object cache for rendering.
'''
''' GDI+ objects (Pen, Brush, Font) are looked up by their properties
''' instead of being created anew for every draw call:
'''   1. Cache objects by unique properties (color + width + dash style for pens)
'''   2. Reuse cached objects within a frame
'''   3. BeginFrame() disposes everything cached in the previous frame
'''
''' USAGE:
'''   ' Get cached pen (reuses if already created)
'''   Dim pen = GdiCache.GetPen(Color.Red, 2.0F)
'''
'''   ' Get cached brush
'''   Dim brush = GdiCache.GetBrush(Color.Blue)
''' </summary>
Public Module GdiCache
    ''' <summary>
    ''' Everything cached here is disposed by BeginFrame, so a pen, brush or font returned by this
    ''' module is valid only until the next BeginFrame. Callers must not keep it across frames or
    ''' dispose it themselves, because later calls in the same frame return the same object.
    ''' </summary>
    Private penCache As New Dictionary(Of PenKey, Pen)()
    ''' <summary>
    ''' Keying by ARGB means a named color and a FromArgb color with the same ARGB value share one
    ''' brush.
    ''' </summary>
    Private brushCache As New Dictionary(Of Integer, SolidBrush)()  ' Key = Color.ToArgb()
    Private fontCache As New Dictionary(Of FontKey, Font)()

    ' DIAGNOSTIC COUNTERS - Track cache performance
    Private penCacheHits As Integer = 0
    Private penCacheMisses As Integer = 0
    Private brushCacheHits As Integer = 0
    Private brushCacheMisses As Integer = 0
    Private fontCacheHits As Integer = 0
    Private fontCacheMisses As Integer = 0

    ''' <summary>
    ''' Disposes the objects cached in the previous frame and clears per-frame statistics.
    ''' Call this at the START of each Paint() to track per-frame metrics.
    ''' </summary>
    Public Sub BeginFrame()
        ' Dispose stale objects from previous frame
        For Each pen In penCache.Values
            ' Each object is disposed before its dictionary is cleared, so no handle is dropped
            ' without disposal. Any reference a caller still holds from the previous frame now
            ' points at a disposed object.
            pen?.Dispose()
        Next
        penCache.Clear()

        For Each brush In brushCache.Values
            brush?.Dispose()
        Next
        brushCache.Clear()

        For Each font In fontCache.Values
            font?.Dispose()
        Next
        fontCache.Clear()

        ' Reset statistics
        penCacheHits = 0
        penCacheMisses = 0
        brushCacheHits = 0
        brushCacheMisses = 0
        fontCacheHits = 0
        fontCacheMisses = 0
    End Sub

    ''' <summary>
    ''' Gets frame cache statistics.
    ''' Format: "Pen:150h/50m Brush:120h/30m Font:30h/5m Total:300h/85m"
    ''' Call this at the END of each Paint() to log per-frame cache effectiveness.
    ''' </summary>
    Public Function GetFrameStatistics() As String
        ' Counts cover calls since the last BeginFrame. Each miss is one new GDI+ object, so
        ' totalMisses is the number of objects created this frame.
        Dim totalHits = penCacheHits + brushCacheHits + fontCacheHits
        Dim totalMisses = penCacheMisses + brushCacheMisses + fontCacheMisses
        Return $"Pen:{penCacheHits}h/{penCacheMisses}m Brush:{brushCacheHits}h/{brushCacheMisses}m Font:{fontCacheHits}h/{fontCacheMisses}m Total:{totalHits}h/{totalMisses}m"
    End Function

    ''' <summary>
    ''' Gets or creates a pen with caching (color + width + dash style).
    ''' Returns NEW pen if not cached - caller does NOT need to dispose cached pens.
    ''' </summary>
    ''' <param name="color">Pen color</param>
    ''' <param name="width">Line width in pixels</param>
    ''' <returns>Cached or newly created Pen</returns>
    Public Function GetPen(color As Color, width As Single) As Pen
        Return GetPen(color, width, DashStyle.Solid)
    End Function

    ''' <summary>
    ''' Gets or creates a pen with caching (includes dash style).
    ''' </summary>
    ''' <param name="color">Pen color</param>
    ''' <param name="width">Line width in pixels</param>
    ''' <param name="dashStyle">Dash pattern (Solid, Dash, Dot, etc.)</param>
    Public Function GetPen(color As Color, width As Single, dashStyle As DashStyle) As Pen
        ' The key rounds the width, so GetPen(c, 2.004F) and GetPen(c, 2.0F) return the same pen.
        Dim key As New PenKey(color, width, dashStyle)
        Dim pen As Pen = Nothing

        If penCache.TryGetValue(key, pen) Then
            ' Cache HIT - reuse existing pen
            penCacheHits += 1
            Return pen
        End If

        ' Cache MISS - create new pen
        penCacheMisses += 1
        ' The pen is built from key.Width, not width, so the caller gets the rounded value: a
        ' request for 2.006 yields a pen of width 2.01.
        pen = New Pen(color, key.Width)
        pen.DashStyle = dashStyle
        penCache(key) = pen

        Return pen
    End Function

    ''' <summary>
    ''' Gets or creates a pen with caching (includes line join style).
    ''' </summary>
    ''' <param name="color">Pen color</param>
    ''' <param name="width">Line width in pixels</param>
    ''' <param name="dashStyle">Dash pattern</param>
    ''' <param name="lineJoin">Line join style (Miter, Bevel, Round)</param>
    Public Function GetPen(color As Color, width As Single, dashStyle As DashStyle, lineJoin As Drawing2D.LineJoin) As Pen
        ' LineJoin is not in the key, so this changes the one shared pen for that color, width and
        ' dash style. The join stays on that pen for every later caller in the frame, including
        ' callers of the other overloads, until another call sets it again.
        Dim pen = GetPen(color, width, dashStyle)
        ' LineJoin is NOT part of the cache key, so we set it after retrieval
        pen.LineJoin = lineJoin
        Return pen
    End Function

    ''' <summary>
    ''' Gets or creates a solid brush with caching (color).
    ''' </summary>
    ''' <param name="color">Brush color</param>
    ''' <returns>Cached or newly created SolidBrush</returns>
    Public Function GetBrush(color As Color) As SolidBrush
        ' Alpha is part of the ARGB key, so the same RGB at a different transparency gets its own
        ' brush.
        Dim key As Integer = color.ToArgb()
        Dim brush As SolidBrush = Nothing

        If brushCache.TryGetValue(key, brush) Then
            ' Cache HIT - reuse existing brush
            brushCacheHits += 1
            Return brush
        End If

        ' Cache MISS - create new brush
        brushCacheMisses += 1
        brush = New SolidBrush(color)
        brushCache(key) = brush

        Return brush
    End Function

    ''' <summary>
    ''' Gets or creates a regular-style font with caching (family + size).
    ''' </summary>
    ''' <param name="family">Font family name</param>
    ''' <param name="size">Font size in points</param>
    ''' <returns>Cached or newly created Font</returns>
    Public Function GetFont(family As String, size As Single) As Font
        Return GetFont(family, size, FontStyle.Regular)
    End Function

    ''' <summary>
    ''' Gets or creates a font with caching (family + size + style).
    ''' </summary>
    ''' <param name="family">Font family name</param>
    ''' <param name="size">Font size in points</param>
    ''' <param name="style">Font style (Regular, Bold, Italic, etc.)</param>
    ''' <returns>Cached or newly created Font</returns>
    Public Function GetFont(family As String, size As Single, style As FontStyle) As Font
        Dim key As New FontKey(family, size, style)
        Dim font As Font = Nothing

        If fontCache.TryGetValue(key, font) Then
            ' Cache HIT - reuse existing font
            fontCacheHits += 1
            Return font
        End If

        ' Cache MISS - create new font
        fontCacheMisses += 1
        ' As with pens, the font is created with the rounded size: 10.06 points becomes 10.1.
        font = New Font(family, key.Size, style)
        fontCache(key) = font

        Return font
    End Function

    ''' <summary>
    ''' Key for pen cache (color + width + dash style).
    ''' </summary>
    Private Structure PenKey
        Public ReadOnly ColorArgb As Integer
        Public ReadOnly Width As Single
        Public ReadOnly DashStyle As DashStyle

        Public Sub New(color As Color, width As Single, dashStyle As DashStyle)
            Me.ColorArgb = color.ToArgb()
            ' Round width to 2 decimal places to improve cache hits
            ' e.g., 2.001 and 2.0 should map to same cache entry
            Me.Width = CSng(Math.Round(width, 2))
            Me.DashStyle = dashStyle
        End Sub

        ''' <summary>
        ''' Equals and GetHashCode both use the rounded Width, so keys that compare equal always
        ''' hash equal.
        ''' </summary>
        Public Overrides Function GetHashCode() As Integer
            Return ColorArgb Xor Width.GetHashCode() Xor DashStyle.GetHashCode()
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is PenKey Then Return False
            Dim other = CType(obj, PenKey)
            Return ColorArgb = other.ColorArgb AndAlso
                   Width = other.Width AndAlso
                   DashStyle = other.DashStyle
        End Function
    End Structure

    ''' <summary>
    ''' Key for font cache (family + size + style).
    ''' </summary>
    Private Structure FontKey
        Public ReadOnly Family As String
        Public ReadOnly Size As Single
        Public ReadOnly Style As FontStyle

        Public Sub New(family As String, size As Single, style As FontStyle)
            Me.Family = family
            ' Round size to 1 decimal place to improve cache hits
            ' e.g., 10.04 and 10.0 should map to same cache entry
            Me.Size = CSng(Math.Round(size, 1))
            Me.Style = style
        End Sub

        Public Overrides Function GetHashCode() As Integer
            ' Family.GetHashCode runs on every lookup, so a Nothing family throws here before any
            ' Font is created.
            Return Family.GetHashCode() Xor Size.GetHashCode() Xor Style.GetHashCode()
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If Not TypeOf obj Is FontKey Then Return False
            Dim other = CType(obj, FontKey)
            Return Family = other.Family AndAlso
                   Size = other.Size AndAlso
                   Style = other.Style
        End Function
    End Structure
End Module
