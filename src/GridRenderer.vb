Imports System.Windows.Forms
Imports System.Runtime.InteropServices

''' <summary>
''' Verantwortlich für das Zeichnen des Gitters und des Koordinatenursprungs.
''' </summary>
Public Module GridRenderer

    ''' <summary>
    ''' Grid lines are drawn in world coordinates through the current transform. The origin
    ''' marker is drawn even when the grid is hidden.
    ''' </summary>
    Public Sub DrawGrid(ctx As RenderContext, canvas As Control)
        If ViewManager.IsGridVisible Then
            Try
                ' --- START FIX: Geänderte Zeichenlogik, um Rasterradius als Priorität zu behandeln ---
                Dim gridSize As Single

                ' Wir müssen auf die Form1-Instanz zugreifen, um die UI-Checkbox abzufragen.
                ' Dies ist ein pragmatischer Ansatz, um das Problem schnell zu lösen.
                Dim mainForm = TryCast(System.Windows.Forms.Application.OpenForms(c.fl.caj()), Form1)

                ' Prüfen, ob die "Grid to Radius"-Checkbox in der UI aktiv ist.
                ' Wenn ja, wird der Radius ignoriert und die feste Rastergröße verwendet.
                If mainForm IsNot Nothing AndAlso mainForm.ToolbarControl1.chkGridToRadius.Checked Then
                    ' --- Priorität 1: Feste Rastergröße, wenn Checkbox aktiv ist ---
                    gridSize = ViewManager.GridSize
                Else
                    ' --- Priorität 2: Dynamische Anpassung BASIEREND AUF der festen Rastergröße ---
                    ' Das Raster passt sich nur an, wenn es zu nah oder zu weit gezoomt wird.
                    Dim baseGridSize = ViewManager.GridSize

                    ' Requires GridSize > 0 and Zoom > 0, otherwise the doubling loop never
                    ' ends. Spacing doubles until it is at least 60 px on screen. It then
                    ' halves while above 120 px, but never below the base size. Example: base
                    ' 10 at zoom 0.5 gives 5 px, then 10, 20 and 40 px, ending at size 80 (40
                    ' px on screen). At zoom 20 the base stays at 200 px.
                    gridSize = baseGridSize ' Start von der Benutzereinstellung
                    ' Zoom-in
                    While gridSize * ctx.Zoom < 60.0F
                        gridSize *= 2
                    End While
                    ' Zoom-out (loop is safe because grid size will not go below the base grid size)
                    While gridSize * ctx.Zoom > 120.0F AndAlso gridSize > baseGridSize
                        gridSize /= 2
                    End While
                End If
                ' --- END FIX ---

                Dim topLeft As PointF = ViewManager.ScreenToWorld(New Point(0, 0))
                ' The visible world rectangle, taken from the screen corners. The loops below
                ' cover exactly this range.
                Dim bottomRight As PointF = ViewManager.ScreenToWorld(New Point(CType(canvas.Width, Integer), CType(canvas.Height, Integer)))

                Dim finePen = GdiCache.GetPen(RenderingConstants.GRID_COLOR_MINOR, ctx.ThinPenWidth())
                Dim majorPen = GdiCache.GetPen(RenderingConstants.GRID_COLOR_MAJOR, ctx.ThinPenWidth())
                ' The index counts grid steps from the world origin. Major lines therefore sit
                ' at multiples of 5 × gridSize and stay fixed while panning. Negative indexes
                ' count too: -5 Mod 5 = 0.
                Dim majorGridInterval As Integer = 5

                ' Vertikale Linien
                Dim xStart As Double = Math.Floor(topLeft.X / gridSize) * gridSize
                ' xStart is already a multiple of gridSize, so this is an exact step count.
                ' Example: topLeft.X = -37 with size 10 gives xStart -40 and index -4.
                Dim xIndex As Long = CLng(Math.Floor(xStart / gridSize))
                For x As Double = xStart To bottomRight.X Step gridSize
                    Dim pen = If(xIndex Mod majorGridInterval = 0, majorPen, finePen)
                    ctx.G.DrawLine(pen, CType(x, Single), topLeft.Y, CType(x, Single), bottomRight.Y)
                    xIndex += 1
                Next

                ' Horizontale Linien
                Dim yStart As Double = Math.Floor(topLeft.Y / gridSize) * gridSize
                Dim yIndex As Long = CLng(Math.Floor(yStart / gridSize))
                For y As Double = yStart To bottomRight.Y Step gridSize
                    Dim pen = If(yIndex Mod majorGridInterval = 0, majorPen, finePen)
                    ctx.G.DrawLine(pen, topLeft.X, CType(y, Single), bottomRight.X, CType(y, Single))
                    yIndex += 1
                Next
            Catch ex As Exception
            End Try
        End If
        ' Outside the visibility check, so the origin is always marked.
        DrawOriginMarker(ctx)
    End Sub

    ''' <summary>
    ''' Arm length is in world units, so the cross scales with zoom while the pen width does
    ''' not.
    ''' </summary>
    Private Sub DrawOriginMarker(ctx As RenderContext)
        Const Cross_SIZE As Single = 10.0F
        Dim pen = GdiCache.GetPen(RenderingConstants.ERROR_COLOR, ctx.FinePenWidth())
        ctx.G.DrawLine(pen, -Cross_SIZE, 0, Cross_SIZE, 0)
        ctx.G.DrawLine(pen, 0, -Cross_SIZE, 0, Cross_SIZE)
    End Sub
End Module
