Imports System.Drawing

''' <summary>
''' Represents a complete coordinate: both screen position AND world position together.
'''
''' DESIGN RATIONALE:
'''
''' Problem: The drawing app maintains two coordinate systems:
'''   - SCREEN: what the mouse/render sees (integer pixels, zoom applied)
'''   - WORLD: internal model (exact floating-point coordinates)
'''
''' Passing both positions around as two separate points means keeping them
''' in sync manually (error-prone).
'''
''' Solution: ScreenWorldPair bundles both positions together, making intent explicit:
'''   - No ambiguity about which coordinate system a point is in
'''
''' Example:
'''
'''   ' CONSTRUCTION
'''   Dim screen = New PointF(100, 50)        ' What the mouse sees
'''   Dim world = New PointF(50, 25)          ' Internal model coordinates
'''   Dim sw = New ScreenWorldPair(screen, world)
'''
'''   ' RETRIEVAL
'''   Dim mousePos = sw.Screen                ' Use for hit testing
'''   Dim shapePos = sw.World                 ' Use for commands/model
''' </summary>
Public Structure ScreenWorldPair
    ''' <summary>Screen coordinates (what the mouse/Graphics sees)</summary>
    Public ReadOnly Screen As Point

    ''' <summary>World coordinates (internal model)</summary>
    Public ReadOnly World As PointF

    ''' <summary>
    ''' Creates a pair with both screen and world coordinates.
    ''' </summary>
    Public Sub New(screen As Point, world As PointF)
        ' Both points are stored as given; this type neither converts between them nor checks that
        ' they describe the same location.
        Me.Screen = screen
        Me.World = world
    End Sub

    ''' <summary>
    ''' Creates a pair with floating-point screen coordinates (rounded).
    ''' </summary>
    Public Sub New(screenF As PointF, world As PointF)
        ' CInt rounds halves to even, so 100.5 becomes 100 and 101.5 becomes 102. Coordinates
        ' outside the Int32 range throw an OverflowException.
        Me.Screen = New Point(CInt(screenF.X), CInt(screenF.Y))
        Me.World = world
    End Sub

End Structure
