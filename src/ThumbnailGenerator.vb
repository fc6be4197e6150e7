Imports System.Drawing.Drawing2D
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' Draws library thumbnails at the gallery's image size.
''' </summary>
Public Module ThumbnailGenerator
    Private Const ThumbnailSize As Integer = 128
    ''' <summary>Space left free on each side of the drawing.</summary>
    Private Const Margin As Integer = 8

    ''' <summary>
    ''' Draws the shapes' paths, scaled uniformly and centred, into a 128x128 PNG. The paths are
    ''' transformed rather than the Graphics, so the pen keeps its width at any scale. Returns
    ''' Nothing when there is nothing to draw or drawing fails; the panel shows no image then.
    ''' </summary>
    Public Function GenerateThumbnail(shapes As List(Of PolylineShape), drawingModel As DrawingModel) As Byte()
        Dim allPaths = shapes.Select(Function(s) PathBuilder.BuildPathFromShape(s, drawingModel)).ToList()
        Try
            ' A shape with fewer than two vertices gives an empty path, which has no bounds.
            Dim paths = allPaths.Where(Function(p) p.PointCount > 0).ToList()
            If paths.Count = 0 Then Return Nothing
            Dim bounds = paths(0).GetBounds()
            For Each p In paths
                bounds = RectangleF.Union(bounds, p.GetBounds())
            Next

            ' Example: a 300 x 100 drawing gets scale 112 / 300, so its width fills 112 of the
            ' 128 pixels and it is centred vertically.
            Dim scale = CSng((ThumbnailSize - 2 * Margin) / Math.Max(1.0F, Math.Max(bounds.Width, bounds.Height)))
            Using m As New Matrix()
                m.Translate(ThumbnailSize / 2.0F, ThumbnailSize / 2.0F)
                m.Scale(scale, scale)
                m.Translate(-(bounds.Left + bounds.Width / 2), -(bounds.Top + bounds.Height / 2))
                For Each p In paths
                    p.Transform(m)
                Next
            End Using

            Using bmp As New Bitmap(ThumbnailSize, ThumbnailSize, PixelFormat.Format32bppArgb),
                  g = Graphics.FromImage(bmp),
                  pen As New Pen(RenderingConstants.LINE_COLOR, 2),
                  ms As New MemoryStream()
                g.Clear(Color.Transparent)
                g.SmoothingMode = SmoothingMode.AntiAlias
                For Each p In paths
                    g.DrawPath(pen, p)
                Next
                bmp.Save(ms, ImageFormat.Png)
                Return ms.ToArray()
            End Using
        Catch ex As Exception
            Return Nothing
        Finally
            For Each p In allPaths
                p.Dispose()
            Next
        End Try
    End Function
End Module
