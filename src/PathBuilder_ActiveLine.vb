Imports System.Drawing.Drawing2D

Public Module PathBuilder_ActiveLine

    Friend Function BuildPathFromVertices(verticesToBuild As List(Of Vertex), Optional finalMousePos As PointF? = Nothing) As GraphicsPath
        Dim path As New GraphicsPath()
        ' An empty list gives an empty path. The mouse position alone draws nothing.
        If verticesToBuild.Count = 0 Then Return path

        Try
            Dim startWorld As PointF = VertexPositionCache.GetPosition(verticesToBuild(0))
            ' A zero-length line puts the start point into the figure, so a single committed
            ' vertex still yields a non-empty path.
            path.AddLine(startWorld, startWorld)
            Dim prevWorld As PointF = startWorld

            ' Loop through segments between actual committed vertices
            If verticesToBuild.Count > 1 Then
                For i As Integer = 1 To verticesToBuild.Count - 1
                    Dim vtxPrev = verticesToBuild(i - 1)
                    Dim vtxCurr = verticesToBuild(i)

                    ' Determine vtxNext: could be the last committed vertex or nothing if final mouse pos is handled separately
                    Dim vtxNext As Vertex = Nothing
                    ' The last committed vertex bends toward the live mouse position, so its bend
                    ' updates as the cursor moves.
                    If i = verticesToBuild.Count - 1 Then
                        ' This is the last committed vertex. The segment extends to the mouse pos (handled by finalMousePos)

                        If finalMousePos.HasValue Then
                            ' Create a temporary vertex from mouse position for the final bend calculation
                            vtxNext = New Vertex(finalMousePos.Value, 0)
                        Else
                            ' No mouse position, just draw line to the last vertex (shouldn't happen in drawing mode)
                            Dim endWorld As PointF = VertexPositionCache.GetPosition(vtxCurr)
                            ' Without a mouse position, the last vertex is reached with a plain
                            ' line and no bend.
                            path.AddLine(prevWorld, endWorld)
                            prevWorld = endWorld
                            Continue For
                        End If
                    Else
                        vtxNext = verticesToBuild(i + 1)
                    End If

                    ' Use the helper, which will now see vtxCurr as an endpoint if vtxNext is Nothing
                    prevWorld = PathBuilder_Helpers.AddLineWithBendGeometry(path, prevWorld, vtxPrev, vtxCurr, vtxNext)

                Next i
            End If

            ' After the loop, draw the final segment to the mouse position
            BuildPathFinalSegmentWithDynamicBend(path, prevWorld, verticesToBuild, finalMousePos)

        Catch ex As Exception
        End Try

        Return path
    End Function


    Private Sub BuildPathFinalSegmentWithDynamicBend(path As GraphicsPath, prevWorld As PointF, verticesToBuild As List(Of Vertex), finalMousePos As PointF?)
        If finalMousePos.HasValue Then
            Dim mousePos As PointF = finalMousePos.Value
            ' Only the two placing phases draw the rubber-band segment. Any other phase leaves the
            ' path without it.
            Select Case InteractionState.CurrentDrawingPhase
                Case DrawingPhase.WaitingForFirstPoint
                    Return ' Do not draw a line from the origin.

                Case DrawingPhase.PlacingLineEnd
                    path.AddLine(prevWorld, mousePos)
                Case DrawingPhase.PlacingBendEnd
                    path.AddLine(prevWorld, mousePos)
            End Select

        End If
    End Sub

End Module
