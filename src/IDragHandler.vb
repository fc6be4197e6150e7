' Handles one drag on a Form1, from pointer moves through preview drawing to a final ICommand
' describing the result.
Imports System.Drawing.Drawing2D

Public Interface IDragHandler
    Sub HandleDragMove(form As Form1, currentMousePos As PointF)
    Function FinalizeDrag(form As Form1, endMousePos As PointF) As ICommand
    Sub RenderPreview(ctx As RenderContext, form As Form1)
End Interface
