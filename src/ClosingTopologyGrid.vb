''' <summary>
''' Read-only table of the ClosingTopologyMap entries (the closing preview), docked under the
''' inspector. F11 toggles it, and uiUpdateTimer refreshes it while a closure is possible.
''' </summary>
Public Class ClosingTopologyGrid
    Inherits UserControl

    ''' <summary>
    ''' DataGridView keeps DoubleBuffered protected, so a subclass turns it on; the grid is
    ''' refreshed every timer tick and must not flicker.
    ''' </summary>
    Private Class BufferedGrid
        Inherits DataGridView
        Public Sub New()
            DoubleBuffered = True
        End Sub
    End Class

    Private ReadOnly _status As New Label With {.Dock = DockStyle.Top, .AutoSize = True}
    Private ReadOnly _grid As New BufferedGrid With {
        .Dock = DockStyle.Fill,
        .ReadOnly = True,
        .AllowUserToAddRows = False,
        .AllowUserToDeleteRows = False,
        .AllowUserToResizeRows = False,
        .RowHeadersVisible = False,
        .SelectionMode = DataGridViewSelectionMode.FullRowSelect,
        .AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.DisplayedCells
    }

    Public Sub New()
        For Each header In {"ID", "Role", "Position", "Connection", "Next", "Radius", "Calc", "Bend geometry"}
            _grid.Columns.Add(header, header)
        Next
        ' Docking starts from the last control added, so the label takes the top edge and the
        ' grid fills the rest.
        Controls.Add(_grid)
        Controls.Add(_status)
        ClearData()
    End Sub

    ''' <summary>
    ''' Shows the map's current entries. Rows are rewritten in place while their count is
    ''' unchanged, so the timer refresh stays cheap.
    ''' </summary>
    Public Sub RefreshData()
        If Not ClosingTopologyMap.IsValid Then
            ClearData()
            Return
        End If

        Dim entries = ClosingTopologyMap.Entries
        If _grid.Rows.Count <> entries.Count Then
            _grid.Rows.Clear()
            _grid.Rows.Add(entries.Count)
        End If

        For i = 0 To entries.Count - 1
            Dim e = entries(i)
            _grid.Rows(i).SetValues(e.PointId, e.Role.ToString(), $"{e.Position.X:F1}, {e.Position.Y:F1}",
                                    ClosingTopologyMap.GetConnectionDescription(e), e.NextPointId, e.BendRadius.ToString("F1"),
                                    If(e.IsCalculated, "✓", "○"),
                                    If(e.HasBendGeometry, ClosingTopologyMap.GetGeometrySummary(e.PointId), ""))
        Next

        Dim center = ClosingTopologyMap.ArcCenter
        _status.Text = $"Points: {ClosingTopologyMap.PointCount}   Closing radius: {ClosingTopologyMap.ClosingRadius:F2}   " &
                       $"Arc center: ({center.X:F1}, {center.Y:F1})   Geometry calculated: {ClosingTopologyMap.HasCalculatedGeometry}"
    End Sub

    ''' <summary>
    ''' Empties the table.
    ''' </summary>
    Public Sub ClearData()
        _grid.Rows.Clear()
        _status.Text = "No closing topology"
    End Sub

End Class
