Imports System.Drawing

''' <summary>
''' High-level bounds abstraction in WORLD coordinates using floating-point precision.
'''
''' DESIGN RATIONALE:
'''
''' Problem: System.Drawing.RectangleF is awkward for coordinate bounds:
'''   - Width/Height semantics confuse with X2/Y2
'''   - No fluent interface for accumulating bounds
'''
''' Solution: BoundsF provides:
'''   - Clear MinX/MinY/MaxX/MaxY semantics (no confusion with width/height)
'''   - Explicit Empty value, IsValid and IsEmpty checks
'''   - Inflate() for margins around shapes
'''   - Union() for accumulating bounds from multiple shapes
'''   - Contains() and Intersects() for hit testing
'''   - BoundsBuilder for fluent "include this, include that" accumulation
'''
''' VALUE SEMANTICS:
'''   - MinX/MinY: Minimum X and Y (left-top corner in most coordinate systems)
'''   - MaxX/MaxY: Maximum X and Y (right-bottom corner in most coordinate systems)
'''   - Width: MaxX - MinX
'''   - Height: MaxY - MinY
'''   - Empty: MinX=0, MinY=0, MaxX=0, MaxY=0 represents "no bounds"
'''   - IsValid: False only if the bounds are inverted (Max less than Min)
'''   - IsEmpty: True if Width or Height is not positive (so also for Empty)
'''
''' USAGE EXAMPLES:
'''
'''   ' SIMPLE CONSTRUCTION
'''   Dim b = New BoundsF(minX:=0, minY:=0, maxX:=100, maxY:=80)
'''   Console.WriteLine($"Width: {b.Width}, Height: {b.Height}")  ' Width: 100, Height: 80
'''
'''   ' CHECK FOR AREA
'''   Dim empty = BoundsF.Empty
'''   If empty.IsEmpty Then Console.WriteLine("No bounds")
'''
'''   ' INFLATE FOR MARGINS
'''   Dim shapeBounds = New BoundsF(10, 20, 50, 60)
'''   Dim withMargin = shapeBounds.Inflate(5)  ' Adds 5 units on all sides
'''   ' Result: BoundsF(5, 15, 55, 65)
'''
'''   ' UNION FOR ACCUMULATION
'''   Dim bounds1 = New BoundsF(0, 0, 50, 40)
'''   Dim bounds2 = New BoundsF(30, 25, 100, 80)
'''   Dim combined = bounds1.Union(bounds2)  ' BoundsF(0, 0, 100, 80)
'''
'''   ' HIT TESTING
'''   If bounds1.Contains(mousePoint) Then Console.WriteLine("Mouse over bounds")
'''   If bounds1.Intersects(bounds2) Then Console.WriteLine("Bounds overlap")
'''
'''   ' ACCUMULATION WITH BUILDER
'''   Dim builder = BoundsBuilder.Create()
'''   builder.Include(point1)
'''   builder.Include(point2)
'''   builder.IncludeAll(pointList)
'''   Dim result = builder.ToBoundsF()
'''
'''   ' CONVERSION TO RECTANGLEF (for Graphics.DrawRectangle)
'''   g.DrawRectangle(pen, b.ToRectangleF())
''' </summary>
Public Structure BoundsF
    ''' <summary>Minimum X coordinate (left edge)</summary>
    Public ReadOnly MinX As Single

    ''' <summary>Minimum Y coordinate (top edge)</summary>
    Public ReadOnly MinY As Single

    ''' <summary>Maximum X coordinate (right edge)</summary>
    Public ReadOnly MaxX As Single

    ''' <summary>Maximum Y coordinate (bottom edge)</summary>
    Public ReadOnly MaxY As Single

    ''' <summary>Represents empty bounds (zero-sized at origin)</summary>
    Public Shared ReadOnly Empty As New BoundsF(0, 0, 0, 0)

    ''' <summary>
    ''' Creates BoundsF from min and max coordinates.
    ''' </summary>
    Public Sub New(minX As Single, minY As Single, maxX As Single, maxY As Single)
        ' No ordering is enforced: a min greater than its max is stored as given and shows up as
        ' IsValid = False.
        Me.MinX = minX
        Me.MinY = minY
        Me.MaxX = maxX
        Me.MaxY = maxY
    End Sub

    ''' <summary>
    ''' Creates BoundsF from a RectangleF (L/T as MinX/MinY, R/B as MaxX/MaxY).
    ''' </summary>
    Public Sub New(rect As RectangleF)
        ' A RectangleF with negative width or height gives inverted bounds here.
        Me.MinX = rect.Left
        Me.MinY = rect.Top
        Me.MaxX = rect.Right
        Me.MaxY = rect.Bottom
    End Sub

    ''' <summary>Width: MaxX - MinX</summary>
    Public ReadOnly Property Width As Single
        Get
            Return MaxX - MinX
        End Get
    End Property

    ''' <summary>Height: MaxY - MinY</summary>
    Public ReadOnly Property Height As Single
        Get
            Return MaxY - MinY
        End Get
    End Property

    ''' <summary>Center point: ((MinX + MaxX) / 2, (MinY + MaxY) / 2)</summary>
    Public ReadOnly Property Center As PointF
        Get
            Return New PointF((MinX + MaxX) / 2.0F, (MinY + MaxY) / 2.0F)
        End Get
    End Property

    ''' <summary>Top-left corner: (MinX, MinY)</summary>
    Public ReadOnly Property TopLeft As PointF
        Get
            Return New PointF(MinX, MinY)
        End Get
    End Property

    ''' <summary>Bottom-right corner: (MaxX, MaxY)</summary>
    Public ReadOnly Property BottomRight As PointF
        Get
            Return New PointF(MaxX, MaxY)
        End Get
    End Property

    ''' <summary>
    ''' True if bounds are valid (MaxX >= MinX and MaxY >= MinY).
    ''' False only for inverted bounds.
    ''' </summary>
    Public ReadOnly Property IsValid As Boolean
        Get
            ' Zero-sized bounds, including Empty, count as valid: (5, 5, 5, 5) has IsValid True
            ' and IsEmpty True.
            Return MaxX >= MinX AndAlso MaxY >= MinY
        End Get
    End Property

    ''' <summary>
    ''' True if bounds represent no area (Width <= 0 OrElse Height <= 0).
    ''' </summary>
    Public ReadOnly Property IsEmpty As Boolean
        Get
            ' Inverted bounds are also empty, because their width or height is negative.
            Return Width <= 0 OrElse Height <= 0
        End Get
    End Property

    ''' <summary>Converts to RectangleF for GDI+ APIs (Graphics.DrawRectangle, etc).</summary>
    Public Function ToRectangleF() As RectangleF
        ' Inverted bounds produce a RectangleF with negative width or height.
        Return New RectangleF(MinX, MinY, Width, Height)
    End Function

    ''' <summary>
    ''' Returns bounds inflated (expanded) by the given amount on all sides.
    ''' </summary>
    Public Function Inflate(amount As Single) As BoundsF
        ' A negative amount shrinks the bounds and can invert them: (10, 20, 50, 60).Inflate(-25)
        ' gives (35, 45, 25, 35), which is not valid.
        Return New BoundsF(MinX - amount, MinY - amount, MaxX + amount, MaxY + amount)
    End Function

    ''' <summary>
    ''' Returns bounds inflated by separate X and Y amounts.
    ''' </summary>
    Public Function Inflate(amountX As Single, amountY As Single) As BoundsF
        Return New BoundsF(MinX - amountX, MinY - amountY, MaxX + amountX, MaxY + amountY)
    End Function

    ''' <summary>
    ''' True if point is inside this bounds (inclusive).
    ''' </summary>
    Public Function Contains(point As PointF) As Boolean
        ' All four edges count as inside, so a point lying exactly on MaxX or MaxY is contained.
        Return point.X >= MinX AndAlso point.X <= MaxX AndAlso
               point.Y >= MinY AndAlso point.Y <= MaxY
    End Function

    ''' <summary>
    ''' True if this bounds intersects the other bounds.
    ''' </summary>
    Public Function Intersects(other As BoundsF) As Boolean
        ' Edges are inclusive, so bounds that only touch, such as (0, 0, 10, 10) and (10, 0, 20,
        ' 10), intersect.
        Return MinX <= other.MaxX AndAlso MaxX >= other.MinX AndAlso
               MinY <= other.MaxY AndAlso MaxY >= other.MinY
    End Function

    ''' <summary>
    ''' Returns union of this and other bounds (bounding box enclosing both).
    ''' Useful for accumulating bounds from multiple shapes.
    ''' </summary>
    Public Function Union(other As BoundsF) As BoundsF
        ' There is no check for Empty or validity, so a union with BoundsF.Empty pulls in the
        ' origin: (10, 10, 20, 20).Union(Empty) is (0, 0, 20, 20). Use BoundsBuilder to start from
        ' nothing.
        Return New BoundsF(
            System.Math.Min(MinX, other.MinX),
            System.Math.Min(MinY, other.MinY),
            System.Math.Max(MaxX, other.MaxX),
            System.Math.Max(MaxY, other.MaxY)
        )
    End Function

    ''' <summary>
    ''' Creates bounds from two corner points.
    ''' </summary>
    Public Shared Function FromCorners(p1 As PointF, p2 As PointF) As BoundsF
        ' The corners may come in any order, and the result is always valid.
        Return New BoundsF(
            System.Math.Min(p1.X, p2.X),
            System.Math.Min(p1.Y, p2.Y),
            System.Math.Max(p1.X, p2.X),
            System.Math.Max(p1.Y, p2.Y)
        )
    End Function

    ''' <summary>
    ''' Creates bounds from a center point and size.
    ''' </summary>
    Public Shared Function FromCenterAndSize(center As PointF, width As Single, height As Single) As BoundsF
        ' Example: center (10, 10), width 4 and height 6 give (8, 7, 12, 13). A negative size
        ' gives inverted bounds.
        Dim halfW = width / 2.0F
        Dim halfH = height / 2.0F
        Return New BoundsF(center.X - halfW, center.Y - halfH, center.X + halfW, center.Y + halfH)
    End Function

End Structure

''' <summary>
''' Fluent builder for accumulating bounds from multiple shapes/points.
'''
''' USAGE:
'''
'''   Dim builder = BoundsBuilder.Create()
'''
'''   ' INCLUDE INDIVIDUAL POINTS
'''   For Each point In vertices
'''       builder.Include(point)
'''   Next
'''
'''   ' OR INCLUDE A LIST
'''   builder.IncludeAll(allWorldVertices)
'''
'''   ' OR INCLUDE BOUNDS
'''   builder.Include(someBounds)
'''
'''   ' GET RESULT
'''   Dim finalBounds = builder.ToBoundsF()
'''
''' BEHAVIOUR:
'''   - If no points added, ToBoundsF() returns BoundsF.Empty
'''   - Returns minimal rectangle containing all added points/bounds
'''   - Can be reset with Reset() to start accumulating again
''' </summary>
Public Class BoundsBuilder
    ''' <summary>
    ''' The sentinels start beyond every real coordinate, so the first Include overwrites all four.
    ''' Whether anything was added is decided by hasPoints, not by these values.
    ''' </summary>
    Private minX As Single = Single.MaxValue
    Private minY As Single = Single.MaxValue
    Private maxX As Single = Single.MinValue
    Private maxY As Single = Single.MinValue
    Private hasPoints As Boolean = False

    ''' <summary>Creates builder with no points included.</summary>
    Public Shared Function Create() As BoundsBuilder
        Return New BoundsBuilder()
    End Function

    ''' <summary>
    ''' Include a point in the bounds accumulation.
    ''' </summary>
    Public Sub Include(point As PointF)
        ' A NaN coordinate sets the affected edge to NaN for the rest of the accumulation, because
        ' Math.Min and Math.Max return NaN when either argument is NaN.
        minX = System.Math.Min(minX, point.X)
        minY = System.Math.Min(minY, point.Y)
        maxX = System.Math.Max(maxX, point.X)
        maxY = System.Math.Max(maxY, point.Y)
        hasPoints = True
    End Sub

    ''' <summary>
    ''' Include multiple points in the bounds accumulation.
    ''' </summary>
    Public Sub IncludeAll(points As IEnumerable(Of PointF))
        For Each p In points
            Include(p)
        Next
    End Sub

    ''' <summary>
    ''' Include a RectangleF in the bounds accumulation.
    ''' </summary>
    Public Sub Include(rect As RectangleF)
        ' RectangleF.IsEmpty is true for zero width or height, so a rectangle that is only a
        ' horizontal or vertical line adds nothing.
        If Not rect.IsEmpty Then
            Include(New PointF(rect.Left, rect.Top))
            Include(New PointF(rect.Right, rect.Bottom))
        End If
    End Sub

    ''' <summary>
    ''' Include a BoundsF in the accumulation.
    ''' </summary>
    Public Sub Include(bounds As BoundsF)
        ' This checks IsValid rather than IsEmpty, so zero-area bounds are included; passing
        ' BoundsF.Empty adds the origin.
        If bounds.IsValid Then
            Include(bounds.TopLeft)
            Include(bounds.BottomRight)
        End If
    End Sub

    ''' <summary>
    ''' True if at least one point/bounds has been included.
    ''' </summary>
    Public ReadOnly Property HasAny As Boolean
        Get
            Return hasPoints
        End Get
    End Property

    ''' <summary>
    ''' Result: BoundsF containing all included points, or BoundsF.Empty if no points.
    ''' </summary>
    Public Function ToBoundsF() As BoundsF
        ' Without this check, the untouched sentinels would yield bounds running from
        ' Single.MaxValue down to Single.MinValue.
        If Not hasPoints Then
            Return BoundsF.Empty
        End If
        Return New BoundsF(minX, minY, maxX, maxY)
    End Function

    ''' <summary>Result: RectangleF for GDI+ APIs.</summary>
    Public Function ToRectangleF() As RectangleF
        If Not hasPoints Then
            Return RectangleF.Empty
        End If
        Return New RectangleF(minX, minY, maxX - minX, maxY - minY)
    End Function

    ''' <summary>
    ''' Result: RectangleF with margin padding (includes origin points + padding on all sides).
    ''' </summary>
    Public Function ToRectangleF(padding As Single) As RectangleF
        If Not hasPoints Then
            Return RectangleF.Empty
        End If
        ' Example: points spanning (0, 0) to (10, 5) with padding 2 give RectangleF(-2, -2, 14,
        ' 9).
        Return New RectangleF(minX - padding, minY - padding,
                             (maxX - minX) + padding * 2.0F,
                             (maxY - minY) + padding * 2.0F)
    End Function

    ''' <summary>Clears all accumulated bounds, allowing reuse.</summary>
    Public Sub Reset()
        ' This is the same starting state as a newly created builder.
        minX = Single.MaxValue
        minY = Single.MaxValue
        maxX = Single.MinValue
        maxY = Single.MinValue
        hasPoints = False
    End Sub

End Class
