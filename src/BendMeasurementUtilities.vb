Imports System.Drawing.Drawing2D

''' <summary>
''' Utility functions for extracting bend angle information for measurement labels.
''' </summary>
Friend Module BendMeasurementUtilities
    ''' <summary>
    ''' Gets the three vertices (A, B, C) for the bend at the specified vertex index.
    ''' A and C are adjacent vertices, B is the center/apex vertex.
    ''' Returns empty PointF values if the bend cannot be determined.
    ''' </summary>
    Public Function GetBendVertices(shape As PolylineShape, bendVertexIndex As Integer) As Tuple(Of PointF, PointF, PointF)
        ' All three points empty means no bend. A real bend whose points all sit at the origin
        ' looks the same.
        Dim vertexCount = shape.VertexCount

        ' Need at least 3 vertices to have a bend
        If vertexCount < 3 Then Return Tuple.Create(PointF.Empty, PointF.Empty, PointF.Empty)

        ' Get the three vertices for the bend
        Dim centerVertex = shape.GetVertexAt(bendVertexIndex)
        ' The index is not range-checked here. An out-of-range index is rejected only if
        ' GetVertexAt returns Nothing.
        If centerVertex Is Nothing Then Return Tuple.Create(PointF.Empty, PointF.Empty, PointF.Empty)

        ' For closed polylines, handle wrap-around
        Dim prevIndex As Integer
        Dim nextIndex As Integer

        If shape.IsClosed Then
            ' vertexCount is added before Mod because VB Mod keeps the sign of the dividend.
            ' Example: index 0 of 5 gives previous 4 and next 1.
            prevIndex = ((bendVertexIndex - 1) + vertexCount) Mod vertexCount
            nextIndex = (bendVertexIndex + 1) Mod vertexCount
        Else
            ' For open paths, skip endpoints
            If bendVertexIndex = 0 OrElse bendVertexIndex = vertexCount - 1 Then
                ' The first and last vertex of an open path have only one neighbour, so they have
                ' no bend.
                Return Tuple.Create(PointF.Empty, PointF.Empty, PointF.Empty)
            End If
            prevIndex = bendVertexIndex - 1
            nextIndex = bendVertexIndex + 1
        End If

        Dim prevVertex = shape.GetVertexAt(prevIndex)
        Dim nextVertex = shape.GetVertexAt(nextIndex)

        If prevVertex Is Nothing OrElse nextVertex Is Nothing Then
            Return Tuple.Create(PointF.Empty, PointF.Empty, PointF.Empty)
        End If

        Return Tuple.Create(prevVertex.Position, centerVertex.Position, nextVertex.Position)
    End Function

    ''' <summary>
    ''' Computes the angle at the center vertex (B) formed by the three vertices.
    ''' Returns the absolute angle in degrees (0 to 180).
    ''' </summary>
    Public Function ComputeBendAngle(pointA As PointF, pointB As PointF, pointC As PointF) As Single
        Try
            ' Vector from B to A
            Dim vecBA = New PointF(pointA.X - pointB.X, pointA.Y - pointB.Y)
            ' Vector from B to C
            Dim vecBC = New PointF(pointC.X - pointB.X, pointC.Y - pointB.Y)

            ' Compute magnitudes
            Dim magBA = Math.Sqrt(vecBA.X * vecBA.X + vecBA.Y * vecBA.Y)
            ' Points closer than 0.001 to B return 0 instead of dividing by zero. The cosine is
            ' then clamped to [-1, 1], because rounding can push it just past 1 and make Acos
            ' return NaN.
            Dim magBC = Math.Sqrt(vecBC.X * vecBC.X + vecBC.Y * vecBC.Y)

            ' Avoid division by zero
            If magBA < 0.001 OrElse magBC < 0.001 Then Return 0.0F

            ' Compute dot product
            Dim dot = vecBA.X * vecBC.X + vecBA.Y * vecBC.Y

            ' Compute angle in radians, then convert to degrees
            Dim angleRadians = Math.Acos(Math.Max(-1.0, Math.Min(1.0, dot / (magBA * magBC))))
            ' Example: A(1,0), B(0,0), C(0,1) give 90. A straight run gives 180 and a full
            ' fold-back gives 0.
            Dim angleDegrees = CSng(angleRadians * 180.0 / Math.PI)

            Return Math.Abs(angleDegrees)
        Catch ex As Exception
            ' Any exception gives 0, the same value as a degenerate bend.
            Return 0.0F
        End Try
    End Function

    ''' <summary>
    ''' Formats the bend angle for display.
    ''' </summary>
    Public Function FormatBendAngle(angleDegrees As Single) As String
        Return String.Format(c.fl.chi(), Math.Abs(angleDegrees))
    End Function

    ''' <summary>
    ''' Formats an arc bend radius for display.
    ''' </summary>
    Public Function FormatBendRadius(radius As Single) As String
        Return "R" & radius.ToString("0.##")
    End Function

    ''' <summary>
    ''' Calculates the length of a Bezier arc by flattening it.
    ''' </summary>
    Public Function CalculateBezierArcLength(startPoint As PointF, control1 As PointF, control2 As PointF, endPoint As PointF) As Single
        Dim arcLength As Single = 0.0F

        Using path As New GraphicsPath()
            path.AddBezier(startPoint, control1, control2, endPoint)
            ' A flatness of 0.1 makes the chords stay within 0.1 of the curve. The summed chords
            ' slightly underestimate the true arc length. Passing Nothing applies no transform.
            path.Flatten(Nothing, 0.1F)

            ' A path that flattens to one point or none has length 0.
            If path.PointCount > 1 Then
                Dim points = path.PathPoints
                For j = 0 To points.Length - 2
                    arcLength += GeometryUtils_Core.Distance(points(j), points(j + 1))
                Next
            End If
        End Using

        Return arcLength
    End Function

    ''' <summary>
    ''' Calculates the midpoint of a line segment defined by two points.
    ''' </summary>
    Public Function GetMidpoint(pointA As PointF, pointB As PointF) As PointF
        Return New PointF((pointA.X + pointB.X) / 2.0F, (pointA.Y + pointB.Y) / 2.0F)
    End Function

    ''' <summary>
    ''' Gets the zoom-adjusted measurement label font size.
    ''' Font size scales inversely with zoom so labels remain readable at any zoom level.
    ''' </summary>
    Public Function GetMeasurementFontSize() As Single
        ' The size steps down as zoom rises. Example: zoom 1.5 gives 8, zoom 0.3 gives 10, and
        ' below 0.25 it is 12.
        Dim zoom = ViewManager.GetZoomFactor()

        ' Scale font size inversely with zoom to keep labels readable
        If zoom >= 3.0F Then Return 6.0F
        If zoom >= 2.0F Then Return 7.0F
        If zoom >= 1.0F Then Return 8.0F
        If zoom >= 0.5F Then Return 9.0F
        If zoom >= 0.25F Then Return 10.0F
        Return 12.0F
    End Function

End Module
