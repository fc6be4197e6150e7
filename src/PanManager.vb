''' <summary>
''' Forwards pan start, update and stop calls unchanged to LineBendDrawer.ViewManager, passing the
''' screen points and canvas control through without keeping any state of its own.
''' </summary>
Public Module PanManager
    ' --- Gestion du panning ---

    Public Sub StartPanning(screenPoint As Point)
        LineBendDrawer.ViewManager.StartPan(screenPoint)
    End Sub

    Public Sub UpdatePan(currentPoint As Point, canvas As Control)
        LineBendDrawer.ViewManager.UpdatePan(currentPoint, canvas)
    End Sub

    Public Sub StopPanning()
        LineBendDrawer.ViewManager.StopPan()
    End Sub
End Module
