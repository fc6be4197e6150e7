Imports System.Drawing

''' <summary>
''' Helper methods for axis-based geometry in PathBuilder.
''' Handles consistent bend calculation for vertices moved with shift constraints.
''' </summary>
Public Module PathBuilder_AxisGeometryHelper

    ''' <summary>
    ''' Gets the bend geometry for a vertex, using stored axis geometry if available
    ''' for consistent bend calculation after shift-constrained moves.
    ''' </summary>
    ''' <param name="lastPointOnPath">The last tangent point on the path</param>
    ''' <param name="currentVertex">The current vertex with bend parameters</param>
    ''' <param name="nextTargetPoint">The next target point</param>
    ''' <returns>The calculated bend geometry</returns>
    Public Function GetBendGeometryForVertex(lastPointOnPath As PointF,
                                              currentVertex As Vertex,
                                              nextTargetPoint As PointF) As GeometryUtils_Bends.BendGeometry
        ' Use CalculateBendWithAxisGeometry if the vertex was moved with shift constraint
        ' This ensures consistent bend calculation that matches the initial drag visualization
        If currentVertex.HasStoredAxisGeometry AndAlso currentVertex.HasAsymmetricTangents Then
            ' Vertices with axis geometry and asymmetric tangents
            Return GeometryUtils_Bends.CalculateBendWithAxisGeometry(currentVertex)
        Else
            ' Use traditional calculation for normal bends
            Return GeometryUtils_Bends.CalculateBend(
                lastPointOnPath,
                currentVertex.Position,
                nextTargetPoint,
                currentVertex.BendRadius,
                currentVertex.EffectiveTangentDistance1,
                currentVertex.EffectiveTangentDistance2,
                currentVertex.BulgeFactor)
        End If
    End Function

    ''' <summary>
    ''' Gets the bend geometry for a vertex, using stored axis geometry if available
    ''' for consistent bend calculation after shift-constrained moves.
    ''' </summary>
    ''' <param name="prevVertex">The previous vertex</param>
    ''' <param name="currentVertex">The current vertex</param>
    ''' <param name="nextVertex">The next vertex</param>
    ''' <returns>The calculated bend geometry</returns>
    Public Function GetBendGeometryForVertex(prevVertex As Vertex,
                                              currentVertex As Vertex,
                                              nextVertex As Vertex) As GeometryUtils_Bends.BendGeometry
        ' Use CalculateBendWithAxisGeometry if the vertex was moved with shift constraint
        ' This ensures consistent bend calculation that matches the initial drag visualization
        If currentVertex.HasStoredAxisGeometry AndAlso currentVertex.HasAsymmetricTangents Then
            ' Vertices with axis geometry and asymmetric tangents
            Return GeometryUtils_Bends.CalculateBendWithAxisGeometry(currentVertex)
        Else
            ' Use traditional calculation for normal bends
            Return GeometryUtils_Bends.CalculateBend(prevVertex, currentVertex, nextVertex)
        End If
    End Function

End Module
