''' <summary>
''' A named set of shapes that are selected and moved together. Built by
''' DrawingModel.CreateSuperGroup; a shape belongs to at most one group.
''' </summary>
Public Class SuperGroup
    ''' <summary>Takes a copy of the member list.</summary>
    Friend Sub New(name As String, members As IEnumerable(Of PolylineShape))
        Me.Name = name
        MemberShapes = members.ToList()
    End Sub

    ''' <summary>Label shown in menus, the Inspector and on the canvas frame.</summary>
    Public ReadOnly Property Name As String

    ''' <summary>The member shapes.</summary>
    Public ReadOnly Property MemberShapes As List(Of PolylineShape)

    ''' <summary>Current bounds of the members, recomputed on every read.</summary>
    Public ReadOnly Property Bounds As RectangleF
        Get
            Return GeometryUtils_Core.CalculateShapeListBounds(MemberShapes)
        End Get
    End Property
End Class
