Imports System.Drawing
Imports System.Text
Imports System.Windows.Forms

''' <summary>
''' Core logic module for detachment operations.
''' Provides methods for analyzing detach options and executing detachment actions.
''' Contains data structures for communicating analysis results to the UI layer.
''' Pure non-UI logic called by DetachManager to separate business logic from presentation.
''' </summary>
Public Module DetachLogic

    ''' <summary>
    ''' Detaches the given end of a segment and, for detach and split actions,
    ''' starts an immediate drag of the newly created vertex under the mouse cursor.
    ''' </summary>
    Public Sub ExecuteDetachSegmentEndpoint(form As Form1, segment As Segment, whichEnd As SegmentEndpoint)
        ' A Nothing segment returns before the selection is cleared, so no state changes.
        If segment Is Nothing Then Return

        ' The selection is cleared for every non-Nothing segment, whatever the detachment type
        ' turns out to be.
        SelectionManager.ClearSelection(Nothing)

        ' Make sure the shape uses stored segments before modifying them
        If segment.ParentShape IsNot Nothing AndAlso Not segment.ParentShape.IsUsingStoredSegments Then
            ' Migration must come before the command is built, because the command is constructed
            ' with this segment.
            SegmentManager.MigrateShapeToStoredSegments(segment.ParentShape)
        End If

        ' The mouse position is captured before execution and passed to the command.
        Dim mouseWorldPos As PointF = InteractionState.CurrentMouseWorldPosition
        Dim command As New DetachSegmentEndpointCommand(form.DrawingModel, segment, whichEnd, mouseWorldPos)
        ' Break mode is configured before RegisterAndExecute, because execution happens during
        ' registration.
        If command.DetachmentType = DetachActionKind.Break Then
            command.EnableBreakToActiveLineMode()
        End If

        ' NewlyCreatedVertex is only read after this call, once the command has run.
        UndoManager.RegisterAndExecute(command)

        Select Case command.DetachmentType
            Case DetachActionKind.Detach, DetachActionKind.Split
                If command.NewlyCreatedVertex IsNot Nothing Then
                    ' The drag starts at the vertex's own position, not at the captured mouse
                    ' position.
                    Dim vertexWorldPos As PointF = command.NewlyCreatedVertex.Position
                    DragManager.StartImmediateDrag(form, command.NewlyCreatedVertex, vertexWorldPos)

                    ' Move the cursor onto the new vertex
                    Dim vertexScreenPos As Point = ViewManager.WorldToScreen(vertexWorldPos)
                    ' WorldToScreen gives panel client coordinates, which PointToScreen converts
                    ' to desktop coordinates for Cursor.Position. Putting the cursor on the vertex
                    ' keeps the next mouse move from making the vertex jump.
                    Cursor.Position = form.CanvasControl1.Panel.PointToScreen(vertexScreenPos)
                End If
            ' A break starts no drag and leaves the cursor where it is.
            Case DetachActionKind.Break
        End Select

        ' The inspector refresh and canvas invalidation run for every detachment type.
        InspectorManager.RefreshInspector(form.InspectorControl)
        form.CanvasControl1.Panel.Invalidate()
    End Sub

    ''' <summary>
    ''' Detaches the vertex from the first segment of the target shape that uses it.
    ''' </summary>
    Public Sub ExecuteDetachAndMove(form As Form1, vertex As Vertex, targetShape As PolylineShape)
        ' Only the first segment in the returned order is detached. Other segments of the shape
        ' that use the vertex keep it.
        Dim segments As List(Of Segment) = SegmentManager.GetSegmentsInShapeForVertex(targetShape, vertex)
        If segments.Count > 0 Then
            Dim firstSegment As Segment = segments(0)
            ' Any segment whose start is not this vertex is treated as ending at it.
            Dim whichEnd As SegmentEndpoint = If(firstSegment.StartVertex Is vertex, SegmentEndpoint.StartPoint, SegmentEndpoint.EndPoint)
            ExecuteDetachSegmentEndpoint(form, firstSegment, whichEnd)
        End If
    End Sub

    ''' <summary>
    ''' Splits the shape at the vertex using the authoritative segment.
    ''' </summary>
    Public Sub ExecuteSplitAndMove(form As Form1, shapeToSplit As PolylineShape, splitVertex As Vertex, authoritativeSegment As Segment)
        If authoritativeSegment IsNot Nothing Then
            ' Nothing for the segment means no action is taken. Otherwise the end is chosen by
            ' identity: if splitVertex is not the start, EndPoint is used.
            Dim whichEnd As SegmentEndpoint = If(authoritativeSegment.StartVertex Is splitVertex, SegmentEndpoint.StartPoint, SegmentEndpoint.EndPoint)
            ExecuteDetachSegmentEndpoint(form, authoritativeSegment, whichEnd)
        End If
    End Sub

    ''' <summary>
    ''' Breaks the closed shape at the vertex using the authoritative segment.
    ''' </summary>
    Public Sub ExecuteBreakAndMove(form As Form1, shapeToBreak As PolylineShape, breakVertex As Vertex, authoritativeSegment As Segment)
        If authoritativeSegment IsNot Nothing Then
            ' Same end selection as ExecuteSplitAndMove; Nothing for the segment means no action
            ' is taken.
            Dim whichEnd As SegmentEndpoint = If(authoritativeSegment.StartVertex Is breakVertex, SegmentEndpoint.StartPoint, SegmentEndpoint.EndPoint)
            ExecuteDetachSegmentEndpoint(form, authoritativeSegment, whichEnd)
        End If
    End Sub

    ''' <summary>
    ''' Analyzes the detach options available for a vertex within the drawing model.
    ''' </summary>
    Public Function AnalyzeDetachOptions(drawingModel As DrawingModel, vertex As Vertex, Optional authoritativeSegment As Segment = Nothing) As DetachAnalysis
        Dim analysis As New DetachAnalysis()

        ' On Nothing input, the result keeps its defaults: PreferredAction None, ReferenceCount 0
        ' and ConnectedShapes Nothing.
        If vertex Is Nothing OrElse drawingModel Is Nothing Then
            analysis.Description = ""
            Return analysis
        End If

        analysis.TargetVertex = vertex
        analysis.ConnectedShapes = drawingModel.FindShapesContaining(vertex)
        ' The reference count is the number of shapes containing the vertex. For example, 3 shapes
        ' give 3.
        analysis.ReferenceCount = analysis.ConnectedShapes.Count
        analysis.DetachType = DetachType.None
        analysis.PreferredAction = DetachActionKind.None
        analysis.AuthoritativeSegment = authoritativeSegment

        If authoritativeSegment IsNot Nothing Then
            ' If the vertex is neither end of the segment, SegmentEndToDetach keeps its default
            ' value while SegmentId is still set.
            If authoritativeSegment.StartVertex Is vertex Then
                analysis.SegmentEndToDetach = SegmentEndpoint.StartPoint
            ElseIf authoritativeSegment.EndVertex Is vertex Then
                analysis.SegmentEndToDetach = SegmentEndpoint.EndPoint
            End If
            analysis.SegmentId = authoritativeSegment.Id
        End If

        ' Any vertex shared by more than one shape gets Detach, whether those shapes are open or
        ' closed.
        If analysis.ReferenceCount > 1 Then
            ' Shared vertex - can be detached from the other shapes
            analysis.PreferredAction = DetachActionKind.Detach
            analysis.DetachType = DetachType.SimpleDetach
            analysis.Description = "" & CStr(If(analysis.ConnectedShapes IsNot Nothing, analysis.ConnectedShapes.Count, 0)) & ""
        ElseIf analysis.ReferenceCount = 1 Then
            Dim shape As PolylineShape = analysis.ConnectedShapes.FirstOrDefault()
            If shape IsNot Nothing Then
                ' Closed is tested first, so every vertex of a closed shape gets Break. An
                ' endpoint of an open shape gets no action.
                If shape.IsClosed Then
                    analysis.PreferredAction = DetachActionKind.Break
                    analysis.Description = ""
                ElseIf Not shape.IsEndpoint(vertex) Then
                    analysis.PreferredAction = DetachActionKind.Split
                    analysis.Description = ""
                Else
                    analysis.Description = ""
                End If
            End If
        Else
            analysis.Description = ""
        End If

        Return analysis
    End Function

    ''' <summary>
    ''' Overload accepting a target shape; the analysis does not depend on it.
    ''' </summary>
    Public Function AnalyzeDetachOptions(drawingModel As DrawingModel, vertex As Vertex, authoritativeSegment As Segment, targetShape As PolylineShape) As DetachAnalysis
        ' targetShape is ignored; the result equals the three-argument overload.
        Return AnalyzeDetachOptions(drawingModel, vertex, authoritativeSegment)
    End Function

    ''' <summary>
    ''' Builds the endpoint information for one end of a segment.
    ''' </summary>
    Friend Function GetEndpointInfo(segment As Segment, whichEnd As SegmentEndpoint) As SegmentEndpointInfo
        If segment Is Nothing Then Return Nothing

        Dim info As New SegmentEndpointInfo() With {
            .Segment = segment,
            .WhichEnd = whichEnd,
            .ParentShape = segment.ParentShape,
            .IsStoredSegment = If(segment.ParentShape IsNot Nothing, segment.ParentShape.IsUsingStoredSegments, False)
        }

        ' Any value other than StartPoint is treated as the end of the segment.
        If whichEnd = SegmentEndpoint.StartPoint Then
            info.EndpointVertex = segment.StartVertex
            info.EndpointPosition = segment.StartPoint
            info.OtherEndVertex = segment.EndVertex
        Else
            info.EndpointVertex = segment.EndVertex
            info.EndpointPosition = segment.EndPoint
            info.OtherEndVertex = segment.StartVertex
        End If

        Return info
    End Function

    ''' <summary>
    ''' Determines which end of the segment is closest to the given position.
    ''' </summary>
    Friend Function GetClosestEndpoint(segment As Segment, position As PointF) As SegmentEndpoint
        ' A Nothing segment gives StartPoint. Equal distances go to EndPoint: for example, 5 and 5
        ' return EndPoint.
        If segment Is Nothing Then Return SegmentEndpoint.StartPoint

        Dim distanceToStart As Single = GeometryUtils_Core.Distance(position, segment.StartPoint)
        Dim distanceToEnd As Single = GeometryUtils_Core.Distance(position, segment.EndPoint)
        If distanceToStart < distanceToEnd Then
            Return SegmentEndpoint.StartPoint
        Else
            Return SegmentEndpoint.EndPoint
        End If
    End Function

    ''' <summary>
    ''' Checks whether the given end of a segment can be detached.
    ''' Endpoints of open shapes cannot be detached.
    ''' </summary>
    Friend Function CanDetachSegmentEndpoint(segment As Segment, whichEnd As SegmentEndpoint) As Boolean
        If segment Is Nothing Then Return False
        If segment.ParentShape Is Nothing Then Return False

        Dim endpointVertex As Vertex = If(whichEnd = SegmentEndpoint.StartPoint, segment.StartVertex, segment.EndVertex)
        If endpointVertex Is Nothing Then Return False

        ' Only the endpoints of open shapes are refused. Every vertex of a closed shape, and the
        ' interior vertices of open shapes, pass.
        If Not segment.ParentShape.IsClosed AndAlso segment.ParentShape.IsEndpoint(endpointVertex) Then
            Return False
        End If

        Return True
    End Function

    ''' <summary>
    ''' Gets a description of the given segment endpoint and its position.
    ''' </summary>
    Friend Function GetSegmentEndpointDescription(segment As Segment, whichEnd As SegmentEndpoint) As String
        If segment Is Nothing Then Return ""

        Dim endName As String = If(whichEnd = SegmentEndpoint.StartPoint, "", "")
        Dim endpointPosition As PointF = If(whichEnd = SegmentEndpoint.StartPoint, segment.StartPoint, segment.EndPoint)
        Return String.Format("", endName, endpointPosition.X, endpointPosition.Y)
    End Function

    ''' <summary>
    ''' Gets endpoint information for every segment end in the shape that uses the vertex.
    ''' </summary>
    Friend Function GetEndpointInfosForVertex(shape As PolylineShape, vertex As Vertex) As List(Of SegmentEndpointInfo)
        Dim results As New List(Of SegmentEndpointInfo)()
        If shape Is Nothing OrElse vertex Is Nothing Then Return results

        For Each seg As Segment In shape.Segments
            ' Both ends are checked separately, so a segment whose two ends are this vertex adds
            ' two entries.
            If seg.StartVertex Is vertex Then
                results.Add(GetEndpointInfo(seg, SegmentEndpoint.StartPoint))
            End If
            If seg.EndVertex Is vertex Then
                results.Add(GetEndpointInfo(seg, SegmentEndpoint.EndPoint))
            End If
        Next

        Return results
    End Function

    ''' <summary>
    ''' Builds a multi-line text report of a detach analysis.
    ''' </summary>
    Public Function GetDetachAnalysisReport(analysis As DetachAnalysis) As String
        If analysis Is Nothing Then Return ""

        Dim report As New StringBuilder()
        report.AppendLine("")
        If analysis.TargetVertex IsNot Nothing Then
            report.AppendLine(String.Format("", analysis.TargetVertex.Position.X, analysis.TargetVertex.Position.Y))
        Else
            report.AppendLine("")
        End If
        report.AppendLine("" & analysis.ReferenceCount.ToString())

        Dim shapeCount As Integer = 0
        If analysis.ConnectedShapes IsNot Nothing Then
            shapeCount = analysis.ConnectedShapes.Count
        End If
        report.AppendLine("" & shapeCount.ToString())
        report.AppendLine("" & analysis.PreferredAction.ToString())
        report.AppendLine("" & analysis.Description)

        If analysis.AuthoritativeSegment IsNot Nothing Then
            Dim segmentIdText As String = analysis.AuthoritativeSegment.Id.ToString()
            ' Only the first 8 characters of the ID are kept. For example, a 36-character GUID
            ' string is cut to 8.
            If segmentIdText.Length > 8 Then
                segmentIdText = segmentIdText.Substring(0, 8) & ""
            End If
            report.AppendLine("" & segmentIdText)
            report.AppendLine("" & analysis.SegmentEndToDetach.ToString())

            If analysis.SegmentId.HasValue Then
                Dim storedIdText As String = analysis.SegmentId.Value.ToString()
                If storedIdText.Length > 8 Then
                    storedIdText = storedIdText.Substring(0, 8) & ""
                End If
                report.AppendLine("" & storedIdText)
            End If
        End If

        Return report.ToString()
    End Function

    ''' <summary>
    ''' Data structure containing the result of a detach analysis.
    ''' Encapsulates all information about available detach options for a given vertex.
    ''' Used to communicate analysis results from the logic layer to the UI.
    ''' </summary>
    Public Class DetachAnalysis

        ''' <summary>Gets or sets the vertex being analyzed for detach options.</summary>
        Public Property TargetVertex As Vertex

        ''' <summary>Gets or sets the list of shapes that contain this vertex.</summary>
        Public Property ConnectedShapes As List(Of PolylineShape)

        ''' <summary>Gets or sets the number of shapes referencing this vertex.</summary>
        Public Property ReferenceCount As Integer

        ''' <summary>Gets or sets the type of detach operation available.</summary>
        Public Property DetachType As DetachType

        ''' <summary>Gets or sets the description of the detach operation to display to the user.</summary>
        Public Property Description As String

        ''' <summary>Gets or sets the preferred detach action for this vertex.</summary>
        Public Property PreferredAction As DetachActionKind = DetachActionKind.None

        ' === SEGMENT-AWARE DETACHMENT INFORMATION ===

        ''' <summary>
        ''' The specific segment that was clicked by the user (if applicable).
        ''' If null, treats it as the V1 fallback (vertex-based detachment).
        ''' </summary>
        Public Property AuthoritativeSegment As Segment

        ''' <summary>
        ''' Which end of the authoritative segment should be detached.
        ''' Only applicable when AuthoritativeSegment is not null.
        ''' </summary>
        Public Property SegmentEndToDetach As SegmentEndpoint

        ''' <summary>
        ''' The unique ID of the authoritative segment.
        ''' Provides a more precise link to the exact Segment object.
        ''' Can be null if no specific segment context.
        ''' </summary>
        Public Property SegmentId As Guid?

        ''' <summary>Indicates whether the vertex can be detached via simple detach.</summary>
        Public ReadOnly Property CanDetach As Boolean
            Get
                Return PreferredAction = DetachActionKind.Detach
            End Get
        End Property

        ''' <summary>Indicates whether the vertex can be detached via split.</summary>
        Public ReadOnly Property CanSplit As Boolean
            Get
                Return PreferredAction = DetachActionKind.Split
            End Get
        End Property

        ''' <summary>Indicates whether the vertex belongs to a closed shape that can be broken.</summary>
        Public ReadOnly Property CanBreak As Boolean
            Get
                Return PreferredAction = DetachActionKind.Break
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Describes one end of a segment, its vertices and its parent shape.
    ''' </summary>
    Public Class SegmentEndpointInfo

        ''' <summary>Gets or sets the segment.</summary>
        Public Property Segment As Segment

        ''' <summary>Gets or sets which end of the segment this describes.</summary>
        Public Property WhichEnd As SegmentEndpoint

        ''' <summary>Gets or sets the vertex at this end.</summary>
        Public Property EndpointVertex As Vertex

        ''' <summary>Gets or sets the position of this end.</summary>
        Public Property EndpointPosition As PointF

        ''' <summary>Gets or sets the vertex at the opposite end.</summary>
        Public Property OtherEndVertex As Vertex

        ''' <summary>Gets or sets the shape that owns the segment.</summary>
        Public Property ParentShape As PolylineShape

        ''' <summary>Gets or sets whether the parent shape uses stored segments.</summary>
        Public Property IsStoredSegment As Boolean

    End Class

End Module
