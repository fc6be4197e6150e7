Option Strict On
Option Explicit On
Option Infer On

Imports System.Drawing.Drawing2D

Public Module ViewManager
    ' ───────────────────────────────────────────────────────────────
    ' Constants and field definitions
    ' ───────────────────────────────────────────────────────────────
    Private Const MinZoom As Single = 0.1F
    ''' <summary>
    ''' The zoom range 0.1 to 10 in 0.1 steps allows at most 99 wheel steps from end to end.
    ''' </summary>
    Private Const MaxZoom As Single = 10.0F
    Private Const ZoomStep As Single = 0.1F

    ' ───────────────────────────────────────────────────────────────
    ' Use proper enumerations to track states
    ' ───────────────────────────────────────────────────────────────
    Private Enum PanState
        Idle = 0
        Panning = 1
    End Enum

    Private Enum GridState
        Hidden = 0
        Visible = 1
    End Enum

    Private Enum SnapState
        Disabled = 0
        Enabled = 1
    End Enum

    Private panStart As Point
    Private currentZoom As Single = 1.0F
    Private panOffset As New PointF(0, 0)

    Private currentPanState As PanState = PanState.Idle
    Private currentGridState As GridState = GridState.Visible
    Private currentSnapState As SnapState = SnapState.Disabled

    ' For the backwards compatibility, we add the DynamicRadius grid mode
    Private gridSizeValue As Single = 50  ' Changed from 20 to 50 for the old default
    Private _gridMode As GridMode = GridMode.Fixed

    ' ===================================================================
    ' PUBLIC API
    ' ===================================================================

    ''' <summary>
    ''' Gets the current zoom factor
    ''' </summary>
    ''' <returns>Current zoom factor</returns>
    Public Function GetZoomFactor() As Single
        Return currentZoom
    End Function

    ''' <summary>
    ''' Gets the current pan offset
    ''' </summary>
    ''' <returns>Current pan offset</returns>
    Public Function GetPanOffset() As PointF
        Return panOffset
    End Function

    ''' <summary>
    ''' Is pan currently being processed?
    ''' </summary>
    Public Function IsPanning() As Boolean
        Return currentPanState = PanState.Panning
    End Function

    ''' <summary>
    ''' Getter/Setter for showing/hiding the grid
    ''' </summary>
    Public Property IsGridVisible() As Boolean
        Get
            Return currentGridState = GridState.Visible
        End Get
        Set(value As Boolean)
            currentGridState = If(value, GridState.Visible, GridState.Hidden)
        End Set
    End Property


    ''' <summary>
    ''' Property for grid size with support for both modes
    ''' </summary>
    Public Property GridSize() As Single
        Get
            If _gridMode = GridMode.DynamicRadius Then
                ' Get the current radius from Form1's ToolbarControl1
                Dim radius As Single = GetRadiusFromToolbar()
                ' A toolbar radius of zero or below 1 still yields a grid of 1.
                Return Math.Max(1.0F, radius) ' Ensure minimum grid size of 1 for the backwards compatibility
            Else
                Return gridSizeValue
            End If
        End Get
        Set(value As Single)
            ' The setter always writes the fixed size, even in DynamicRadius mode, where the
            ' getter ignores it.
            gridSizeValue = Math.Max(1.0F, value)
        End Set
    End Property

    ''' <summary>
    ''' Getter/Setter for enabling/disabling SnapToGrid
    ''' </summary>
    Public Property EnableSnapToGrid() As Boolean
        Get
            Return currentSnapState = SnapState.Enabled
        End Get
        Set(value As Boolean)
            currentSnapState = If(value, SnapState.Enabled, SnapState.Disabled)
        End Set
    End Property

    ''' <summary>
    ''' Method for setting the grid mode to radius-based or fixed
    ''' </summary>
    ''' <param name="isEnabled">True to use radius from toolbar as grid size, False for fixed grid size</param>
    Public Sub SetGridToRadiusMode(isEnabled As Boolean)
        _gridMode = If(isEnabled, GridMode.DynamicRadius, GridMode.Fixed)
    End Sub

    ''' <summary>
    ''' Gets the current grid mode
    ''' </summary>
    Public ReadOnly Property CurrentGridMode As GridMode
        Get
            Return _gridMode
        End Get
    End Property

    ' Transformation helpers
    Public Function ScreenToWorld(screenPoint As Point) As PointF
        ' This is the inverse of WorldToScreen: world = (screen - pan) / zoom. With pan (100,50)
        ' and zoom 2, screen (300,150) maps to world (100,50).
        Dim x As Double = (CDbl(screenPoint.X) - panOffset.X) / currentZoom
        Dim y As Double = (CDbl(screenPoint.Y) - panOffset.Y) / currentZoom
        Return New PointF(CSng(x), CSng(y))
    End Function

    Public Function WorldToScreen(worldPoint As PointF) As Point
        Dim x As Double = CDbl(worldPoint.X) * currentZoom + panOffset.X
        Dim y As Double = CDbl(worldPoint.Y) * currentZoom + panOffset.Y
        ' CInt rounds to the nearest integer, so a world-screen-world round trip can shift by up
        ' to half a screen pixel.
        Return New Point(CInt(x), CInt(y))
    End Function

    Public Function GetSnapToGridPoint(worldPoint As PointF) As PointF
        ' If snapping is disabled, return the original point
        If currentSnapState = SnapState.Disabled Then Return worldPoint

        ' Prevents very small grid sizes which can cause precision issues
        Const MIN_SAFE_GRID As Double = 1.0

        ' Get the effective grid size once to avoid redundant getter calls
        Dim effectiveGridSize As Double = GridSize

        ' If grid size is uninitialized, too small, or zero, return original point
        If effectiveGridSize < MIN_SAFE_GRID Then Return worldPoint

        ' Calculate snapped coordinates with better precision handling
        Dim x As Double = Math.Round(worldPoint.X / effectiveGridSize) * effectiveGridSize
        Dim y As Double = Math.Round(worldPoint.Y / effectiveGridSize) * effectiveGridSize

        Return New PointF(CSng(x), CSng(y))
    End Function

    ''' <summary>
    ''' Applies the current zoom and pan transformations to the Graphics context.
    ''' This is a utility method used by both DrawingModel and ShapeRenderer.
    ''' </summary>
    Public Sub ApplyTransformation(ByVal g As Graphics)
        Using transform As New System.Drawing.Drawing2D.Matrix()
            ' With the default prepend order, scaling applies first and then translation: screen =
            ' world * zoom + pan, matching WorldToScreen.
            transform.Translate(panOffset.X, panOffset.Y)
            transform.Scale(currentZoom, currentZoom)
            g.Transform = transform
        End Using
    End Sub

    ' ───────────────────────────────────────────────────────────────
    '  Event handlers
    ' ───────────────────────────────────────────────────────────────
    Public Sub HandleMouseWheel(e As MouseEventArgs,
                                canvas As Control)
        ' Only the sign of Delta matters, so each wheel event changes zoom by exactly one step
        ' however far the wheel turned.
        Dim zoomChange As Single = If(e.Delta > 0, ZoomStep, -ZoomStep)
        Dim newZ As Single = Math.Max(MinZoom,
                                   Math.Min(MaxZoom, currentZoom + zoomChange))
        ' At a zoom limit nothing changes, and the method returns without a redraw.
        If Math.Abs(newZ - currentZoom) < 0.001F Then Return

        ' The world point under the cursor is taken with the old zoom, then pan is corrected so
        ' the same point stays under the cursor. For example, zoom 1 to 1.1 at mouse (200,0) with
        ' pan 0 shifts pan.X by -20.
        Dim worldUnderMouse = ScreenToWorld(e.Location)
        currentZoom = newZ
        Dim newScreen = WorldToScreen(worldUnderMouse)
        panOffset.X += e.Location.X - newScreen.X
        panOffset.Y += e.Location.Y - newScreen.Y

        ' Simply invalidate the Canvas.
        canvas.Invalidate()
    End Sub

    Public Sub StartPan(start As Point)
        currentPanState = PanState.Panning
        panStart = start
    End Sub

    Public Sub UpdatePan(current As Point, canvas As Control)
        If currentPanState = PanState.Panning Then
            ' panStart moves to the current point, so each call adds only the movement since the
            ' previous call.
            panOffset.X += current.X - panStart.X
            panOffset.Y += current.Y - panStart.Y
            panStart = current
            canvas.Invalidate() ' Force a redraw after panning is updated
        End If
    End Sub

    Public Sub StopPan()
        currentPanState = PanState.Idle
    End Sub

    ''' <summary>
    ''' Pan state is untouched and nothing is invalidated, so the caller has to redraw.
    ''' </summary>
    Public Sub ResetZoom()
        currentZoom = 1.0F
        panOffset = New PointF(0, 0)
    End Sub

    ''' <summary>
    ''' Gets the current radius value from ToolbarControl1
    ''' </summary>
    ''' <returns>The current radius value</returns>
    Private Function GetRadiusFromToolbar() As Single
        ' Get access to Form1 to access ToolbarControl1
        Dim form As Form1 = TryCast(Application.OpenForms(0), Form1)
        If form IsNot Nothing AndAlso form.ToolbarControl1 IsNot Nothing Then
            ' Abs turns a negative toolbar radius into a positive grid size.
            Return Convert.ToSingle(Math.Abs(form.ToolbarControl1.RadiusValue))
        End If

        ' If we can't access the toolbar, use the grid size for the backwards compatibility
        Return gridSizeValue
    End Function

End Module
