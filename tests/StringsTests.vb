Imports System.Drawing
Imports System.Reflection
Imports System.Windows.Forms
Imports Xunit

Namespace LineBendDrawer.Tests

    ''' <summary>
    ''' The texts, formats and keys that code depends on, checked through their users.
    ''' </summary>
    Public Class StringsTests

        ''' <summary>
        ''' Looks up a non-public shared parser of ExternalImportManager by name. If the name is
        ''' unknown, GetMethod returns Nothing and Invoke throws. args must match the parser's
        ''' parameter list.
        ''' </summary>
        Private Shared Function ParseWith(functionName As String, ParamArray args As Object()) As Object
            Dim method = GetType(Global.LineBendDrawer.ExternalImportManager).GetMethod(functionName, BindingFlags.NonPublic Or BindingFlags.Static)
            Return method.Invoke(Nothing, args)
        End Function

        <Fact>
        Public Sub MeasurementLabelTextIsFormatted()
            ' Clears the shared measurement list first, because other code may already have added
            ' measurements to it.
            MeasurementTool_Core.ClearAllMeasurements()
            MeasurementTool_Core.HandleMeasurementClick(New PointF(0, 0))
            ' The clicks at (0,0) and (30,40) are 50 apart, so the text starts with 50 formatted
            ' with two decimals in the current culture.
            MeasurementTool_Core.HandleMeasurementClick(New PointF(30, 40))
            Dim m = MeasurementTool_Core.AllMeasurements.Last()
            Assert.StartsWith(50.0F.ToString("0.00"), m.DisplayText)

            ' Cycling this measurement's display mode once shows 30 with one decimal, which
            ' matches the horizontal offset between the two clicks.
            MeasurementTool_Core.CycleMeasurementDisplayMode(m.Id)
            Assert.Equal(30.0F.ToString("0.0"), MeasurementTool_Core.AllMeasurements.Last().DisplayText)
        End Sub

        <Fact>
        Public Sub PointListTextBecomesOneShape()
            ' Space-separated x,y pairs become a single polyline, with one vertex per pair in the
            ' same order.
            Dim shape = DirectCast(ParseWith("ParseTextAsPointList", "10,20 30,40 50,60", New DrawingModel()), PolylineShape)
            Assert.Equal({New PointF(10, 20), New PointF(30, 40), New PointF(50, 60)}, shape.Vertices.Select(Function(v) v.Position).ToArray())
        End Sub

        <Fact>
        Public Sub LineCommandsBecomeShapesWithTheirClosedFlag()
            ' The first PLINE uses bare pairs. The second uses pairs in parentheses and ends with
            ' Z, and only that shape is expected to be closed.
            Dim text = "PLINE 10,20 30,40 50,60" & vbCrLf & "PLINE (0,0) (100,0) (100,100) Z" & vbCrLf
            Dim shapes = DirectCast(ParseWith("ParseTextAsMultiLineCommand", text, New DrawingModel(), New System.Text.StringBuilder()), List(Of PolylineShape))
            Assert.Equal(2, shapes.Count)
            Assert.Equal(3, shapes(1).Vertices.Count)
            Assert.Equal(New PointF(100, 100), shapes(1).Vertices(2).Position)
            Assert.False(shapes(0).IsClosed)
            Assert.True(shapes(1).IsClosed)
        End Sub

        <Fact>
        Public Sub InspectorSkipsNotApplicableCells()
            Using host As New Form()
                Dim inspector As New InspectorControl() With {.Dock = DockStyle.Fill}
                host.Controls.Add(inspector)
                host.Show()
                ' Refreshing keeps grid selection changes from reaching the (absent) main form.
                inspector.BeginRefresh()
                ' Finds the stepper panel by its control name.
                Dim stepper = inspector.Controls("pnlStepper")
                ' The same editable cell, once showing the not-applicable text and once a value.
                For Each length In {UIStrings.NotApplicable, "12.50"}
                    inspector.Grid.DataSource = New List(Of InspectorGridManager.InspectorRow) From {
                        New InspectorGridManager.InspectorRow() With {.Type = "Segment", .Length = length}}
                    inspector.Grid.CurrentCell = inspector.Grid.Rows(0).Cells("colLength")
                    ' The stepper must show only when the current cell holds a value, and stay
                    ' hidden for the not-applicable text.
                    Assert.Equal(length <> UIStrings.NotApplicable, stepper.Visible)
                Next
            End Using
        End Sub

    End Class

End Namespace
