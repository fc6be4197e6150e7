''' <summary>
''' Wrapper module for detachment operations to align with established namespace architecture.
''' Delegates all operations to the core DetachLogic functions while providing a consistent manager interface.
''' </summary>
Public Module DetachManager

    ''' <summary>
    ''' Analyzes the detach options available for a given vertex within the provided drawing model.
    ''' Delegates to the core analysis function in DetachLogic.
    ''' </summary>
    ''' <param name="drawingModel">The drawing model to examine for vertex references</param>
    ''' <param name="vertex">The vertex to analyze for detach options</param>
    ''' <returns>A DetachAnalysis object containing combined action type, description, and reference data</returns>
    Public Function AnalyzeDetachOptions(drawingModel As DrawingModel, vertex As Vertex) As DetachLogic.DetachAnalysis
        ' Delegate to the core analysis function in DetachLogic (no authoritative segment for legacy calls)
        Return DetachLogic.AnalyzeDetachOptions(drawingModel, vertex, Nothing)
    End Function

    ''' <summary>
    ''' Creates a context menu for detach operations on the specified vertex.
    ''' Delegates to the UI-specific ContextMenuDirector.
    ''' </summary>
    ''' <param name="form">The main form for context menu operations</param>
    ''' <param name="vertex">The vertex to create the context menu for</param>
    ''' <param name="targetShape">The shape containing the vertex</param>
    ''' <returns>A configured ContextMenuStrip, or Nothing if no applicable actions</returns>
    Public Function CreateVertexContextMenu(form As Form1, vertex As Vertex, targetShape As PolylineShape) As ContextMenuStrip
        ' Returns whatever ContextMenuDirector builds for the vertex and shape. No detach analysis
        ' is done here.
        Return ContextMenuDirector.CreateVertexContextMenu(form, vertex, targetShape)
    End Function

End Module
