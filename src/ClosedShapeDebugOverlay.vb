Option Strict On
Option Explicit On
Option Infer Off

Imports System.Drawing.Drawing2D

''' <summary>
''' Debug visualization overlay for closed shapes.
''' Shows closing calculation points and actual stored geometry to help
''' identify discrepancies when arc centers appear at wrong positions.
'''
''' P1 = Target vertex (original start corner)
''' P2 = Second vertex
''' P3 = Last clicked (affects closing angle calculation)
''' P4 = Line start
''' P5 = Snap point
''' ArcCenter = Calculated arc center
'''
''' Actual geometry read from Vertex.StoredBendTangent1/StoredBendTangent2/StoredBendCenter
''' of the first and last vertex; the first vertex's tangent1 and the last vertex's
''' tangent2 are drawn and joined by a dotted line.
'''
''' Usage:
''' - ClosedShapeDebugOverlay.Enabled = True/False
''' </summary>
Public Module ClosedShapeDebugOverlay

#Region "Configuration"

    ''' <summary>
    ''' Master toggle for debug overlay. Set this to True in Immediate Window:
    ''' ClosedShapeDebugOverlay.Enabled = True
    ''' </summary>
    Private myEnabled As Boolean = False

    ''' <summary>
    ''' Only drawing checks this flag. The capture methods store data whether or not the overlay is
    ''' enabled.
    ''' </summary>
    Public Property Enabled As Boolean
        Get
            Return myEnabled
        End Get
        Set(value As Boolean)
            myEnabled = value
        End Set
    End Property

#End Region

#Region "Stored Debug Data - Calculation Points"

    ' Calculation-time points captured from the closing logic
    Private myP1_TargetVertex As PointF
    Private myP2_SecondVertex As PointF
    Private myP3_LastClicked As PointF
    Private myP4_LineStart As PointF
    Private myP5_SnapPoint As PointF
    Private myArcCenter As PointF
    Private myRadius As Single
    ''' <summary>
    ''' Set only by CaptureClosingData and cleared only by ClearData.
    ''' </summary>
    Private myHasClosingData As Boolean = False

#End Region

#Region "Stored Debug Data - Actual Stored Geometry"

    ' Actual stored geometry (read from Vertex.StoredBend* after finalization)
    Private myStartTangent1 As PointF           ' First vertex tangent1
    Private myStartTangent2 As PointF           ' First vertex tangent2
    Private myStartCenter As PointF             ' First vertex center
    Private myEndTangent1 As PointF             ' Last vertex tangent1
    Private myEndTangent2 As PointF             ' Last vertex tangent2
    Private myEndCenter As PointF               ' Last vertex center
    Private myHasStoredShape As Boolean = False
    Private myIsMergeSnap As Boolean = False
    ''' <summary>
    ''' This reference is weak, so the overlay never keeps a discarded shape alive. Once the shape
    ''' is collected, the last captured values stay on screen.
    ''' </summary>
    Private myClosedShape As WeakReference(Of PolylineShape) = Nothing

#End Region

#Region "Store Data Methods"

    ''' <summary>
    ''' Captures closing calculation geometry at arc center calculation time.
    ''' </summary>
    Public Sub CaptureClosingData(data As ClosingGeometryData)
        ' Calculation points
        myP1_TargetVertex = data.P1_TargetVertex
        myP2_SecondVertex = data.P2_SecondVertex
        myP3_LastClicked = data.P3_LastClicked
        myP4_LineStart = data.P4_LineStart
        myP5_SnapPoint = data.P5_SnapPoint
        myArcCenter = data.ArcCenter
        myRadius = data.Radius
        myHasClosingData = True
    End Sub

    ''' <summary>
    ''' Captures actual stored geometry after closure is complete.
    ''' The weak reference keeps the overlay live after the shape is rebuilt,
    ''' so the cached metadata can be refreshed on draw.
    ''' </summary>
    Public Sub CaptureActualStoredGeometry(closedShape As PolylineShape, Optional isMerge As Boolean = False)
        ' An open shape, or one with fewer than three vertices, is ignored. Any earlier capture
        ' and weak reference are left as they were.
        If closedShape Is Nothing OrElse Not closedShape.IsClosed OrElse closedShape.VertexCount < 3 Then Return
        myClosedShape = New WeakReference(Of PolylineShape)(closedShape)
        myIsMergeSnap = isMerge
        CaptureActualStoredGeometryFromShape(closedShape)
        myHasStoredShape = True
    End Sub

    ''' <summary>
    ''' Refreshes the cached shape metadata from the live closed shape, if the
    ''' shape still exists.
    ''' </summary>
    Public Sub RefreshLiveGeometry()
        If myClosedShape Is Nothing Then Return

        Dim closedShape As PolylineShape = Nothing
        If myClosedShape.TryGetTarget(closedShape) Then
            CaptureActualStoredGeometryFromShape(closedShape)
        End If
    End Sub

    Private Sub CaptureActualStoredGeometryFromShape(closedShape As PolylineShape)
        ' Unlike CaptureActualStoredGeometry, this does not test IsClosed, so a refresh reads the
        ' live shape even after it has been reopened.
        If closedShape Is Nothing OrElse closedShape.VertexCount < 3 Then Return

        Dim vertex0 As Vertex = closedShape.Vertices(0)
        ' vertex1 is the last vertex, not the vertex at index 1; the "@V1" label refers to it.
        Dim vertex1 As Vertex = closedShape.Vertices(closedShape.VertexCount - 1)

        If vertex0.HasStoredBendGeometry Then
            myStartTangent1 = vertex0.StoredBendTangent1
            myStartTangent2 = vertex0.StoredBendTangent2
            myStartCenter = vertex0.StoredBendCenter
        Else
            ' PointF.Empty marks missing data. DrawDebugPoint and the link line both skip it, so a
            ' real tangent at (0,0) is not drawn either.
            myStartTangent1 = PointF.Empty
            myStartTangent2 = PointF.Empty
            myStartCenter = PointF.Empty
        End If

        If vertex1.HasStoredBendGeometry Then
            myEndTangent1 = vertex1.StoredBendTangent1
            myEndTangent2 = vertex1.StoredBendTangent2
            myEndCenter = vertex1.StoredBendCenter
        Else
            myEndTangent1 = PointF.Empty
            myEndTangent2 = PointF.Empty
            myEndCenter = PointF.Empty
        End If
    End Sub

    ''' <summary>
    ''' Clears all stored data (calculation-time and actual geometry).
    ''' </summary>
    Public Sub ClearData()
        ' Only the flags and the reference are reset. The stored points remain but are not drawn
        ' until a capture sets the flags again.
        myHasClosingData = False
        myHasStoredShape = False
        myClosedShape = Nothing
        myIsMergeSnap = False
    End Sub

    ''' <summary>
    ''' Returns True if any debug data has been captured.
    ''' </summary>
    Public ReadOnly Property HasData As Boolean
        Get
            Return myHasClosingData OrElse myHasStoredShape
        End Get
    End Property

#End Region

#Region "Drawing"

    ''' <summary>
    ''' Draws debug overlay if Enabled is True and data exists.
    ''' </summary>
    Public Sub DrawDebugOverlay(g As Graphics, zoom As Single)
        If Not myEnabled OrElse Not HasData Then Return

        ' This refresh runs on every draw, so the markers follow the live shape rather than the
        ' values at capture time.
        RefreshLiveGeometry()

        ' Font sized to readable pixel size at any zoom
        Dim fontSize As Single = 10.0F / zoom
        Dim totalPointBounds As Single = 6.0F / zoom

        ' A new font is created and disposed on every draw.
        Using debugFont As New Font("Arial", fontSize, FontStyle.Bold)
            ' --- Calculation points ---
            If myHasClosingData Then
                DrawDebugPoint(g, myP1_TargetVertex, "P1 Target", Color.Yellow, Color.Black, debugFont, totalPointBounds)
                DrawDebugPoint(g, myP2_SecondVertex, "P2 SecondV", Color.Orange, Color.Black, debugFont, totalPointBounds)
                DrawDebugPoint(g, myP3_LastClicked, "P3 LastClick", Color.Red, Color.White, debugFont, totalPointBounds)
                ' The snap marker is 20% larger (7.2 units at zoom 1), so it stays visible over
                ' another marker on the same spot.
                DrawDebugPoint(g, myP5_SnapPoint, "P5 Snap", Color.Lime, Color.Black, debugFont, totalPointBounds * 1.2F)
            End If

            ' --- Actual stored geometry ---
            If myHasStoredShape Then
                Dim startLabel As String = If(myIsMergeSnap, "MergeEndTangent2", "OpenTangent2")
                DrawDebugPoint(g, myStartTangent1, startLabel & "(@V0)", Color.DarkOrange, Color.Black, debugFont, totalPointBounds)
                Dim endLabel As String = If(myIsMergeSnap, "MergeEndTangent2", "OpenTangent2")
                DrawDebugPoint(g, myEndTangent2, endLabel & "(@V1)", Color.HotPink, Color.Black, debugFont, totalPointBounds)

                ' Draw line from end tangent2 to start tangent1 for visual verification
                If myEndTangent2 <> PointF.Empty AndAlso myStartTangent1 <> PointF.Empty Then
                    Using linkPen As New Pen(Color.Cyan, 2.0F / zoom) With {.DashStyle = DashStyle.Dot}
                        g.DrawLine(linkPen, myEndTangent2, myStartTangent1)
                    End Using
                End If
            End If

            ' --- Debug status label ---
            DrawDebugStatusLabel(g, debugFont, zoom)
        End Using
    End Sub

    Private Sub DrawDebugPoint(g As Graphics, point As PointF, label As String, pointColor As Color, labelColor As Color, debugFont As Font, pointBounds As Single)
        If point.IsEmpty Then Exit Sub

        ' Draw point marker (filled colored ellipse)
        Using markerBrush As New SolidBrush(pointColor)
            ' Offsetting by half the size centres the ellipse on the point.
            g.FillEllipse(markerBrush, point.X - pointBounds / 2, point.Y - pointBounds / 2, pointBounds, pointBounds)
        End Using

        ' Draw label on a translucent background in the point color
        Using labelBg As New SolidBrush(Color.FromArgb(180, pointColor))
            Dim textSize As SizeF = g.MeasureString(label, debugFont)
            ' The label starts one marker width to the right of the point and is centred
            ' vertically on it.
            g.FillRectangle(labelBg, point.X + pointBounds, point.Y - textSize.Height / 2, textSize.Width, textSize.Height)

            ' Text drawn in the label color
            Using textBrush As New SolidBrush(labelColor)
                g.DrawString(label, debugFont, textBrush, point.X + pointBounds, point.Y - textSize.Height / 2)
            End Using
        End Using
    End Sub

    Private Sub DrawDebugStatusLabel(g As Graphics, debugFont As Font, zoom As Single)
        Dim statusText As String = If(myIsMergeSnap, "CLOSE_MERGE_SNAP — Debug overlay active", "CLOSE_OPEN — Debug overlay active")

        ' Small label near top-left, scaled by zoom
        Using bgBrush As New SolidBrush(Color.FromArgb(200, 0, 0, 0))
            ' The box uses the same 1/zoom scaling as the font, so its on-screen size stays fixed.
            g.FillRectangle(bgBrush, 10.0F / zoom, 50.0F / zoom, 300.0F / zoom, 30.0F / zoom)
            g.DrawString(statusText, debugFont, Brushes.White, 15.0F / zoom, 55.0F / zoom)
        End Using
    End Sub

#End Region

End Module
