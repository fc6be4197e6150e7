Imports LineBendDrawer
Namespace Global.Helpers
    ''' <summary>
    ''' Topology helpers used when walking a chain of connected shapes.
    ''' </summary>
    Module ChainTopology

        ''' <summary>
        ''' Returns True when exactly one shape of the given list has the vertex as an endpoint,
        ''' which marks the vertex as an open end of the chain.
        ''' </summary>
        Public Function IsChainEndpoint(vertex As LineBendDrawer.Vertex, shapes As List(Of LineBendDrawer.PolylineShape)) As Boolean
            Dim endpointCount As Integer = 0
            For Each shape In shapes
                If shape.IsEndpoint(vertex) Then
                    endpointCount += 1
                End If
            Next
            ' A vertex joining two listed shapes counts twice and is not an open end. A vertex
            ' that no listed shape ends on counts zero.
            Return endpointCount = 1
        End Function

    End Module
End Namespace
