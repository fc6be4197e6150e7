''' <summary>
''' The straight link from one vertex of a shape to the next. Shapes create and reuse these objects,
''' so one stays the same instance until the shape's vertex list changes.
''' </summary>
Public Class Segment
    ''' <summary>Built only by PolylineShape; the endpoints are the parent's vertex references.</summary>
    Friend Sub New(startVertex As Vertex, endVertex As Vertex, parent As PolylineShape)
        Me.StartVertex = startVertex
        Me.EndVertex = endVertex
        ParentShape = parent
    End Sub

    ''' <summary>Stable identity, kept while the segment is detached and reattached.</summary>
    Public ReadOnly Property Id As Guid = Guid.NewGuid()

    ''' <summary>The vertex this segment starts at, in path order.</summary>
    Public ReadOnly Property StartVertex As Vertex

    ''' <summary>The vertex this segment ends at, in path order.</summary>
    Public ReadOnly Property EndVertex As Vertex

    ''' <summary>The owning shape; it stays set while the segment is detached.</summary>
    Public Property ParentShape As PolylineShape

    ''' <summary>True while the segment sits in DrawingModel.DetachedSegments.</summary>
    Public Property IsDetached As Boolean

    ''' <summary>Display name shown in the Inspector.</summary>
    Public Property Name As String = CPS.entity_config_Segment

    ''' <summary>Set once when the segment is created.</summary>
    Public ReadOnly Property CreationTimestamp As DateTime = DateTime.Now

    ''' <summary>Stamped by UpdateEndpoints, SetLength and SetAngle.</summary>
    Public Property LastUpdatedTimestamp As DateTime = DateTime.Now

    ''' <summary>Position of the start vertex.</summary>
    Public ReadOnly Property StartPoint As PointF
        Get
            Return StartVertex.Position
        End Get
    End Property

    ''' <summary>Position of the end vertex.</summary>
    Public ReadOnly Property EndPoint As PointF
        Get
            Return EndVertex.Position
        End Get
    End Property

    ''' <summary>Start of the visible straight part: the start vertex's stored bend exit, else its position.</summary>
    Public ReadOnly Property StraightLineStartPoint As PointF
        Get
            Return If(StartVertex.HasStoredBendGeometry, StartVertex.StoredBendTangent2, StartVertex.Position)
        End Get
    End Property

    ''' <summary>End of the visible straight part: the end vertex's stored bend entry, else its position.</summary>
    Public ReadOnly Property StraightLineEndPoint As PointF
        Get
            Return If(EndVertex.HasStoredBendGeometry, EndVertex.StoredBendTangent1, EndVertex.Position)
        End Get
    End Property

    ''' <summary>Chord length, vertex to vertex.</summary>
    Public ReadOnly Property Length As Single
        Get
            Return GeometryUtils_Core.Distance(StartVertex.Position, EndVertex.Position)
        End Get
    End Property

    ''' <summary>Same as Length.</summary>
    Public ReadOnly Property ChordLength As Single
        Get
            Return Length
        End Get
    End Property

    ''' <summary>Length of the visible straight part between the adjacent bends.</summary>
    Public ReadOnly Property ActualLength As Single
        Get
            Return GeometryUtils_Core.Distance(StraightLineStartPoint, StraightLineEndPoint)
        End Get
    End Property

    ''' <summary>Direction from start to end in degrees, in (-180, 180].</summary>
    Public ReadOnly Property Angle As Single
        Get
            Return CSng(Math.Atan2(EndVertex.Position.Y - StartVertex.Position.Y, EndVertex.Position.X - StartVertex.Position.X) * 180.0 / Math.PI)
        End Get
    End Property

    ''' <summary>Marks the endpoints as refreshed; StartPoint and EndPoint read the vertices live.</summary>
    Public Sub UpdateEndpoints()
        LastUpdatedTimestamp = DateTime.Now
    End Sub

    ''' <summary>
    ''' Moves the end vertex along the segment so the chord becomes newLength. Rigid mode moves the
    ''' rest of the shape after it by the same offset.
    ''' </summary>
    Public Sub SetLength(newLength As Single, isRigid As Boolean)
        Dim len As Single = Length
        If len < 0.0001F Then Return
        Dim s As PointF = StartVertex.Position
        Dim e As PointF = EndVertex.Position
        Dim k As Single = newLength / len
        Dim dx As Single = s.X + (e.X - s.X) * k - e.X
        Dim dy As Single = s.Y + (e.Y - s.Y) * k - e.Y
        For Each v In VerticesToMove(isRigid)
            v.Position = New PointF(v.Position.X + dx, v.Position.Y + dy)
        Next
        LastUpdatedTimestamp = DateTime.Now
    End Sub

    ''' <summary>
    ''' Turns the end vertex about the start vertex to the absolute angle (degrees). Rigid mode turns
    ''' the rest of the shape after it by the same amount.
    ''' </summary>
    Public Sub SetAngle(newAngleDeg As Single, isRigid As Boolean)
        Dim a As Double = (newAngleDeg - Angle) * Math.PI / 180.0
        Dim c As Double = Math.Cos(a)
        Dim sn As Double = Math.Sin(a)
        Dim p As PointF = StartVertex.Position
        For Each v In VerticesToMove(isRigid)
            Dim dx As Double = v.Position.X - p.X
            Dim dy As Double = v.Position.Y - p.Y
            v.Position = New PointF(CSng(p.X + dx * c - dy * sn), CSng(p.Y + dx * sn + dy * c))
        Next
        LastUpdatedTimestamp = DateTime.Now
    End Sub

    ''' <summary>
    ''' The end vertex, or in rigid mode the parent's vertices from the end vertex to the last one
    ''' (the range SetSegmentPropertyCommand restores), never the start vertex.
    ''' </summary>
    Private Function VerticesToMove(isRigid As Boolean) As List(Of Vertex)
        Dim index As Integer = If(isRigid AndAlso ParentShape IsNot Nothing, ParentShape.GetVertexIndex(EndVertex), -1)
        If index < 0 Then Return New List(Of Vertex) From {EndVertex}
        Return ParentShape.Vertices.Skip(index).Where(Function(v) v IsNot StartVertex).ToList()
    End Function
End Class

''' <summary>The segment property SetSegmentPropertyCommand edits.</summary>
Public Enum SegmentPropertyToEdit
    Length
    Angle
End Enum
