''' <summary>
''' Holds the visible world rectangle of the canvas so renderers can skip shapes outside it.
''' </summary>
Public Module ViewportCulling

    Private _viewport As RectangleF = RectangleF.Empty

    ''' <summary>
    ''' Stores the world rectangle seen by a panel of the given pixel size under the current zoom
    ''' and pan. Called once per paint, before any shape is drawn.
    ''' </summary>
    Public Sub UpdateViewport(panelWidth As Integer, panelHeight As Integer)
        Dim topLeft = ViewManager.ScreenToWorld(New Point(0, 0))
        Dim bottomRight = ViewManager.ScreenToWorld(New Point(panelWidth, panelHeight))
        _viewport = RectangleF.FromLTRB(topLeft.X, topLeft.Y, bottomRight.X, bottomRight.Y)
    End Sub

    ''' <summary>
    ''' True when the world bounds overlap the viewport stored by the last UpdateViewport.
    ''' </summary>
    Public Function IsVisible(worldBounds As RectangleF) As Boolean
        Return _viewport.IntersectsWith(worldBounds)
    End Function

End Module
