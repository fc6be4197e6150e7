' A toolbar user control that turns button clicks, checkbox changes and radius changes into typed
' events for a host to handle, and takes state back from the host through Friend update methods.
' Each UI handler only raises an event. The two cross toggles are the exception: the control keeps
' their on/off state and repaints their buttons before raising the event. Three preset text boxes
' hold decimal values that are loaded from application settings on Load. A single click applies a
' preset through PresetClicked, and a double click edits the preset and saves it.
Imports System.ComponentModel

Public Class ToolbarControl

    ' ===========================
    '   Event Definitions
    ' ===========================
#Region "Events"
    Public Event UndoClicked As EventHandler
    Public Event RedoClicked As EventHandler
    Public Event ClearAllClicked As EventHandler
    Public Event ToggleGridClicked As EventHandler
    Public Event ToggleLibraryClicked As EventHandler
    Public Event ResetViewClicked As EventHandler
    Public Event ClearMeasurementsClicked As EventHandler
    ''' <summary>
    ''' Carries nudRadius.Value, so it also fires when the host sets RadiusValue and the value
    ''' actually changes.
    ''' </summary>
    Public Event RadiusChanged As EventHandler(Of Decimal)
    Public Event ShowLengthsChanged As EventHandler(Of Boolean)
    Public Event ShowAnglesChanged As EventHandler(Of Boolean)
    Public Event ShowBendRadiusChanged As EventHandler(Of Boolean)
    Public Event ShowMeasurementsChanged As EventHandler(Of Boolean)
    Public Event ToggleInspectorClicked As EventHandler
    ''' <summary>
    ''' Carries the decimal parsed from the clicked preset box; boxes whose text does not parse
    ''' raise nothing.
    ''' </summary>
    Public Event PresetClicked As EventHandler(Of Decimal)
    Public Event ShowClickCrossChanged As EventHandler(Of Boolean)
    Public Event ShowBendCrossChanged As EventHandler(Of Boolean)
    Public Event GridToRadiusChanged As EventHandler(Of Boolean)
    Public Event SnapToGridChanged As EventHandler(Of Boolean)
    Public Event ShowLineAnglesChanged As EventHandler(Of Boolean)
#End Region

    ' ===========================
    '   UI Event Handlers
    ' ===========================
#Region "Event Handlers"
    Private Sub ToolbarControl_Load(sender As Object, e As EventArgs) Handles Me.Load
        ' Presets are read here and not in the constructor, so the text boxes show designer text
        ' until the control loads.
        LoadPresetsFromSettings() ' Maak de initiéle status aan.
    End Sub
#End Region

    ' ===========================
    '   Properties
    ' ===========================
#Region "Properties"
    ''' <summary>
    ''' Backing flag for ShowClickCross; only the property setter writes it, so the button look
    ''' stays in step with it.
    ''' </summary>
    Private _showClickCross As Boolean = False

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ShowClickCross As Boolean
        Get
            Return _showClickCross
        End Get
        Set(value As Boolean)
            _showClickCross = value
            ' The setter repaints but raises no event, so a host that sets this property is not
            ' called back; only the click handler raises ShowClickCrossChanged.
            ResetView()
        End Set
    End Property

    Private _showBendCross As Boolean = False

    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Public Property ShowBendCross As Boolean
        Get
            Return _showBendCross
        End Get
        Set(value As Boolean)
            _showBendCross = value
            ' Same pattern as ShowClickCross: repaint only, with the event left to the button
            ' handler.
            ResetViewBend()
        End Set
    End Property

    ''' <summary>
    ''' Maps the flag to the button's look: True gives light green and the "on" resource text, False
    ''' gives the default control color and the normal caption.
    ''' </summary>
    Private Sub ResetView()
        If _showClickCross Then
            btnToggleClickCross.Text = My.Resources.btn_CrossIsOn_Text
            btnToggleClickCross.BackColor = Color.LightGreen
        Else
            btnToggleClickCross.Text = My.Resources.btnToggleClickCross_Text
            btnToggleClickCross.BackColor = SystemColors.Control
        End If
    End Sub

    Private Sub ResetViewBend()
        If _showBendCross Then
            btnToggleBendCross.Text = My.Resources.btn_BendCrossIsOn_Text
            btnToggleBendCross.BackColor = Color.LightGreen
        Else
            btnToggleBendCross.Text = My.Resources.btnToggleBendCross_Text
            btnToggleBendCross.BackColor = SystemColors.Control
        End If
    End Sub

    ''' <summary>
    ''' Disabling the buttons is the only guard here; the click handlers themselves raise their
    ''' events without checking any undo history.
    ''' </summary>
    Friend Sub UpdateUndoRedoState(canUndo As Boolean, canRedo As Boolean)
        btnUndo.Enabled = canUndo
        btnRedo.Enabled = canRedo
    End Sub

    Friend Sub UpdateDrawingStatus(status As String)
        If lblDrawingStatus.Text = status Then Exit Sub ' Geen update van het scherm als de data identiek is.
        lblDrawingStatus.Text = status
    End Sub

    Friend Sub UpdateZoomPanInfo(info As String)
        If lblZoomPanInfo.Text = info Then Exit Sub ' Geen update van het scherm als de data identiek is.
        lblZoomPanInfo.Text = info
    End Sub

    Friend Sub UpdateModeIndicator(mode As String)
        If lblModeIndicator.Text = mode Then Exit Sub ' Geen update van het scherm als de data identiek is.
        lblModeIndicator.Text = mode
    End Sub

    ''' <summary>
    ''' Only the color changes here; clicking the grid button does not highlight it, so the host
    ''' must call this after acting on ToggleGridClicked.
    ''' </summary>
    Friend Sub HighlightGridButton(isActive As Boolean)
        btnToggleGrid.BackColor = If(isActive, Color.LightGreen, SystemColors.Control)
    End Sub

    ''' <summary>
    ''' Unlike the grid button, both color and caption change, so the caption shows whether the
    ''' inspector is open.
    ''' </summary>
    Friend Sub HighlightInspectorButton(isOpen As Boolean)
        btnToggleInspector.BackColor = If(isOpen, Color.LightGreen, SystemColors.Control)
        btnToggleInspector.Text = If(isOpen, My.Resources.btn_ActiveInspector_Text, My.Resources.btn_DisActiveInspector_Text)
    End Sub

    ''' <summary>
    ''' Hidden from the designer so the value is not serialized. Setting a value outside nudRadius's
    ''' Minimum/Maximum throws in NumericUpDown, and a real change raises RadiusChanged through
    ''' nudRadius_ValueChanged.
    ''' </summary>
    <Browsable(False)>
    <DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)>
    Friend Property RadiusValue As Decimal
        Get
            Return nudRadius.Value
        End Get
        Set(value As Decimal)
            nudRadius.Value = value
        End Set
    End Property

#End Region

    Private Sub LoadPresetsFromSettings()
        txtPreset1.Text = My.Settings.Preset1
        txtPreset2.Text = My.Settings.Preset2
        txtPreset3.Text = My.Settings.Preset3
    End Sub

    ''' <summary>
    ''' All three presets are written and saved together, even when only one was edited.
    ''' </summary>
    Private Sub SavePresetsToSettings()
        My.Settings.Preset1 = txtPreset1.Text
        My.Settings.Preset2 = txtPreset2.Text
        My.Settings.Preset3 = txtPreset3.Text
        My.Settings.Save()
    End Sub

    ''' <summary>
    ''' Prompts with the current text as the default. Cancelling returns an empty string, which
    ''' fails the parse and is whitespace, so it closes silently; text such as "abc" fails the parse
    ''' and shows the warning box.
    ''' </summary>
    Private Sub EditPresetTextBox(txt As TextBox)
        Dim currentValue As String = txt.Text
        Dim input As String = InputBox(My.Resources.Msg_enter_new_value, My.Resources.Msg_set_preset, currentValue)

        Dim newValue As Decimal
        If Decimal.TryParse(input, newValue) Then
            ' The box stores the value reformatted with the SizeFormat resource rather than the
            ' raw input, and that formatted text is what gets saved.
            txt.Text = newValue.ToString(My.Resources.SizeFormat)
            SavePresetsToSettings()
        ElseIf Not String.IsNullOrWhiteSpace(input) Then
            MessageBox.Show(My.Resources.Msg_invalid_input, My.Resources.Msg_Warning, MessageBoxButtons.OK, MessageBoxIcon.Error)
        End If
    End Sub

    ''' <summary>
    ''' Parsing uses the current culture, and text that fails to parse, such as an empty setting, is
    ''' ignored without any message.
    ''' </summary>
    Private Sub ApplyPresetFromTextBox(txt As TextBox)
        Dim value As Decimal
        If Decimal.TryParse(txt.Text, value) Then
            RaiseEvent PresetClicked(Me, value)
        End If
    End Sub

    Private Sub btnUndo_Click(sender As Object, e As EventArgs) Handles btnUndo.Click
        RaiseEvent UndoClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub btnRedo_Click(sender As Object, e As EventArgs) Handles btnRedo.Click
        RaiseEvent RedoClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub btnClearAll_Click(sender As Object, e As EventArgs) Handles btnClear.Click
        RaiseEvent ClearAllClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub btnToggleGrid_Click(sender As Object, e As EventArgs) Handles btnToggleGrid.Click
        RaiseEvent ToggleGridClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub btnToggleLibrary_Click(sender As Object, e As EventArgs) Handles btnToggleLibrary.Click
        RaiseEvent ToggleLibraryClicked(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' ResetViewClicked is raised by clicking the zoom/pan info label, not by a button.
    ''' </summary>
    Private Sub btnResetView_Click(sender As Object, e As EventArgs) Handles lblZoomPanInfo.Click
        RaiseEvent ResetViewClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub btnClearMeasurements_Click(sender As Object, e As EventArgs) Handles btnClearMeasurements.Click
        RaiseEvent ClearMeasurementsClicked(Me, EventArgs.Empty)
    End Sub

    ''' <summary>
    ''' Fires for user edits and for changes made through RadiusValue alike.
    ''' </summary>
    Private Sub nudRadius_ValueChanged(sender As Object, e As EventArgs) Handles nudRadius.ValueChanged
        RaiseEvent RadiusChanged(Me, nudRadius.Value)
    End Sub

    Private Sub chkShowLengths_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowLengths.CheckedChanged
        RaiseEvent ShowLengthsChanged(Me, chkShowLengths.Checked)
    End Sub

    Private Sub ChkShowAngles_CheckedChanged(sender As Object, e As EventArgs) Handles ChkShowAngles.CheckedChanged
        RaiseEvent ShowAnglesChanged(Me, ChkShowAngles.Checked)
    End Sub

    Private Sub chkShowBendRadius_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowBendRadius.CheckedChanged
        RaiseEvent ShowBendRadiusChanged(Me, chkShowBendRadius.Checked)
    End Sub

    Private Sub chkShowMeasurements_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowMeasurements.CheckedChanged
        RaiseEvent ShowMeasurementsChanged(Me, chkShowMeasurements.Checked)
    End Sub

    Private Sub btnToggleInspector_Click(sender As Object, e As EventArgs) Handles btnToggleInspector.Click
        RaiseEvent ToggleInspectorClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub txtPreset1_Click(sender As Object, e As EventArgs) Handles txtPreset1.Click
        ApplyPresetFromTextBox(txtPreset1)
    End Sub

    Private Sub txtPreset1_DoubleClick(sender As Object, e As EventArgs) Handles txtPreset1.DoubleClick
        EditPresetTextBox(txtPreset1)
    End Sub

    Private Sub txtPreset2_Click(sender As Object, e As EventArgs) Handles txtPreset2.Click
        ApplyPresetFromTextBox(txtPreset2)
    End Sub

    Private Sub txtPreset2_DoubleClick(sender As Object, e As EventArgs) Handles txtPreset2.DoubleClick
        EditPresetTextBox(txtPreset2)
    End Sub

    Private Sub txtPreset3_Click(sender As Object, e As EventArgs) Handles txtPreset3.Click
        ApplyPresetFromTextBox(txtPreset3)
    End Sub

    Private Sub txtPreset3_DoubleClick(sender As Object, e As EventArgs) Handles txtPreset3.DoubleClick
        EditPresetTextBox(txtPreset3)
    End Sub

    ''' <summary>
    ''' The property is flipped first so the button repaints, and the event then carries the new
    ''' state: starting from False, the button turns green and the event sends True.
    ''' </summary>
    Private Sub btnToggleClickCross_Click(sender As Object, e As EventArgs) Handles btnToggleClickCross.Click
        ShowClickCross = Not ShowClickCross
        RaiseEvent ShowClickCrossChanged(Me, ShowClickCross)
    End Sub

    ''' <summary>
    ''' Same order as the click cross: update the state and repaint, then report the new value.
    ''' </summary>
    Private Sub btnToggleBendCross_Click(sender As Object, e As EventArgs) Handles btnToggleBendCross.Click
        ShowBendCross = Not ShowBendCross
        RaiseEvent ShowBendCrossChanged(Me, ShowBendCross)
    End Sub

    ''' <summary>
    ''' Each checkbox handler forwards the Checked state after the change, including changes made in
    ''' code.
    ''' </summary>
    Private Sub chkGridToRadius_CheckedChanged(sender As Object, e As EventArgs) Handles chkGridToRadius.CheckedChanged
        RaiseEvent GridToRadiusChanged(Me, chkGridToRadius.Checked)
    End Sub

    Private Sub chkSnapToGrid_CheckedChanged(sender As Object, e As EventArgs) Handles chkSnapToGrid.CheckedChanged
        RaiseEvent SnapToGridChanged(Me, chkSnapToGrid.Checked)
    End Sub

    Private Sub chkShowLineAngles_CheckedChanged(sender As Object, e As EventArgs) Handles chkShowLineAngles.CheckedChanged
        RaiseEvent ShowLineAnglesChanged(Me, chkShowLineAngles.Checked)
    End Sub

End Class
