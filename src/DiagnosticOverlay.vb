Imports System.Drawing.Drawing2D

    ''' <summary>
    ''' Temporäres Diagnose-Overlay zum Auffinden des fehlerhaften Koordinatensystemübergangs.
    ''' </summary>
    Friend Module DiagnosticOverlayData
        ''' <summary>
        ''' Construction points of one bend, in world coordinates. DrawOverlay converts them to
        ''' screen pixels. This is a value type, so CurrentDiagnosticData hands out a copy.
        ''' </summary>
        Friend Structure BendDiagnosticData
            Public Start As PointF                 ' A (Startpunkt)
            Public [End] As PointF                 ' B (Endpunkt)
            Public TangentPoint1 As PointF         ' S1 (Tangente am Start)
            Public TangentPoint2 As PointF         ' S2 (Tangente am Ende)
            Public ApexPoint As PointF             ' Geknickter Scheitelpunkt
            Public ApexPointOriginal As PointF     ' IP
            Public TangentDistance As Single       ' Verwendete Tangentenlänge
            Public Radius As Single                ' Radius des (Fillet-)Bogens
        End Structure

        ''' <summary>
        ''' True only after SetBendGeometry and until Reset. While False, DrawOverlay draws nothing.
        ''' </summary>
        Friend ReadOnly Property HasValidDiagnosticData As Boolean
            Get
                Return DiagnosticDataValid
            End Get
        End Property

        Friend ReadOnly Property CurrentDiagnosticData As BendDiagnosticData
            Get
                Return StoredDiagnosticData
            End Get
        End Property

        ''' <summary>
        ''' Clears the pending and active state, the counter, the vertex references and the validity
        ''' flag. The stored geometry is left in place but is no longer reported once the flag is
        ''' False. It also clears the closing geometry of SimpleShapeCloser.
        ''' </summary>
        Friend Sub Reset()
            IsPending = False
            IsActive = False
            PendingCount = 0
            DiagnosticDataValid = False
            VertexA = Nothing
            VertexB = Nothing
            VertexC = Nothing
            LineBendDrawer.SimpleShapeCloser.ClearClosingGeometry()
        End Sub

        ''' <summary>
        ''' The struct is filled completely before the validity flag is raised, so the flag never
        ''' marks a half-written record.
        ''' </summary>
        Friend Sub SetBendGeometry(start As PointF, [end] As PointF, s1 As PointF, s2 As PointF, apex As PointF, ipOriginal As PointF, dist As Single, r As Single)
            Dim data As New BendDiagnosticData With {
                .Start = start, .End = [end], .TangentPoint1 = s1, .TangentPoint2 = s2,
                .ApexPoint = apex, .ApexPointOriginal = ipOriginal, .TangentDistance = dist, .Radius = r
            }
            StoredDiagnosticData = data
            DiagnosticDataValid = True
        End Sub

        ''' <summary>
        ''' Stores the references as given. Nothing is accepted and is not checked.
        ''' </summary>
        Friend Sub SetVertices(vA As LineBendDrawer.Vertex, vB As LineBendDrawer.Vertex, v3 As LineBendDrawer.Vertex)
            VertexA = vA
            VertexB = vB
            VertexC = v3
        End Sub

        ''' <summary>
        ''' Pending state is cleared only on the change from active to inactive. Deactivating while
        ''' already inactive leaves IsPending and PendingCount unchanged, and activating never
        ''' touches them.
        ''' </summary>
        Friend Sub SetActive(isActiveNow As Boolean)
            If Not isActiveNow AndAlso IsActive Then
                IsPending = False
                PendingCount = 0
            End If
            IsActive = isActiveNow
        End Sub

        ''' <summary>
        ''' Module fields are shared by the whole application.
        ''' </summary>
        Friend StoredDiagnosticData As BendDiagnosticData
        Friend IsPending As Boolean = False
        Friend IsActive As Boolean = False
        Friend PendingCount As Integer = 0
        Friend DiagnosticDataValid As Boolean = False
        Friend VertexA As LineBendDrawer.Vertex = Nothing
        Friend VertexB As LineBendDrawer.Vertex = Nothing
        Friend VertexC As LineBendDrawer.Vertex = Nothing

        Friend Const SnapTolerance As Single = 10.0F
        Friend Const LabelDistance As Single = 25.0F
        Friend Const MaxPendingCount As Integer = 3
    End Module

    Friend Module DiagnosticOverlay
        ''' <summary>
        ''' Zeichnet das gesamte Debug-Overlay, falls Daten vorhanden sind.
        ''' </summary>
        Friend Sub DrawOverlay(ctx As LineBendDrawer.RenderContext)
            If Not DiagnosticOverlayData.HasValidDiagnosticData Then Return
            ' Daten aus dem Modul abrufen und zeichnen
            Dim data = DiagnosticOverlayData.CurrentDiagnosticData
            ' --- Day 407 FIX: Convert world coordinates to view coordinates for drawing ---
            Dim originalMatrix = ctx.G.Transform
            ' The Finally restores the world transform even if a conversion or draw throws. Later
            ' layers rely on it.
            Try
                ' --- Day 408 FIX: Reset transform to screen space for drawing UI elements ---
                ctx.G.ResetTransform()
                ' The transform is reset, so points are converted here. Label offsets, font size
                ' and marker size are then fixed pixel values, independent of zoom.
                Dim startScreen = LineBendDrawer.ViewManager.WorldToScreen(data.Start)
                Dim endScreen = LineBendDrawer.ViewManager.WorldToScreen(data.End)
                Dim s1Screen = LineBendDrawer.ViewManager.WorldToScreen(data.TangentPoint1)
                Dim s2Screen = LineBendDrawer.ViewManager.WorldToScreen(data.TangentPoint2)
                Dim apexScreen = LineBendDrawer.ViewManager.WorldToScreen(data.ApexPoint)
                Dim ipOriginalScreen = LineBendDrawer.ViewManager.WorldToScreen(data.ApexPointOriginal)

                ' Draw points with labels, now using screen points
                Using labelFont As New Font(c.fl.cht(), 12.0F, FontStyle.Bold)
                    ' Offsets are in pixels from the point to the label's top-left corner. For
                    ' example, this label sits 40 px left of and 25 px above its point. Labels
                    ' drawn later overlap earlier ones.
                    DrawLabeledPoint(ctx.G, c.fl.cex(), CType(startScreen, PointF), labelFont, Color.Yellow, Color.Black, -40, -25)
                    DrawLabeledPoint(ctx.G, c.fl.cey(), CType(endScreen, PointF), labelFont, Color.Lime, Color.Black, 15, 0)
                    DrawLabeledPoint(ctx.G, c.fl.cez(), CType(s1Screen, PointF), labelFont, Color.Red, Color.White, 15, 15)
                    DrawLabeledPoint(ctx.G, c.fl.cdw(), CType(s2Screen, PointF), labelFont, Color.Orange, Color.Black, 15, -25)
                    DrawLabeledPoint(ctx.G, c.fl.cdx(), CType(apexScreen, PointF), labelFont, Color.Cyan, Color.Black, 15, 15)
                    DrawLabeledPoint(ctx.G, c.fl.cil(), CType(ipOriginalScreen, PointF), labelFont, Color.Gray, Color.White, 0, -25)
                End Using
            Finally
                ' Puts back the saved copy so the following layers draw in world space again.
                ctx.G.Transform = originalMatrix
                originalMatrix.Dispose()
            End Try
        End Sub

        ''' <summary>
        ''' Zeichnet einen einzelnen Punkt mit Label, Leader-Linie und Kreuz.
        ''' </summary>
        Private Sub DrawLabeledPoint(g As Graphics, label As String, point As PointF, font As Font, leaderColor As Color, bgColor As Color, offsetX As Single, offsetY As Single)
            ' Position of the text label relative to the point
            Dim labelPos As New PointF(point.X + offsetX, point.Y + offsetY)

            ' Measure the text to get its size for the background rectangle
            Dim textSize = g.MeasureString(label, font)
            ' The box grows by the padding on every side. A 30×18 text at (100, 50) gets the box
            ' (97, 47, 36, 24).
            Dim padding As Single = 3.0F
            Dim labelBgRect As New RectangleF(labelPos.X - padding, labelPos.Y - padding, textSize.Width + padding * 2, textSize.Height + padding * 2)

            ' Draw background for the label
            Using bgBrush As New SolidBrush(leaderColor)
                ' The box is filled with leaderColor and outlined in black. The text below is
                ' drawn with bgColor.
                g.FillRectangle(bgBrush, labelBgRect)
            End Using
            Using bgPen As New Pen(Color.Black, 1) ' Outline for the background
                g.DrawRectangle(bgPen, labelBgRect.X, labelBgRect.Y, labelBgRect.Width, labelBgRect.Height)
            End Using

            ' Draw the text itself
            Using textBrush As New SolidBrush(bgColor)
                ' The leader line and marker drawn after this go over the box and text. The line
                ' runs from the text's centre to the point.
                g.DrawString(label, font, textBrush, labelPos.X, labelPos.Y)
            End Using

            ' Draw the leader line from the text box to the point
            DrawLeaderLine(g, labelPos.X + textSize.Width / 2, labelPos.Y + textSize.Height / 2, point)

            ' Draw the small cross marker at the exact location
            DrawMarker(g, point, leaderColor)
        End Sub

        ''' <summary>
        ''' Zeichnet eine Linie von einem Startpunkt zu einem Endpunkt.
        ''' </summary>
        Private Sub DrawLeaderLine(g As Graphics, startX As Single, startY As Single, endPoint As PointF)
            ' Fixed 2 px black pen, created and disposed on every call.
            Using leaderPen As New Pen(Color.Black, 2)
                g.DrawLine(leaderPen, startX, startY, endPoint.X, endPoint.Y)
            End Using
        End Sub

        ''' <summary>
        ''' Zeichnet eine kleine, gut sichtbare Markierung (Kreis mit Rand) an einer Position.
        ''' </summary>
        Private Sub DrawMarker(g As Graphics, point As PointF, color As Color)
            ' Draw the filled circle
            Using brush As New SolidBrush(color)
                ' A 10 px circle centred on the point (radius 5 px), outlined in black afterwards.
                g.FillEllipse(brush, point.X - 5, point.Y - 5, 10, 10)
            End Using
            ' Draw an outline for better visibility
            Using pen As New Pen(Color.Black, 1)
                g.DrawEllipse(pen, point.X - 5, point.Y - 5, 10, 10)
            End Using
        End Sub
    End Module
