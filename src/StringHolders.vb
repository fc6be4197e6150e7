''' <summary>
''' Texts, formats and property names of the inspector wrappers. The p_* values are the grid's
''' DataPropertyNames; not_available_str equals DataConstants.EMPTY_PLACEHOLDER.
''' </summary>
Public NotInheritable Class CPS
    ''' <summary>
    ''' Entity-type label text; it is not derived from any type name, so renaming a class elsewhere
    ''' leaves this text unchanged.
    ''' </summary>
    Public Const entity_config_Vertex As String = "Vertex"
    Public Const entity_config_Segment As String = "Segment"
    Public Const entity_config_Shape As String = "PolylineShape"
    ''' <summary>
    ''' Label for the group entity; kept as its own literal beside the other three labels.
    ''' </summary>
    Public Const entity_config_Group As String = "VirtualSuperGroup"
    ''' <summary>
    ''' Composite format with one slot; String.Format("Shape {0}", 3) gives "Shape 3", and calling
    ''' it with no argument throws FormatException.
    ''' </summary>
    Public Const entity_config_ShapeID As String = "Shape {0}"
    ''' <summary>
    ''' Two fixed decimals with rounding, using the current culture's decimal separator: 2 gives
    ''' "2.00" and 12.3 gives "12.30".
    ''' </summary>
    Public Const fmt_single_2dp As String = "{0:0.00}"
    ''' <summary>
    ''' Custom date/time pattern for DateTime.ToString, not a composite format; HH is the 24-hour
    ''' clock, so 3 PM shows as 15.
    ''' </summary>
    Public Const fmt_datetime_full As String = "yyyy-MM-dd HH:mm:ss"
    ''' <summary>
    ''' UIStrings.NotApplicable is declared from this constant as well, so all three placeholders
    ''' always hold the same text.
    ''' </summary>
    Public Const not_available_str As String = "N/A"
    ''' <summary>
    ''' The grid property here is "Radius", while CoreStringIdentifiers.BendRadius is "BendRadius",
    ''' so the two sets of names cannot be swapped for one another.
    ''' </summary>
    Public Const p_Vertex_BendRadius As String = "Radius"
    Public Const p_Vertex_TanDistance As String = "TangentDistance"
    Public Const p_Vertex_BulgeFactor As String = "BulgeFactor"
    ''' <summary>
    ''' Same text as CoreStringIdentifiers.Length; the two are separate literals and must be kept
    ''' equal by hand if one changes.
    ''' </summary>
    Public Const p_Segment_Length As String = "Length"
    Public Const p_Segment_Angle As String = "Angle"
    Public Const p_Segment_StartX As String = "StartX"
    Public Const p_Segment_StartY As String = "StartY"
    Public Const p_Segment_EndX As String = "EndX"
    Public Const p_Segment_EndY As String = "EndY"
End Class

''' <summary>
''' Stepper property identifiers, read by NameOf; NumberFormat formats the stepped cell text.
''' </summary>
Public NotInheritable Class CoreStringIdentifiers
    ''' <summary>
    ''' A Const can be named in NameOf and in other Const declarations, which is why these are
    ''' constants rather than properties.
    ''' </summary>
    Public Const Angle As String = "Angle"
    Public Const Length As String = "Length"
    Public Const StartX As String = "StartX"
    Public Const StartY As String = "StartY"
    Public Const EndX As String = "EndX"
    Public Const EndY As String = "EndY"
    Public Const BendRadius As String = "BendRadius"
    Public Const TangentDistance As String = "TangentDistance"
    Public Const BulgeFactor As String = "BulgeFactor"
    ''' <summary>
    ''' A custom numeric pattern for ToString, not a composite format: 12.3.ToString("0.00") gives
    ''' "12.30", and it matches CPS.fmt_single_2dp only in its digits.
    ''' </summary>
    Public Const NumberFormat As String = "0.00"
End Class

''' <summary>
''' Inspector row texts and expander glyphs.
''' </summary>
Public NotInheritable Class UIStrings
    ''' <summary>
    ''' Name of the inspector row that holds the preview.
    ''' </summary>
    Public Const PreviewRowName As String = "Preview"
    ''' <summary>
    ''' One-slot format; String.Format(SegmentNameFormat, 1) gives "Segment 1", the same text as
    ''' CommandMessages.Get_NEW_LINE_SEGMENT_Message.
    ''' </summary>
    Public Const SegmentNameFormat As String = "Segment {0}"
    Public Const VertexNameFormat As String = "Vertex {0}"
    ''' <summary>
    ''' Expanded and collapsed glyphs are single characters, so an expander cell needs only one
    ''' character of width.
    ''' </summary>
    Public Const ExpandedIcon As String = "⊟"
    Public Const CollapsedIcon As String = "⊞"
    Public Const LeafNodeIcon As String = ""
    ''' <summary>
    ''' Declared from CPS.not_available_str, so it always has the same text.
    ''' </summary>
    Public Const NotApplicable As String = CPS.not_available_str
End Class

''' <summary>
''' Inspector grid column names. Type names the expander column, whose cells show the glyph.
''' </summary>
Public NotInheritable Class ColumnNames
    ''' <summary>
    ''' The expander column is named "colExpander", which matches CoordinateInfo.ExpanderColumnName,
    ''' not CoordinateInfo.TypeColumnName ("colType").
    ''' </summary>
    Public Const Type As String = "colExpander"
    Public Const Name As String = "colName"
    ''' <summary>
    ''' Same value as CoordinateInfo.X_ColumnName; the two literals are independent, so renaming a
    ''' grid column means changing both.
    ''' </summary>
    Public Const StartX As String = "colStartX"
    Public Const StartY As String = "colStartY"
    Public Const EndX As String = "colEndX"
    Public Const EndY As String = "colEndY"
    Public Const Angle As String = "colAngle"
    ''' <summary>
    ''' Same value as CoordinateInfo.Bend_ColumnName.
    ''' </summary>
    Public Const Radius As String = "colRadius"
    Public Const BulgeFactor As String = "colBulgeFactor"
    Public Const TangentDistance As String = "colTangentDistance"
    Public Const Length As String = "colLength"
    Public Const CreatedOn As String = "colCreatedOn"
    Public Const UpdatedOn As String = "colUpdatedOn"
    ''' <summary>
    ''' No column name in CoordinateInfo holds this value.
    ''' </summary>
    Public Const Level As String = "colLevel"
End Class

''' <summary>
''' Context menu texts and library category names; GroupOp_* are the group operation keys.
''' </summary>
Public NotInheritable Class Localizer
    ''' <summary>
    ''' Shared ReadOnly properties get their values once, when the class is first used; this one and
    ''' the next are read from Loc, so they follow any edit to Loc.
    ''' </summary>
    Public Shared ReadOnly Property Categories_All As String = Loc.All
    Public Shared ReadOnly Property Categories_General As String = Loc.NoneCategory
    Public Shared ReadOnly Property CtxMenu_Template_Rename As String = "Rename"
    Public Shared ReadOnly Property CtxMenu_Template_Rename_Prompt As String = "Enter the new name:"
    Public Shared ReadOnly Property CtxMenu_Template_Rename_Title As String = "Rename Template"
    Public Shared ReadOnly Property CtxMenu_Template_Delete As String = "Delete"
    ''' <summary>
    ''' Format with one slot for String.Format; calling it without an argument throws
    ''' FormatException.
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Template_Delete_ConfirmationMessageBox_Message As String = "Delete the template '{0}'?"
    Public Shared ReadOnly Property CtxMenu_Template_Delete_Title As String = "Delete Template"
    Public Shared ReadOnly Property CtxMenu_Template_MoveTo As String = "Move To"
    ''' <summary>
    ''' Text of the menu item that opens a category chooser, separate from the Move To submenu text.
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Template_MoveToRoot As String = "Choose Category..."
    Public Shared ReadOnly Property CtxMenu_Category_CreateNew As String = "New Category"
    ''' <summary>
    ''' The single slot takes the parent category shown in the prompt.
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Category_CreateNew_Template_Prompt As String = "Name of the new category in '{0}':"
    Public Shared ReadOnly Property CtxMenu_Category_CreateNew_Template_Title As String = "New Category"
    ''' <summary>
    ''' The suggested new name is the same text as the menu item and the dialog title.
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Category_CreateNew_Default As String = "New Category"
    ''' <summary>
    ''' The forbidden character matches CommandMessages.Get_PATH_SEPARATOR_Message, the separator of
    ''' category paths.
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Category_InvalidName_Message As String = "A category name cannot contain '/'."
    Public Shared ReadOnly Property CtxMenu_Category_InvalidName_Title As String = "Invalid Name"
    Public Shared ReadOnly Property CtxMenu_Category_Rename_Prompt As String = "New name for the category '{0}':"
    Public Shared ReadOnly Property CtxMenu_Category_Rename_Title As String = "Rename Category"
    Public Shared ReadOnly Property CtxMenu_Category_Delete_Prompt As String = "Delete the category '{0}'?"
    ''' <summary>
    ''' Starts with a line break, so when appended to CtxMenu_Category_Delete_Prompt it appears on a
    ''' new line below the question.
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Category_Delete_ConsequenceWarning As String = vbCrLf & "Its subcategories are deleted too; the templates in it move to General."
    Public Shared ReadOnly Property CtxMenu_Category_Delete_Title As String = "Delete Category"
    Public Shared ReadOnly Property CtxMenu_Group_Transforms As String = "Group Transforms"
    Public Shared ReadOnly Property CtxMenu_Group_AlignH As String = "Align Horizontally"
    Public Shared ReadOnly Property CtxMenu_Group_AlignV As String = "Align Vertically"
    Public Shared ReadOnly Property CtxMenu_Group_MaintainH As String = "Keep Horizontal Spacing"
    Public Shared ReadOnly Property CtxMenu_Group_MaintainV As String = "Keep Vertical Spacing"
    Public Shared ReadOnly Property CtxMenu_Group_DistH As String = "Distribute Horizontally"
    Public Shared ReadOnly Property CtxMenu_Group_DistV As String = "Distribute Vertically"
    ''' <summary>
    ''' Menu texts for Equalize, EqualizeSegments, Rotate90CW, MirrorH and MirrorV have no matching
    ''' GroupOp_* key below; only the eight listed operations have one.
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Group_Equalize As String = "Distribute Fittings"
    Public Shared ReadOnly Property CtxMenu_Group_EqualizeLengths As String = "Equalize Lengths"
    Public Shared ReadOnly Property CtxMenu_Group_EqualizeBends As String = "Equalize Bends"
    Public Shared ReadOnly Property CtxMenu_Group_EqualizeSegments As String = "Equalize Segments"
    Public Shared ReadOnly Property CtxMenu_Group_Rotate90CW As String = "Rotate 90° Clockwise"
    Public Shared ReadOnly Property CtxMenu_Group_MirrorH As String = "Mirror Horizontally"
    Public Shared ReadOnly Property CtxMenu_Group_MirrorV As String = "Mirror Vertically"
    ''' <summary>
    ''' Operation keys are plain identifiers and are not shown to the user, so changing them does
    ''' not alter any menu text.
    ''' </summary>
    Public Shared ReadOnly Property GroupOp_AlignH As String = "AlignH"
    Public Shared ReadOnly Property GroupOp_AlignV As String = "AlignV"
    Public Shared ReadOnly Property GroupOp_MaintainH As String = "MaintainH"
    Public Shared ReadOnly Property GroupOp_MaintainV As String = "MaintainV"
    Public Shared ReadOnly Property GroupOp_DistH As String = "DistH"
    Public Shared ReadOnly Property GroupOp_DistV As String = "DistV"
    Public Shared ReadOnly Property GroupOp_EqualizeLengths As String = "EqualizeLengths"
    Public Shared ReadOnly Property GroupOp_EqualizeBends As String = "EqualizeBends"
    Public Shared ReadOnly Property CtxMenu_Segment_AlignEdge_MenuItem As String = "Align Edge"
    Public Shared ReadOnly Property CtxMenu_Segment_AlignEdge_Horizontal As String = "Horizontal"
    Public Shared ReadOnly Property CtxMenu_Segment_AlignEdge_Vertical As String = "Vertical"
    Public Shared ReadOnly Property CtxMenu_Segment_AlignEdge_45Deg As String = "45°"
    ''' <summary>
    ''' Default stored as text, not as a number, so it must be parsed before use as an angle.
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Segment_AlignEdge_CustomAngle_Default As String = "30"
    ''' <summary>
    ''' Caption of the custom-angle input; the text says the value is applied with Enter.
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Segment_AlignEdge_SubMenu As String = "Custom angle (Enter to apply):"
    Public Shared ReadOnly Property CtxMenu_Action_Complete As String = "Complete Shape"
    Public Shared ReadOnly Property CtxMenu_Action_Edit As String = "Edit Shape"
    Public Shared ReadOnly Property CtxMenu_Action_DetachEndpoint As String = "Detach Endpoint"
    Public Shared ReadOnly Property CtxMenu_Action_ContinueDrawing As String = "Continue Drawing"
    Public Shared ReadOnly Property CtxMenu_Action_ResetBend As String = "Reset Bend"
    Public Shared ReadOnly Property CtxMenu_Selection_SelectAtom As String = "Select Connected Shapes"
    Public Shared ReadOnly Property CtxMenu_Selection_RemoveFromSelection As String = "Remove from Selection"
    ''' <summary>
    ''' One slot for the count; String.Format(ClearCount, 4) gives "Clear Selection (4)".
    ''' </summary>
    Public Shared ReadOnly Property CtxMenu_Selection_ClearCount As String = "Clear Selection ({0})"
End Class

''' <summary>
''' Library panel and drawing-status texts.
''' </summary>
Public NotInheritable Class Loc
    ''' <summary>
    ''' The root of the category tree; CommandMessages.Get_ROOT_DIRECTORY_Message and
    ''' Localizer.Categories_All are read from it.
    ''' </summary>
    Public Const All As String = "All"
    ''' <summary>
    ''' ShapeTemplate starts with this category and falls back to it when given the root or an empty
    ''' path, so editing the text changes where such templates are filed.
    ''' </summary>
    Public Const NoneCategory As String = "General"
    ''' <summary>
    ''' One slot, shown between quotes.
    ''' </summary>
    Public Const ReorderedTemplateInLibrary As String = "Moved '{0}' in the library"
    ''' <summary>
    ''' Same family name as FontNames.DefaultUI, TextResources.IconFontName and
    ''' CoordinateInfo.InspectorDefaultFontName, but each one is a separate literal.
    ''' </summary>
    Public Const DefaultFontFamily As String = "Arial"
    Public Const DimSubStart As String = "Click to place the first point"
    ''' <summary>
    ''' The slot takes the vertex count.
    ''' </summary>
    Public Const DimLengthSingular As String = "Vertices: {0} - place the line end"
    Public Const Dim2ndBendTangentPlural As String = "Vertices: {0} - place the bend end"
    Public Const DimBendPlural As String = "Vertices: {0}"
    Public Const DimTargetFirst As String = "then click to select the target"
    ''' <summary>
    ''' No format spec in the slot, so the value prints at full precision: 45.5 gives "45.5°".
    ''' </summary>
    Public Const DimAngleDegree As String = "{0}°"
End Class

''' <summary>
''' Anchor glyph, its font, the close-line command text and the start vertex topology id.
''' </summary>
Public NotInheritable Class TextResources
    ''' <summary>
    ''' If the named font is not installed, GDI+ uses a substitute font, so the glyph may look
    ''' different.
    ''' </summary>
    Public Shared ReadOnly Property IconFontName As String = "Arial"
    Public Shared ReadOnly Property AnchorGlyph As String = "+"
    Public Shared ReadOnly Property CreateAndCloseLine As String = "Create and close line"
    ''' <summary>
    ''' Held as a string, not an integer, so comparisons with it are text comparisons.
    ''' </summary>
    Public Shared ReadOnly Property StartVertexKey As String = "0"
End Class

''' <summary>
''' Notification texts.
''' </summary>
Public NotInheritable Class MessageCatalog
    ''' <summary>
    ''' Nested class, so its texts are read as MessageCatalog.Message.Measurement_Start.
    ''' </summary>
    Public NotInheritable Class Message
        Public Const Measurement_Start As String = "Measurement mode on"
        Public Const Measurement_Stop As String = "Measurement mode off"
    End Class
End Class

''' <summary>
''' Font family names.
''' </summary>
Public NotInheritable Class FontNames
    Public Const DefaultUI As String = "Arial"
    ''' <summary>
    ''' Monospaced family, separate from the UI family.
    ''' </summary>
    Public Const DefaultMono As String = "Courier New"
End Class

''' <summary>
''' Main form name (Form1.Name) for Application.OpenForms.
''' </summary>
Public NotInheritable Class FormNames
    ''' <summary>
    ''' Form1 and Form1Name hold the same text, as do KnownForms.Form1 and
    ''' Constants.Ui.MainFormName; Application.OpenForms(name) returns Nothing when no open form has
    ''' that Name, so all four must follow a rename of the form.
    ''' </summary>
    Public Const Form1 As String = "Form1"
    Public Const Form1Name As String = "Form1"
End Class

''' <summary>
''' Main form name (Form1.Name) for Application.OpenForms.
''' </summary>
Public NotInheritable Class KnownForms
    ''' <summary>
    ''' A further copy of the main form name.
    ''' </summary>
    Public Const Form1 As String = "Form1"
End Class

''' <summary>
''' Text of inspector cells that have no value; such cells are not editable.
''' </summary>
Public NotInheritable Class DataConstants
    ''' <summary>
    ''' Declared from CPS.not_available_str, so the placeholder and the N/A text cannot differ.
    ''' </summary>
    Public Const EMPTY_PLACEHOLDER As String = CPS.not_available_str
End Class

''' <summary>
''' Measurement tool label formats.
''' </summary>
Public NotInheritable Class GeoC
    ''' <summary>
    ''' Horizontal and vertical labels share one format with one decimal: 12.34 gives "12.3".
    ''' </summary>
    Public Const MEASUREMENT_HORIZONTAL_FORMAT As String = "{0:0.0}"
    Public Const MEASUREMENT_VERTICAL_FORMAT As String = "{0:0.0}"
    ''' <summary>
    ''' Two decimals plus a fixed unit suffix: 12.3 gives "12.30 mm".
    ''' </summary>
    Public Const MEASUREMENT_DISTANCE_FORMAT As String = "{0:0.00} mm"
    ''' <summary>
    ''' Takes two arguments with two spaces between the parts: (3, -4.2) gives "ΔX 3.0  ΔY -4.2".
    ''' </summary>
    Public Const MEASUREMENT_DELTA_FORMAT As String = "ΔX {0:0.0}  ΔY {1:0.0}"
End Class

''' <summary>
''' Keyboard status messages.
''' </summary>
Public NotInheritable Class Strings
    Public Const Status_DrawingCancelled As String = "Drawing cancelled"
    Public Const Status_SelectionCleared As String = "Selection cleared"
    Public Const Status_Redrawing_Last_Segment As String = "Redrawing the last segment"
End Class

''' <summary>
''' Application-wide names.
''' </summary>
Public NotInheritable Class Constants
    Public NotInheritable Class Ui
        ''' <summary>
        ''' Another copy of the main form name; see FormNames.
        ''' </summary>
        Public Const MainFormName As String = "Form1"
    End Class
End Class

''' <summary>
''' Mouse interaction notifications.
''' </summary>
Public NotInheritable Class MouseNotifications
    ''' <summary>
    ''' Shared instance; the texts are instance properties, so each new MouseNotifications has its
    ''' own copy holding the same values.
    ''' </summary>
    Public Shared ReadOnly Property Instance As New MouseNotifications()
    Public ReadOnly Property DragPointBetweenShapesToJoin As String = "Point detached: drag it between shapes to join them"
    Public ReadOnly Property ShapeSplitByDeletingPoint As String = "Shape split at the point"
    ''' <summary>
    ''' The idle status text.
    ''' </summary>
    Public ReadOnly Property StatusText As String = "Ready"
End Class

''' <summary>
''' Interaction messages.
''' </summary>
Public NotInheritable Class InteractionLogic
    Public NotInheritable Class Messages
        ''' <summary>
        ''' Shared properties on a nested class, read as
        ''' InteractionLogic.Messages.IndependentBend_AbortedFirstPoint.
        ''' </summary>
        Public Shared ReadOnly Property IndependentBend_AbortedFirstPoint As String = "Independent bend cancelled"
        Public Shared ReadOnly Property IndependentBend_AbortedByRightClick As String = "Independent bend cancelled by right click"
    End Class
End Class

''' <summary>
''' Status bar, measurement and inspector column texts; Current is the instance in use.
''' </summary>
Public NotInheritable Class CoordinateInfo
    ''' <summary>
    ''' Created once when the class is first used; each text below is read through it.
    ''' </summary>
    Public Shared ReadOnly Property Current As New CoordinateInfo()
    Public ReadOnly Property StatusPanning As String = "Panning..."
    Public ReadOnly Property StatusSelectedCount As String = "{0} selected"
    Public ReadOnly Property StatusDraggingSelection As String = "Dragging selection..."
    ''' <summary>
    ''' {0} has no format spec, so the zoom value is shown as passed; {1:0} and {2:0} round the pan
    ''' to whole numbers, so 12.6 shows as 13.
    ''' </summary>
    Public ReadOnly Property StatusBarZoomPan As String = "Zoom: {0}%  Pan: {1:0}, {2:0}"
    ''' <summary>
    ''' Joins two already formatted texts.
    ''' </summary>
    Public ReadOnly Property StatusBarWithSelection As String = "{0}  |  {1}"
    ''' <summary>
    ''' Takes five arguments: count, three two-decimal lengths and a vertex count. It is the same
    ''' text as MeasureMultipleShapes.
    ''' </summary>
    Public ReadOnly Property StatusMultipleShapesSelected As String = "{0} shapes: length {1:0.00}, straight {2:0.00}, bends {3:0.00}, {4} vertices"
    Public ReadOnly Property StatusHoverShape As String = "Hover"
    ''' <summary>
    ''' The text reads "Selected" even though the property name says segment hover.
    ''' </summary>
    Public ReadOnly Property StatusHoverSegment As String = "Selected"
    ''' <summary>
    ''' Takes four arguments; unlike MeasureSingleShapeInfo it has no straight or bend totals.
    ''' </summary>
    Public ReadOnly Property StatusSingleShapeInfo As String = "{0} ({1}): length {2:0.00}, {3} vertices"
    Public ReadOnly Property StatusSegmentLength As String = "Segment length: {0:0.00}"
    Public ReadOnly Property WoOpen As String = "open"
    Public ReadOnly Property WoClosed As String = "closed"
    ''' <summary>
    ''' Same text as MeasureNoSelection.
    ''' </summary>
    Public ReadOnly Property WoShape_Meter As String = "No shape selected"
    Public ReadOnly Property MeasureHoverShape As String = "Hover"
    ''' <summary>
    ''' Takes six arguments, {0} to {5}; leaving one out throws FormatException.
    ''' </summary>
    Public ReadOnly Property MeasureSingleShapeInfo As String = "{0} ({1}): length {2:0.00}, straight {3:0.00}, bends {4:0.00}, {5} vertices"
    Public ReadOnly Property MeasureNoSelection As String = "No shape selected"
    Public ReadOnly Property MeasureMultipleShapes As String = "{0} shapes: length {1:0.00}, straight {2:0.00}, bends {3:0.00}, {4} vertices"
    Public ReadOnly Property InspectorDefaultFontName As String = "Arial"
    Public ReadOnly Property ExpanderColumnName As String = "colExpander"
    ''' <summary>
    ''' "colType" is not in ColumnNames, where Type names "colExpander".
    ''' </summary>
    Public ReadOnly Property TypeColumnName As String = "colType"
    Public ReadOnly Property NameColumnName As String = "colName"
    ''' <summary>
    ''' The X and Y names point to the start coordinates, the same as ColumnNames.StartX and StartY.
    ''' </summary>
    Public ReadOnly Property X_ColumnName As String = "colStartX"
    Public ReadOnly Property Y_ColumnName As String = "colStartY"
    Public ReadOnly Property AngleColumnName As String = "colAngle"
    Public ReadOnly Property LengthColumnName As String = "colLength"
    Public ReadOnly Property Bend_ColumnName As String = "colRadius"
    ''' <summary>
    ''' The RadiusX, RadiusY, Rotation and TotalLength names have no counterpart in ColumnNames.
    ''' </summary>
    Public ReadOnly Property Radius_X_ColumnName As String = "colRadiusX"
    Public ReadOnly Property Radius_Y_ColumnName As String = "colRadiusY"
    Public ReadOnly Property RotationColumnName As String = "colRotation"
    Public ReadOnly Property TotalLengthColumnName As String = "colTotalLength"
    Public ReadOnly Property TangentF_ColumnName As String = "colTangentDistance"
    Public ReadOnly Property BulgeColumnName As String = "colBulgeFactor"
    Public ReadOnly Property CreationColumnName As String = "colCreatedOn"
    ''' <summary>
    ''' Matches ColumnNames.UpdatedOn, as CreationColumnName matches ColumnNames.CreatedOn.
    ''' </summary>
    Public ReadOnly Property ModificationColumnName As String = "colUpdatedOn"
    ''' <summary>Every corner handle starts the one scale drag, so the text names that handle.</summary>
    Public ReadOnly Property Ui_ResizingDrag As String = "first_point"
End Class

''' <summary>
''' Texts of the library and shape commands.
''' </summary>
Public Module CommandMessages
    ''' <summary>
    ''' Members of a Module are shared and can be used without qualifying them; each value is set
    ''' once on first use.
    ''' </summary>
    Public ReadOnly Property Get_SHAPE_NAME_Message As String = "Name of the new library shape:"
    Public ReadOnly Property Get_COMMAND_Message As String = "Add to Library"
    Public ReadOnly Property Get_DEFAULT_NEW_SHAPE_Message As String = "New Shape"
    ''' <summary>
    ''' Read from Loc.All, so the root label matches the library's root category.
    ''' </summary>
    Public ReadOnly Property Get_ROOT_DIRECTORY_Message As String = Loc.All
    ''' <summary>
    ''' Matches ShapeTemplate, which never files a template on the root.
    ''' </summary>
    Public ReadOnly Property Get_CANNOT_SAVE_ON_ROOT_MESSAGE As String = "Choose a category; shapes cannot be saved at the root."
    Public ReadOnly Property Get_Saving_Failed_Message As String = "Saving Failed"
    Public ReadOnly Property Get_SHAPE_ADDED_TO_LIBRARY_Message As String = "Shape added to the library"
    ''' <summary>
    ''' Also the character that CtxMenu_Category_InvalidName_Message forbids in category names.
    ''' </summary>
    Public ReadOnly Property Get_PATH_SEPARATOR_Message As String = "/"
    ''' <summary>
    ''' A literal equal to String.Format(UIStrings.SegmentNameFormat, 1), but not built from it.
    ''' </summary>
    Public ReadOnly Property Get_NEW_LINE_SEGMENT_Message As String = "Segment 1"
End Module

''' <summary>
''' Message texts of the closing sequence simulator.
''' </summary>
Public NotInheritable Class SimulatorStrings
    ''' <summary>
    ''' One line break, against LineBreak below, which adds a blank line.
    ''' </summary>
    Public Const LineBreakSeparator As String = vbCrLf
    Public Const LineBreak As String = vbCrLf & vbCrLf
    Public Const StandardSeparatorLine As String = "----------------------------------------"
    ''' <summary>
    ''' Labels end with a space so that a value can be added directly after them.
    ''' </summary>
    Public Const LabelHasClosingGeometry As String = "Closing geometry stored: "
    Public Const LabelHasTangentSnapData As String = "Tangent snap data: "
    Public Const LabelHasActionableVertex As String = "Actionable vertex: "
    ''' <summary>
    ''' Ends with a line break so that the next text starts on its own line.
    ''' </summary>
    Public Const InfoLastClickSnappedClose As String = "The last click snapped the shape closed." & vbCrLf
    ''' <summary>
    ''' Two coordinates with two decimals each: (1, 2.5) gives "P5: (1.00, 2.50)".
    ''' </summary>
    Public Const FormatP5Coord As String = "P5: ({0:0.00}, {1:0.00})"
    Public Const FormatP1Coord As String = "P1: ({0:0.00}, {1:0.00})"
    Public Const InfoNextShapeReadyForCompletion As String = "The next shape is ready to be completed."
    Public Const InfoNoActiveClosingGeometry As String = "No closing geometry is active."
    Public Const DialogTitleSimulatorInfo As String = "Closing Simulator"
    Public Const DialogTitleNextShape As String = "Next Shape"
    ''' <summary>
    ''' Leading and trailing line breaks on these texts decide where lines split when they are
    ''' joined, so keep them when editing.
    ''' </summary>
    Public Const InfoNextShapePreparingStep1 As String = "Next shape: click twice to draw the closing arc." & vbCrLf
    Public Const FormatFirstClickPoint As String = "First click: ({0:0.00}, {1:0.00})"
    Public Const FormatSecondClickPoint As String = "Second click: ({0:0.00}, {1:0.00})"
    ''' <summary>
    ''' Starts with a line break, so it is placed below the coordinates that come before it.
    ''' </summary>
    Public Const InfoThenDrawNextLine As String = vbCrLf & "Then draw the next line."
    Public Const ShapeCompletionSetupStatus As String = "Shape completion is set up." & vbCrLf
    Public Const ShapeCompletionActionInstruction As String = vbCrLf & "Click these points to complete the shape."
    Public Const TangentSnapSetupStatus As String = "Tangent snap is set up." & vbCrLf
    Public Const FormatTangentSnapEndPoint As String = "Snap end point: ({0:0.00}, {1:0.00})"
    Public Const FormatActionableVertexPoint As String = "Actionable vertex: ({0:0.00}, {1:0.00})"
    Public Const TangentSnapActionInstruction As String = vbCrLf & "Click to close the line with a tangent arc."
    Public Const NewVertexDetailsHeader As String = "New vertex details"
    Public Const AnalysisHeader As String = "Analysis"
    Public Const NewVertexPositionDetail As String = "Position: ({0:0.00}, {1:0.00})"
    Public Const NewVertexRadiusDetail As String = "Bend radius: {0:0.00}"
    ''' <summary>
    ''' If the argument is a Boolean, String.Format writes True or False.
    ''' </summary>
    Public Const NewVertexHasStoredBendDetail As String = "Stored bend geometry: {0}"
    Public Const NewVertexIsTrustedDetail As String = "Geometry trusted: {0}"
    Public Const NewVertexStoredCenter As String = "Stored center: ({0:0.00}, {1:0.00})"
    Public Const NewVertexStoredTangent1 As String = "Stored tangent 1: ({0:0.00}, {1:0.00})"
    Public Const NewVertexStoredTangent2 As String = "Stored tangent 2: ({0:0.00}, {1:0.00})"
    ''' <summary>
    ''' Three decimals, one more than the coordinates: 0.0004 shows as "0.000".
    ''' </summary>
    Public Const NewVertexDistanceToStoredP1 As String = "Distance to stored P1: {0:0.000}"
    Public Const VertexMatchesP1Result As String = "The vertex matches P1."
    Public Const VertexDiffersFromP1Result As String = "The vertex differs from P1."
    Public Const DialogTitleNewVertexDetails As String = "New Vertex Details"
    Public Const ProcessingNextShape As String = "Processing the next shape." & vbCrLf
    ''' <summary>
    ''' Two coordinates with two decimals each.
    ''' </summary>
    Public Const ProcessingAddingClosingElement As String = "Adding the closing element at ({0:0.00}, {1:0.00})"
    Public Const ProcessingClosingTarget As String = "Closing target: ({0:0.00}, {1:0.00})"
    Public Const UsingClosingArc As String = "Closing arc: {0}"
    Public Const UsingCenter As String = "Center: ({0:0.00}, {1:0.00})"
    Public Const UsingTurnCross As String = "Turn cross: {0}"
    ''' <summary>
    ''' Ends with a line break for the text that follows.
    ''' </summary>
    Public Const UsingDirectLineNoArc As String = "Direct line, no arc." & vbCrLf
    Public Const NewVertexCreatedNoAutoDraw As String = "New vertex created; drawing does not continue by itself." & vbCrLf
    Public Const VertexGeometrySetup As String = "Vertex geometry set up." & vbCrLf
    Public Const VertexP2TargetHit As String = "P2 target hit at ({0:0.00}, {1:0.00})"
    ''' <summary>
    ''' The single slot is followed by a line break.
    ''' </summary>
    Public Const VertexLinkedAndTrusted As String = "Linked and trusted: {0}" & vbCrLf
    Public Const ErrorVertexNoGeometry As String = "The new vertex has no bend geometry." & vbCrLf
    Public Const VerificationReadyToCheck As String = "Ready to check."
    ''' <summary>
    ''' Dialog title at the end of the simulation.
    ''' </summary>
    Public Const SimulationCompleteReady As String = "Simulation Complete"
End Class
