Option Explicit On
Imports System.Drawing.Drawing2D
Imports System.Diagnostics.CodeAnalysis


''' <summary>
''' Module-level state shared by every caller. UpdateSelectionPivot fills handlePositions,
''' lastBounds and lastRotationAngle; DrawSelectionPivot and HandleTest only read them.
''' </summary>
Friend Module selectionpivot
    Private Const ROTATION_MARKER_DISTANCE As Single = 30.0F
    Private Const HANDLE_SIZE As Single = 10.0F
    ' Handle keys; DragManager.InitializeDrag starts a rotation on "rotation_point".
    Private Const BORNE_TOP_LEFT As String = "top_left"
    Private Const BORNE_TOP_RIGHT As String = "top_right"
    Private Const BORNE_BOTTOM_LEFT As String = "bottom_left"
    Private Const BORNE_BOTTOM_RIGHT As String = "bottom_right"
    Private Const ROTATION_MARKER As String = "rotation_point"
    Private Const MODIFY_DROPDOWN As String = "btnMore"

    ' Dictionnaire pour stocker les positions des poignées 
    Private handlePositions As Dictionary(Of String, PointF) = New Dictionary(Of String, PointF)
    Private lastRotationAngle As Single = 0.0F
    Private lastBounds As RectangleF = RectangleF.Empty

    ''' <summary>
    ''' Updates the SelectionPivot position and visibility based on the current selection bounds.
    ''' Calculates the positions of interactive handles (borders, corners, rotation).
    ''' </summary>
    Public Sub UpdateSelectionPivot(form As Form1)
        If form Is Nothing Then Return

        ' Get the current drag handler to check for active rotation
        Dim currentDragHandler As IDragHandler = DragManager.GetActiveDragHandler()

        ' Get bounds and rotation angle
        Dim boundsToUse As RectangleF
        Dim currentAngle As Single = 0.0F

        ' Check if we're in the middle of a rotation operation
        If TypeOf currentDragHandler Is RotationDragHandler Then
            Dim rotHandler = DirectCast(currentDragHandler, RotationDragHandler)
            ' Use the original bounds and current angle from the handler
            boundsToUse = rotHandler.OriginalBounds
            currentAngle = rotHandler.GetCurrentRotationAngle()
        Else
            ' Not rotating - use the normal selection bounds
            boundsToUse = SelectionManager.GetOverallSelectionBounds()
        End If

        UpdateSelectionPivot(form, boundsToUse, currentAngle)
    End Sub

    Public Sub ResetSelectionPivot(form As Form1)
        ' An empty handle table makes DrawSelectionPivot and HandleTest return at once.
        handlePositions.Clear()
        ' Hide the selection toolbar when selection is cleared
        If form IsNot Nothing AndAlso form.SelectionToolbar1.Visible Then
            form.SelectionToolbar1.Visible = False
        End If
    End Sub

    '''<summary>
    '''La fonction de rotation va en profiter pour toutelogique de mouvement
    '''   Mettre a jour   handlePositions uniquement sans affichage , vu que la position sera 
    '''   complement calculée par le code OnPaint du form
    '''   'automatiquement et  c'est le OnPaint qui donera les ordres graphique de tracer 
    '''    Les bornes  et la gestion de la rotation
    '''</summary>
    Private Sub UpdateSelectionPivot(form As Form1, bounds As RectangleF, currentAngle As Single)
        ' Stored before the checks below, so lastBounds can hold empty bounds after a reset.
        ' Drawing still stops because handlePositions is empty.
        lastRotationAngle = currentAngle
        lastBounds = bounds

        ' Bounds with zero width or height count as empty, so they hide the pivot and the
        ' toolbar.
        If form Is Nothing OrElse Not SelectionManager.HasSelection OrElse bounds.IsEmpty Then
            ResetSelectionPivot(form)
            Return
        End If

        ' Clear previous positions before calculating new ones
        handlePositions.Clear()

        ' Get current zoom factor to adjust element sizes and distances
        Dim currentZoom As Single = ViewManager.GetZoomFactor()


        ' Adjust distances based on zoom factor
        Dim RotMarkerDistance As Single = ROTATION_MARKER_DISTANCE / currentZoom


        ' Calculer les coordonnées non rotées des bornes
        Dim centerX = bounds.Left + bounds.Width / 2
        Dim centerY = bounds.Top + bounds.Height / 2
        Dim nonRotatedBornes As New Dictionary(Of String, PointF) From {
            {BORNE_TOP_LEFT, New PointF(bounds.Left, bounds.Top)},
            {BORNE_TOP_RIGHT, New PointF(bounds.Right, bounds.Top)},
            {BORNE_BOTTOM_LEFT, New PointF(bounds.Left, bounds.Bottom)},
            {BORNE_BOTTOM_RIGHT, New PointF(bounds.Right, bounds.Bottom)}
        }

        ' Position du marqueur de rotation
        Dim rotationStart As New PointF(centerX, bounds.Top)
        ' The marker distance is ROTATION_MARKER_DISTANCE divided by zoom, so it stays 30
        ' screen pixels. At zoom 2 it is 15 world units.
        Dim rotationMarker As New PointF(rotationStart.X, rotationStart.Y - RotMarkerDistance)

        ' Appliquer la rotation aux coordonnées et stocker les positions exactes
        handlePositions(ROTATION_MARKER) = GeometryUtils_Core.RotatePoint(rotationMarker, New PointF(centerX, centerY), currentAngle)

        ' All four corners and the marker are rotated about the box center by the same angle.
        ' After this, either all five keys exist or none do.
        For Each key In nonRotatedBornes.Keys
            handlePositions(key) = GeometryUtils_Core.RotatePoint(nonRotatedBornes(key), New PointF(centerX, centerY), currentAngle)
        Next

        ' Utiliser les positions mises à jour pour la barre d'outils
        Dim handleTopLeft As PointF = handlePositions(BORNE_TOP_RIGHT)
        Dim toolbarScreenPoint As Point = form.CanvasControl1.Panel.PointToScreen(ViewManager.WorldToScreen(handleTopLeft))
        Dim formClientPoint As Point = form.PointToClient(toolbarScreenPoint)

        ' The toolbar's bottom edge sits on that handle.
        form.SelectionToolbar1.Location = New Point(formClientPoint.X, formClientPoint.Y - form.SelectionToolbar1.Height)

        ' Make the toolbar visible ONLY if it's not already visible
        If Not form.SelectionToolbar1.Visible Then
            form.SelectionToolbar1.Visible = True
        End If
        ' Always ensure it's brought to front
        form.SelectionToolbar1.BringToFront()

    End Sub

    ''' <summary>
    ''' Dessine le pivot (juste le pivot) sur le graph
    ''' </summary>
    <SuppressMessage("Style", "IDE0090")>
    Public Sub DrawSelectionPivot(context As RenderContext)
        ' Nothing is drawn until UpdateSelectionPivot has filled the handles.
        If handlePositions.Count = 0 Then Return ' Rien à dessiner si pas calculé

        ' Use the passed context's Graphics object
        Dim g As Graphics = context.G

        ' --- Define Brushes and Pens using Cache and context info ---
        Dim handleBrush As SolidBrush = GdiCache.GetBrush(Color.White) ' Fill color for handles
        ' Sizes are given in screen pixels and converted with ToWorld, so on-screen thickness
        ' does not change with zoom.
        Dim handleOutlinePen As Pen = GdiCache.GetPen(Color.DodgerBlue, context.ToWorld(1.5F)) ' Outline for reference handles
        Dim lineMarkerPen As Pen = GdiCache.GetPen(Color.DodgerBlue, context.ThinPenWidth()) ' Thin pen for marker lines

        ' Common borders (thin lines)
        Dim lastBoundsToUse As RectangleF = lastBounds
        ' Thin connector from the rotated top-middle of the box to the rotation marker.
        If Not lastBoundsToUse.IsEmpty Then
            Dim boundsCenter As New PointF(lastBoundsToUse.Left + lastBoundsToUse.Width / 2, lastBoundsToUse.Top + lastBoundsToUse.Height / 2)
            Dim topMiddleNonRotated As New PointF(boundsCenter.X, lastBoundsToUse.Top)
            Dim topMiddleRotated As PointF = GeometryUtils_Core.RotatePoint(topMiddleNonRotated, boundsCenter, lastRotationAngle)

            g.DrawLine(lineMarkerPen, topMiddleRotated, handlePositions(ROTATION_MARKER))
        End If


        '  Rotation Handle (Circle + Arrow) ---
        Dim dotSize As Single = context.ToWorld(HANDLE_SIZE) ' Cohérent taille des coins
        ' Corners and the rotation dot share this 10-pixel size, so one offset centers both on
        ' their point.
        Dim dotOffset As Single = dotSize / 2
        Dim rotHandlePos As PointF = handlePositions(ROTATION_MARKER)
        ' Draw filled circle
        g.FillEllipse(handleBrush, rotHandlePos.X - dotOffset, rotHandlePos.Y - dotOffset, dotSize, dotSize)
        ' Draw circle outline
        g.DrawEllipse(handleOutlinePen, rotHandlePos.X - dotOffset, rotHandlePos.Y - dotOffset, dotSize, dotSize)
        ' Draw small arrow inside
        Dim arrowSize = dotSize * 0.6F
        Dim arrowOffset = arrowSize / 2
        Dim arrowPen As Pen = GdiCache.GetPen(Color.DodgerBlue, context.ThinPenWidth()) ' Very thin pen for arrow
        ' GDI+ angles run clockwise from the x-axis. Starting at 45° and sweeping 270° leaves
        ' a gap near the upper right for the arrow head.
        g.DrawArc(arrowPen, rotHandlePos.X - arrowOffset, rotHandlePos.Y - arrowOffset, arrowSize, arrowSize, 45, 270)
        ' Arrow head (simple triangle)
        Dim arrowTipX = rotHandlePos.X + arrowOffset * 0.7F
        Dim arrowTipY = rotHandlePos.Y - arrowOffset * 0.7F
        g.DrawLine(arrowPen, arrowTipX, arrowTipY, arrowTipX - arrowSize * 0.3F, arrowTipY)
        g.DrawLine(arrowPen, arrowTipX, arrowTipY, arrowTipX, arrowTipY + arrowSize * 0.3F)


        ' --- Draw Reference Handles (Rectangles) ---
        ' Loop only through corners defined in handlePositions
        Dim cornerMarkers = New String() {
            BORNE_TOP_LEFT,
            BORNE_TOP_RIGHT,
            BORNE_BOTTOM_LEFT,
            BORNE_BOTTOM_RIGHT
        }

        For Each key In cornerMarkers
            ' The indexer throws if a corner key is missing. That cannot happen once the count
            ' check above passes, because all keys are stored together.
            Dim pos As PointF = handlePositions(key)
            Dim rect As New RectangleF(pos.X - dotOffset, pos.Y - dotOffset, dotSize, dotSize)

            ' Draw filled rectangle background
            g.FillRectangle(handleBrush, rect)
            ' Draw rectangle outline
            g.DrawRectangle(handleOutlinePen, rect.X, rect.Y, rect.Width, rect.Height)
        Next

    End Sub


    ''' <summary>
    ''' Teste si le curseur est proche d'une borne
    ''' </summary>
    Public Function HandleTest(point As PointF) As String
        ' The hit radius is 5 screen pixels in world units. The first handle in dictionary
        ' order within that radius wins. Corners come back formatted with Ui_ResizingDrag; the
        ' rotation marker comes back as its bare key, which lets callers tell them apart.
        If handlePositions.Count = 0 Then Return Nothing ' Retourne Nothing si pas de handles
        Dim currentZoom As Single = ViewManager.GetZoomFactor()
        Dim testRadius As Single = 5.0F / currentZoom

        For Each kvp As KeyValuePair(Of String, PointF) In handlePositions
            If (GeometryUtils_Core.Distance(point, kvp.Value) <= testRadius) Then
                If kvp.Key <> ROTATION_MARKER Then
                    Return String.Format(CoordinateInfo.Current.Ui_ResizingDrag, kvp.Key)
                Else
                    Return kvp.Key
                End If
            End If
        Next

        Return Nothing
    End Function


    ''' <summary>
    ''' Get the current screen location for the popup menu (relative to the screen top-left)
    ''' </summary>
    ''' <returns>Position in screen coordinates of the action tool buttons</returns>
    Public Function GetActionToolButtonsLocation(form As Form1) As Point
        ' Identify the control we want to position the popup near
        ' Utiliser directement le menu déroulant du toolstrip au lieu de son parent
        If form Is Nothing Then
            ' Fallback to mouse position if the form is null (unexpected)
            Return Cursor.Position
        End If

        ' Get the selection toolbar 
        Dim toolbar = form.SelectionToolbar1
        ' With no visible toolbar there is no anchor, so the cursor position is used.
        If toolbar Is Nothing OrElse Not toolbar.Visible Then
            ' If toolbar is not visible or null, fallback to mouse
            Return Cursor.Position
        End If

        ' Find the DropDownButton in the toolbar directly by name
        Dim dropDown As Control = toolbar.Controls(MODIFY_DROPDOWN)

        If dropDown IsNot Nothing Then
            ' Position just below the control
            Dim pos = New Point(dropDown.Left, dropDown.Bottom)
            ' Bottom-left of the dropdown, converted from toolbar to screen coordinates.
            Return toolbar.PointToScreen(pos)
        End If

        ' Fallback to the current mouse position (should not happen if resize toolstrip visible)
        Return Cursor.Position
    End Function

End Module
