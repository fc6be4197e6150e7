''' <summary>
''' Shape-level steps of canvas interactions.
''' </summary>
Public Module ShapeManager

    ''' <summary>
    ''' Called after a library template is dropped and selected: places the selection handles and
    ''' toolbar on the dropped shapes and captures the hovered vertex, so the next press on a
    ''' handle or vertex can start a drag.
    ''' </summary>
    Public Sub HandlePotentialDragStart(form As Form1)
        selectionpivot.UpdateSelectionPivot(form)
        DragInitiationHandler.CapturePotentialDragTarget(form)
    End Sub

End Module
