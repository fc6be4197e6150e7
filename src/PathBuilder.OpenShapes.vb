' =====================================================================
' File: PathBuilder.OpenShapes.vb
' Purpose: Construction logic for open shapes (polylines, wires, signals)
' =====================================================================

Option Strict On
Option Explicit On
Option Infer On

Imports System.Drawing.Drawing2D

Public Module PathBuilder_OpenShapes

    ''' <summary>
    ''' ULTRAFAST PATH: Renders open shapes using pre-stored geometry from vertices.
    ''' </summary>
    ''' <remarks>
    ''' USED FOR: Polylines, wires, signals (open shapes)
    '''
    ''' PERFORMANCE: This uses vertex positions and stored geometry where available.
    ''' </remarks>
    Friend Sub AddPolylineShapeUsingStoredGeometry(ByVal path As GraphicsPath, ByVal ps As PolylineShape, ByVal model As DrawingModel)
        Dim vertices As List(Of Vertex) = ps.Vertices

        Dim vCount As Integer = vertices.Count
        ' Fewer than two vertices adds nothing to the path.
        If vCount < 2 Then Return

        ' Start with first vertex position (cached for performance)
        Dim prevPoint As PointF = VertexPositionCache.GetPosition(vertices(0))

        ' The zero-length line anchors the figure at the first vertex, and later AddLine calls
        ' connect from this point.
        path.AddLine(prevPoint, prevPoint)

        ' Process intermediate vertices using stored tangent point geometry
        For i As Integer = 1 To vCount - 2
            ' Only interior vertices go through the bend helper. The first and last vertices never
            ' get a bend from it.
            prevPoint = PathBuilder_Helpers.AddLineWithBendGeometry(path, prevPoint, vertices(i - 1), vertices(i), vertices(i + 1))
        Next

        ' Final segment to last vertex - use stored geometry if available
        Dim lastV As Vertex = vertices(vCount - 1)

        ' Use stored bend geometry for both completed and dropped vertices
        ' This ensures real-time movement during moves/drags works correctly
        If lastV.HasStoredBendGeometry AndAlso lastV.IsGeometryTrusted Then
            ' Abs keeps the arc rectangle positive for a negative radius.
            Dim radius As Single = CSng(Math.Abs(lastV.BendRadius))

            If radius >= 0.01F Then
                ' Check if we have stored tangent points (asymmetric geometry)
                Dim hasTangentPoints As Boolean = Not lastV.StoredBendTangent1.IsEmpty AndAlso Not lastV.StoredBendTangent2.IsEmpty

                ' With stored tangents the figure ends at the end of the stored arc instead of at
                ' the vertex position.
                If hasTangentPoints Then
                    ' Asymmetric case: line to first tangent point
                    path.AddLine(prevPoint, lastV.StoredBendTangent1)

                    ' Then add the stored arc
                    Dim arcRect As New RectangleF(lastV.StoredBendCenter.X - radius, lastV.StoredBendCenter.Y - radius, radius * 2, radius * 2)
                    ' A zero-size rectangle adds no arc, and the figure then ends at
                    ' StoredBendTangent1.
                    If arcRect.Width > 0 AndAlso arcRect.Height > 0 Then
                        path.AddArc(arcRect, lastV.StoredBendStartAngle, lastV.StoredBendSweepAngle)
                    End If
                Else
                    ' Symmetric case: just line to vertex position
                    path.AddLine(prevPoint, VertexPositionCache.GetPosition(lastV))
                End If
            Else
                ' Simple bend (no radius) - use cached vertex position
                path.AddLine(prevPoint, VertexPositionCache.GetPosition(lastV))
            End If
        Else
            ' No bend geometry - use cached vertex position
            path.AddLine(prevPoint, VertexPositionCache.GetPosition(lastV))
        End If

    End Sub
End Module
