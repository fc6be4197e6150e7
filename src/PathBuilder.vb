Imports System.Drawing.Drawing2D

''' <summary>
''' Builds GraphicsPath objects for rendering.
''' </summary>
Public Module PathBuilder

    ''' <summary>
    ''' Builds a GraphicsPath for a completed PolylineShape, using the open or closed shape builder.
    ''' </summary>
    Public Function BuildPathFromShape(shape As PolylineShape, drawingModel As DrawingModel) As GraphicsPath
        Dim path As New GraphicsPath()
        ' Fewer than two vertices yields an empty path rather than Nothing, so callers can always
        ' draw and dispose it.
        If shape Is Nothing OrElse shape.VertexCount < 2 Then Return path

        ' Any exception is swallowed, and the path is returned with whatever figures were added
        ' before it.
        Try

            If Not shape.IsClosed Then
                ' Open shape path logic
                PathBuilder_OpenShapes.AddPolylineShapeUsingStoredGeometry(path, shape, drawingModel)
            Else
                PathBuilder_ClosedShapes.BuildPathClosedShape(path, shape, drawingModel)
            End If
        Catch ex As Exception
        End Try

        Return path
    End Function

    Public Function BuildPathFromVertices(verticesToBuild As List(Of Vertex), Optional finalMousePos As PointF? = Nothing) As GraphicsPath
        Return PathBuilder_ActiveLine.BuildPathFromVertices(verticesToBuild, finalMousePos)
    End Function

End Module
