Imports System.ComponentModel

''' <summary>
''' Corner point of a polyline. It holds its position, its bend parameters and the bend geometry it
''' last computed. Changing a parameter through its property clears that computed geometry; the
''' transform methods write the fields directly and carry the geometry along instead.
''' </summary>
Public Class Vertex
    ''' <summary>
    ''' Snapshot of both stored caches. HasAxisGeometry tells whether the axis fields hold data. The
    ''' bend fields are copied as they stand, whether or not bend geometry was flagged as stored.
    ''' </summary>
    Public Class StoredGeometryData
        Public Center As PointF
        Public Tangent1 As PointF
        Public Tangent2 As PointF
        Public StartAngle As Single
        Public SweepAngle As Single
        Public IsTrusted As Boolean
        Public AxisPoint As PointF
        Public Line1Direction As PointF
        Public Line2Direction As PointF
        Public HasAxisGeometry As Boolean
    End Class

    ''' <summary>
    ''' Set once when the vertex is constructed and never changed afterwards, unlike
    ''' LastUpdatedTimestamp.
    ''' </summary>
    Private ReadOnly _creationTimestamp As DateTime = DateTime.Now
    <Category("Diagnostics")>
    <Description("The date and time this vertex was created.")>
    Public ReadOnly Property CreationTimestamp As DateTime
        Get
            Return _creationTimestamp
        End Get
    End Property

    ' Diagnostic log info
    Private _lastUpdatedTimestamp As DateTime = DateTime.Now
    <Category("Diagnostics")>
    <Description("The date and time this vertex's geometric properties were last changed.")>
    Public Property LastUpdatedTimestamp As DateTime
        Get
            Return _lastUpdatedTimestamp
        End Get
        Set(value As DateTime)
            _lastUpdatedTimestamp = value
        End Set
    End Property

    <Browsable(False)>
    <Description("The original intended bend direction: +1=CCW, -1=CW, 0=undefined")>
    Public Property OriginalBendDirection As Integer = 0

    ' Radius for classic circular arcs.
    ' A value's SIGN determines the "original intended bend direction".
    Private _bendRadius As Single
    <Description("For CIRCULAR BENDS: The radius of the curve. Ignored if TangentDistance > 0.")>
    Public Property BendRadius As Single
        Get
            Return _bendRadius
        End Get
        Set(value As Single)
            ' Assigning the current value does nothing, so stored geometry survives a no-op
            ' assignment.
            If _bendRadius <> value Then
                _bendRadius = value
                LastUpdatedTimestamp = DateTime.Now
                ' Invalidate geometric cache when radius changes
                ClearStoredBendGeometry()
                ' Update OriginalBendDirection if this is the first time setting a non-zero radius
                If OriginalBendDirection = 0 AndAlso Math.Abs(value) > 0.01F Then
                    OriginalBendDirection = Math.Sign(value)
                    If OriginalBendDirection = 0 Then OriginalBendDirection = 1 ' Default to CCW for positive radius
                End If
            End If
        End Set
    End Property

    Private _tangentDistance As Single
    <Description("For CUSTOM BENDS: The distance from the vertex to its tangent points. A value > 0 activates custom bend mode.")>
    Public Property TangentDistance As Single
        Get
            Return _tangentDistance
        End Get
        Set(value As Single)
            If _tangentDistance <> value Then
                _tangentDistance = value
                LastUpdatedTimestamp = DateTime.Now
                ' Invalidate geometric cache when tangent distance changes
                ClearStoredBendGeometry()
            End If
        End Set
    End Property

    Private _bulgeFactor As Single ' 1.0 = normal, >1.0 = sharper, <1.0 = flatter
    <Description("For CUSTOM BENDS: Controls the curve's depth or 'bulge'. 1.0 = circular. <1.0 = flatter. >1.0 = sharper.")>
    Public Property BulgeFactor As Single
        Get
            Return _bulgeFactor
        End Get
        Set(value As Single)
            If _bulgeFactor <> value Then
                _bulgeFactor = value
                LastUpdatedTimestamp = DateTime.Now
                ' Invalidate geometric cache when bulge factor changes
                ClearStoredBendGeometry()
            End If
        End Set
    End Property

    ' Helper function to centralize bend detection logic
    Public ReadOnly Property HasDisplayableBend As Boolean
        Get
            ' The per-side distances default to -1, so they only count once set above 0.01. The
            ' radius counts in either sign; TangentDistance counts only when positive.
            Return Math.Abs(BendRadius) > 0.01F OrElse TangentDistance > 0.01F OrElse _tangentDistance1 > 0.01F OrElse _tangentDistance2 > 0.01F
        End Get
    End Property

    <Browsable(False)>
    Public Property BendConnectionParent As Vertex = Nothing
    <Browsable(False)>
    Public Property BendConnectionType As BendConnectionType = BendConnectionType.None


    Private _position As PointF
    <Description("The X and Y coordinates of the vertex in world space.")>
    Public Property Position As PointF
        Get
            Return _position
        End Get
        Set(value As PointF)
            If _position <> value Then
                _position = value
                LastUpdatedTimestamp = DateTime.Now
                ClearStoredBendGeometry() ' Invalidate geometric cache when position changes
            End If
        End Set
    End Property

    ''' <summary>
    ''' The radius goes straight into the field so the setter's direction logic does not run; the
    ''' direction is worked out below instead. Going through the Position and BulgeFactor setters
    ''' stamps LastUpdatedTimestamp.
    ''' </summary>
    Public Sub New(ByVal pos As PointF, ByVal radius As Single)
        Me.Position = pos
        _bendRadius = radius
        Me.TangentDistance = 0.0F ' Default to circular bend
        Me.BulgeFactor = 1.0F      ' Default to circular bend
        ' Asymmetric tangents disabled by default (-1 = use symmetric TangentDistance)
        _tangentDistance1 = -1.0F
        _tangentDistance2 = -1.0F

        ' Automatically detect and set original direction from initial radius
        If Math.Abs(radius) > 0.01F Then
            OriginalBendDirection = Math.Sign(radius)
            ' If sign returns 0, default to CCW (shouldn't happen since we check > 0.01F)
            If OriginalBendDirection = 0 Then
                OriginalBendDirection = 1
            End If
        Else
            ' No initial bend - undefined direction
            OriginalBendDirection = 0
        End If
    End Sub

    ' Overload for explicit direction setting (used in file loading)
    Public Sub New(ByVal pos As PointF, ByVal radius As Single, ByVal originalDirection As Integer)
        ' The explicit direction replaces whatever the radius sign implied, including 0.
        Me.New(pos, radius)
        Me.OriginalBendDirection = originalDirection
    End Sub

    ''' <summary>
    ''' Returns Position when there is no bend, or when connectionType is not one of the three
    ''' handled cases, such as None.
    ''' </summary>
    Public Function GetBendConnectionPosition(connectionType As BendConnectionType, drawingModel As DrawingModel) As PointF
        Dim points = GeometryUtils_Connections.GetBendConnectionPoints(drawingModel, Me)
        If Not points.HasBend Then Return Me.Position ' Fallback for vertices without bends

        Select Case connectionType
            Case BendConnectionType.TangentStart
                Return points.StartTangent
            Case BendConnectionType.MidHandle
                Return points.MidPoint
            Case BendConnectionType.TangentEnd
                Return points.EndTangent
        End Select
        Return Me.Position ' Fallback
    End Function

    ' Property to easily identify if this vertex is a bend connection
    Public ReadOnly Property IsBendConnection As Boolean
        Get
            ' A bend-connection vertex has a parent AND a type that is not the default "None".
            Return BendConnectionParent IsNot Nothing AndAlso BendConnectionType <> BendConnectionType.None
        End Get
    End Property

    Public Function FindParentShape() As PolylineShape
        ' Looks the main form up by the name held in resources. Returns Nothing when that form is
        ' not open or has no shapes.
        Dim form As Form1 = TryCast(Application.OpenForms(My.Resources.Form1), Form1)
        If form Is Nothing OrElse form.DrawingModel Is Nothing Then Return Nothing

        ' Use the robust FindShapesContaining method (defined in ShapeCaptureManager.vb)
        ' to handle copies, state replacements, and connection checks automatically.
        Dim targetVertex As Vertex = If(IsBendConnection, BendConnectionParent, Me)
        If targetVertex Is Nothing Then Return Nothing
        ' If several shapes contain the vertex, only the first is returned.
        Return form.DrawingModel.FindShapesContaining(targetVertex).FirstOrDefault()
    End Function

    ' This now tells the user what type of connection it is.
    Public Overrides Function ToString() As String
        If IsBendConnection Then
            Return String.Format(My.Resources.BendConnectionTypeDisplayText, BendConnectionTypeHelper.ToDisplayString(Me.BendConnectionType))
        Else
            Return My.Resources.VertexLayerItemText
        End If
    End Function
    ''' <summary>
    ''' Priority: the recorded original direction, then the sign of a radius outside ±0.01.
    ''' Otherwise 0. Example: direction 0 and radius -3 gives -1; radius 0.005 gives 0.
    ''' </summary>
    Public Function GetAuthoritativeBendDirection() As Integer
        If OriginalBendDirection <> 0 Then Return OriginalBendDirection
        If Math.Abs(BendRadius) > 0.01F Then
            Dim signVal = Math.Sign(BendRadius)
            Return If(signVal = 0, 1, signVal)
        End If
        Return 0
    End Function

#Region "Asymmetric Tangent Support for Auto-Handles"
    ' Per-side tangent distances for asymmetric tangent lines (used by auto-handle creation)
    ' When set and different from TangentDistance, the tangent line positions become asymmetric
    ' Values less than 0 indicate "use TangentDistance for this side" (backward compatibility)
    Private _tangentDistance1 As Single = -1.0F
    Private _tangentDistance2 As Single = -1.0F

    ''' <summary>
    ''' Gets or sets per-side tangent distance for tangent line 1 (entry side).
    ''' Values less than 0 indicate "use TangentDistance" (symmetric).
    ''' </summary>
    <Browsable(False)>
    Public Property TangentDistance1 As Single
        Get
            Return _tangentDistance1
        End Get
        Set(value As Single)
            If _tangentDistance1 <> value Then
                _tangentDistance1 = value
                LastUpdatedTimestamp = DateTime.Now
                ClearStoredBendGeometry()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Gets or sets per-side tangent distance for tangent line 2 (exit side).
    ''' Values less than 0 indicate "use TangentDistance" (symmetric).
    ''' </summary>
    <Browsable(False)>
    Public Property TangentDistance2 As Single
        Get
            Return _tangentDistance2
        End Get
        Set(value As Single)
            If _tangentDistance2 <> value Then
                _tangentDistance2 = value
                LastUpdatedTimestamp = DateTime.Now
                ClearStoredBendGeometry()
            End If
        End Set
    End Property

    ''' <summary>
    ''' Returns True if this vertex has asymmetric tangent distances (auto-handles).
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property HasAsymmetricTangents As Boolean
        Get
            ' Any value of 0 or more counts as set, even one equal to TangentDistance, so
            ' symmetric values can still report asymmetric.
            Return _tangentDistance1 >= 0.0F OrElse _tangentDistance2 >= 0.0F
        End Get
    End Property

    ''' <summary>
    ''' Gets the effective tangent distance for side 1 (falls back to TangentDistance).
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property EffectiveTangentDistance1 As Single
        Get
            ' Example: TangentDistance 5, TangentDistance1 -1 and TangentDistance2 3 give 5 for
            ' side 1 and 3 for side 2.
            Return If(_tangentDistance1 >= 0.0F, _tangentDistance1, _tangentDistance)
        End Get
    End Property

    ''' <summary>
    ''' Gets the effective tangent distance for side 2 (falls back to TangentDistance).
    ''' </summary>
    <Browsable(False)>
    Public ReadOnly Property EffectiveTangentDistance2 As Single
        Get
            Return If(_tangentDistance2 >= 0.0F, _tangentDistance2, _tangentDistance)
        End Get
    End Property

    ''' <summary>
    ''' Sets asymmetric tangent distances and invalidates geometry.
    ''' </summary>
    Public Sub SetAsymmetricTangentDistances(dist1 As Single, dist2 As Single)
        ' Written without an equality check, so this always clears stored bend geometry. A
        ' negative argument puts that side back on TangentDistance.
        _tangentDistance1 = dist1
        _tangentDistance2 = dist2
        LastUpdatedTimestamp = DateTime.Now
        ClearStoredBendGeometry()
    End Sub

    ''' <summary>
    ''' Clears asymmetric tangent distances (returns to symmetric TangentDistance).
    ''' </summary>
    Public Sub ClearAsymmetricTangentDistances()
        _tangentDistance1 = -1.0F
        _tangentDistance2 = -1.0F
        LastUpdatedTimestamp = DateTime.Now
        ClearStoredBendGeometry()
    End Sub
#End Region

#Region "Stored Axis Geometry for Move Consistency"
    ' Axis geometry for arc reconstruction from stored radius
    ' This enables consistent geometry during radius-based slider dragging
    Private _hasStoredAxisGeometry As Boolean = False
    Private _storedAxisPoint As PointF = PointF.Empty
    Private _storedLine1Direction As PointF = PointF.Empty
    Private _storedLine2Direction As PointF = PointF.Empty

    <Browsable(False)>
    Public ReadOnly Property HasStoredAxisGeometry As Boolean
        Get
            Return _hasStoredAxisGeometry
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property StoredAxisPoint As PointF
        Get
            Return _storedAxisPoint
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property StoredLine1Direction As PointF
        Get
            Return _storedLine1Direction
        End Get
    End Property

    <Browsable(False)>
    Public ReadOnly Property StoredLine2Direction As PointF
        Get
            Return _storedLine2Direction
        End Get
    End Property

    ''' <summary>
    ''' Stores axis geometry for arc reconstruction during radius changes.
    ''' Called when move snap is applied to preserve consistent geometry.
    ''' </summary>
    Public Sub SetAxisGeometry(axisPoint As PointF, line1Dir As PointF, line2Dir As PointF)
        ' Direction vectors are kept as passed and are not normalized. Stored bend geometry is not
        ' touched here.
        _storedAxisPoint = axisPoint
        _storedLine1Direction = line1Dir
        _storedLine2Direction = line2Dir
        _hasStoredAxisGeometry = True
        LastUpdatedTimestamp = DateTime.Now
    End Sub

    ''' <summary>
    ''' Clears stored axis geometry (forces recalculation from current lines).
    ''' </summary>
    Public Sub ClearStoredAxisGeometry()
        _storedAxisPoint = PointF.Empty
        _storedLine1Direction = PointF.Empty
        _storedLine2Direction = PointF.Empty
        _hasStoredAxisGeometry = False
        ' Do NOT update LastUpdatedTimestamp here, as this is a cache-clearing operation
        ' not necessarily a data-changing one.
    End Sub
#End Region

#Region "Stored Bend Geometry for Zoom Consistency"
    ' Stored bend geometry data to ensure consistent rendering, selection, and dragging across zoom levels
    Private _hasStoredBendGeometry As Boolean = False
    Private _storedBendCenter As PointF
    Private _storedBendTangent1 As PointF
    Private _storedBendTangent2 As PointF
    Private _storedBendStartAngle As Single
    Private _storedBendSweepAngle As Single

    ' Mark geometry as "trusted" when computed from a stable drag state
    Private _isGeometryTrusted As Boolean = False

    ''' <summary>
    ''' These raw accessors skip the timestamp and the flags. Setting HasStoredBendGeometry to True
    ''' exposes whatever values the fields still hold.
    ''' </summary>
    <Browsable(False)>
    Public Property HasStoredBendGeometry As Boolean
        Get
            Return _hasStoredBendGeometry
        End Get
        Set(value As Boolean)
            _hasStoredBendGeometry = value
        End Set
    End Property

    <Browsable(False)>
    Public Property StoredBendCenter As PointF
        Get
            Return _storedBendCenter
        End Get
        Set(value As PointF)
            _storedBendCenter = value
        End Set
    End Property

    <Browsable(False)>
    Public Property StoredBendTangent1 As PointF
        Get
            Return _storedBendTangent1
        End Get
        Set(value As PointF)
            _storedBendTangent1 = value
        End Set
    End Property

    <Browsable(False)>
    Public Property StoredBendTangent2 As PointF
        Get
            Return _storedBendTangent2
        End Get
        Set(value As PointF)
            _storedBendTangent2 = value
        End Set
    End Property

    <Browsable(False)>
    Public Property StoredBendStartAngle As Single
        Get
            Return _storedBendStartAngle
        End Get
        Set(value As Single)
            _storedBendStartAngle = value
        End Set
    End Property

    <Browsable(False)>
    Public Property StoredBendSweepAngle As Single
        Get
            Return _storedBendSweepAngle
        End Get
        Set(value As Single)
            _storedBendSweepAngle = value
        End Set
    End Property

    <Browsable(False)>
    Public Property IsGeometryTrusted As Boolean
        Get
            Return _isGeometryTrusted
        End Get
        Set(value As Boolean)
            _isGeometryTrusted = value
        End Set
    End Property

    ' Clear stored geometry when properties change or bend is disabled
    Public Sub ClearStoredBendGeometry()
        ' Only the flags are reset and the old values stay in the fields. Stored axis geometry is
        ' left in place, so parameter setters do not clear it.
        _hasStoredBendGeometry = False
        _isGeometryTrusted = False
    End Sub

    ' Force clear stored geometry (for merge operations where original geometry becomes invalid)
    Public Sub ForceClearStoredBendGeometry()
        ' Resets the same two flags as ClearStoredBendGeometry and leaves axis geometry in place.
        _hasStoredBendGeometry = False
        _isGeometryTrusted = False
    End Sub

    ' Store calculated geometry for consistent use across different contexts
    Public Sub StoreBendGeometry(center As PointF, t1 As PointF, t2 As PointF,
                               startAngle As Single, sweepAngle As Single, Optional isTrusted As Boolean = False)

        _storedBendCenter = center
        _storedBendTangent1 = t1
        _storedBendTangent2 = t2
        _storedBendStartAngle = startAngle
        _storedBendSweepAngle = sweepAngle
        _hasStoredBendGeometry = True
        ' isTrusted defaults to False, so any store that does not pass it downgrades earlier
        ' trusted geometry.
        _isGeometryTrusted = isTrusted
    End Sub

    ''' <summary>
    ''' Creates a snapshot of all stored geometry data for debouncing.
    ''' Used to re-apply determinate geometry after property sets invalidate it.
    ''' </summary>
    Public Function GetStoredGeometry() As Vertex.StoredGeometryData
        ' Return nothing if no stored bend geometry AND no stored axis geometry
        If Not _hasStoredBendGeometry AndAlso Not _hasStoredAxisGeometry Then
            ' Callers must handle Nothing; it is returned only when neither cache is flagged.
            Return Nothing
        End If
        Return New Vertex.StoredGeometryData With {
            .Center = _storedBendCenter,
            .Tangent1 = _storedBendTangent1,
            .Tangent2 = _storedBendTangent2,
            .StartAngle = _storedBendStartAngle,
            .SweepAngle = _storedBendSweepAngle,
            .IsTrusted = _isGeometryTrusted,
            .AxisPoint = _storedAxisPoint,
            .Line1Direction = _storedLine1Direction,
            .Line2Direction = _storedLine2Direction,
            .HasAxisGeometry = _hasStoredAxisGeometry
        }
    End Function

    ''' <summary>
    ''' Restores stored geometry data after a transform.
    ''' Updates both position and key geometric properties atomically.
    ''' </summary>
    Public Sub RestoreStoredGeometry(data As Vertex.StoredGeometryData)
        ' Nothing clears both caches, so restoring an empty snapshot leaves no stale geometry
        ' behind.
        If data Is Nothing Then
            ClearStoredBendGeometry()
            ClearStoredAxisGeometry()
            Return
        End If
        ' StoreBendGeometry sets the bend flag, whatever the snapshot held.
        StoreBendGeometry(data.Center, data.Tangent1, data.Tangent2, data.StartAngle, data.SweepAngle, data.IsTrusted)
        If data.HasAxisGeometry Then
            SetAxisGeometry(data.AxisPoint, data.Line1Direction, data.Line2Direction)
        Else
            ClearStoredAxisGeometry()
        End If
    End Sub
#End Region

#Region "Utility Transformations (Refactored for Consistency and Geometry)"

    ' This helper now processes the arc's defining points to ensure their consistent movement during zoom relative to the background.
    Public Sub Translate(dx As Single, dy As Single)
        ' --- 1. SAVE snapshot of determinate geometry ---
        ' We capture the fully calculated geometry *before* changing the position.
        Dim stored As Vertex.StoredGeometryData = Me.GetStoredGeometry()

        ' --- 2. APPLY primary transformation (position) ---
        _position = New PointF(_position.X + dx, _position.Y + dy)
        ' _position was written through the field, so the Position setter's cache clear did not
        ' run; only the timestamp changes here.
        Me.LastUpdatedTimestamp = DateTime.Now

        ' --- 3. RESTORE and TRANSFORM stored geometry ---
        ' If we have a snapshot, we restore it and apply the same translation to all stored points.
        ' This preserves the arc's shape, prevents distortion, and maintains correct proportions during zoom/transform operations.
        If stored IsNot Nothing Then
            ' Restore the "building blocks" of the arc (the determinate geometry) captured in step 1.
            Dim hadBendGeometry As Boolean = _hasStoredBendGeometry
            RestoreStoredGeometry(stored)
            If Not hadBendGeometry Then ClearStoredBendGeometry()
            ' Apply the same translation to all stored points to keep the arc's shape and proportions.
            TranslateStoredGeometry(dx, dy)
        End If
    End Sub

    ' This new helper transforms only the geometry points of the arc.
    Public Sub TranslateStoredGeometry(dx As Single, dy As Single)
        ' Translate key stored geometry for circular bends
        If _hasStoredBendGeometry Then
            ' Translation leaves the start and sweep angles unchanged.
            _storedBendCenter = New PointF(_storedBendCenter.X + dx, _storedBendCenter.Y + dy)
            _storedBendTangent1 = New PointF(_storedBendTangent1.X + dx, _storedBendTangent1.Y + dy)
            _storedBendTangent2 = New PointF(_storedBendTangent2.X + dx, _storedBendTangent2.Y + dy)
        End If

        ' This ensures asymmetric tangent control remains consistent during moves
        If _hasStoredAxisGeometry Then
            ' The stored line directions are vectors with no location, so only the axis point
            ' moves.
            _storedAxisPoint = New PointF(_storedAxisPoint.X + dx, _storedAxisPoint.Y + dy)
            ' Direction vectors don't need translation
        End If
    End Sub

    ' This helper now uses full transformation to handle the vertex position, stored points, and direction vectors correctly.
    Public Sub Rotate(pivot As PointF, angleRad As Double)
        ' --- 1. SAVE snapshot of determinate geometry ---
        Dim stored As Vertex.StoredGeometryData = Me.GetStoredGeometry()
        ' Computed once for the position; RotateStoredGeometry computes its own pair from the same
        ' angle.
        Dim cos As Double = Math.Cos(angleRad)
        Dim sin As Double = Math.Sin(angleRad)

        ' --- 2. APPLY primary transformation (position) ---
        _position = RotatePointAroundPivot(_position, pivot, cos, sin)
        Me.LastUpdatedTimestamp = DateTime.Now

        ' --- 3. RESTORE and TRANSFORM stored geometry ---
        If stored IsNot Nothing Then
            Dim hadBendGeometry As Boolean = _hasStoredBendGeometry
            RestoreStoredGeometry(stored)
            If Not hadBendGeometry Then ClearStoredBendGeometry()
            ' Apply the same rotation to all stored points to keep the arc's shape and proportions.
            RotateStoredGeometry(pivot, angleRad)
        End If
    End Sub

    ' This new helper rotates only the geometry points.
    Public Sub RotateStoredGeometry(pivot As PointF, angleRad As Double)
        Dim cos As Double = Math.Cos(angleRad)
        Dim sin As Double = Math.Sin(angleRad)

        ' Key stored points for circular bends (direct rotation)
        If _hasStoredBendGeometry Then
            _storedBendCenter = RotatePointAroundPivot(_storedBendCenter, pivot, cos, sin)
            _storedBendTangent1 = RotatePointAroundPivot(_storedBendTangent1, pivot, cos, sin)
            _storedBendTangent2 = RotatePointAroundPivot(_storedBendTangent2, pivot, cos, sin)

            ' Update start angle by the rotation angle (convert radians to degrees)
            Dim angleDegrees As Single = CSng(angleRad * 180.0 / Math.PI)
            ' Stored angles are in degrees while the argument is in radians. Example: angleRad =
            ' π/2 adds 90. The sum is not wrapped, so it can leave the 0 to 360 range. Sweep is
            ' unchanged by rotation.
            _storedBendStartAngle += angleDegrees
        End If

        ' The axis point rotates around the pivot; the direction vectors rotate about the origin.
        If _hasStoredAxisGeometry Then
            _storedAxisPoint = RotatePointAroundPivot(_storedAxisPoint, pivot, cos, sin)
            ' The two-argument overload rotates about the origin, so vector lengths are kept and
            ' the pivot offset is not added.
            _storedLine1Direction = RotatePointAroundPivot(_storedLine1Direction, cos, sin)
            _storedLine2Direction = RotatePointAroundPivot(_storedLine2Direction, cos, sin)
        End If
    End Sub

    ' This helper now uses full transformation for consistent zooming behavior.
    Public Sub Flip(center As PointF, isVertical As Boolean)
        ' --- 1. SAVE snapshot of determinate geometry ---
        Dim stored = Me.GetStoredGeometry()

        ' --- 2. APPLY primary transformation (position) ---
        _position = FlipPointAcrossCenter(_position, center, isVertical)
        Me.LastUpdatedTimestamp = DateTime.Now

        ' --- 3. RESTORE and CORRECTLY TRANSFORM stored geometry ---
        If stored IsNot Nothing Then
            Dim hadBendGeometry As Boolean = _hasStoredBendGeometry
            RestoreStoredGeometry(stored)
            If Not hadBendGeometry Then ClearStoredBendGeometry()
            FlipStoredGeometry(center, isVertical)
        End If
    End Sub

    ' This helper flips the stored geometry points.
    Public Sub FlipStoredGeometry(center As PointF, isVertical As Boolean)
        ' Key stored points for circular bends (direct reflection)
        If _hasStoredBendGeometry Then
            ' All three stored points are reflected across the same line as the position, so the
            ' arc keeps its place relative to the vertex.
            _storedBendCenter = FlipPointAcrossCenter(_storedBendCenter, center, isVertical)
            _storedBendTangent1 = FlipPointAcrossCenter(_storedBendTangent1, center, isVertical)
            _storedBendTangent2 = FlipPointAcrossCenter(_storedBendTangent2, center, isVertical)

            ' Reflect start and sweep angles - much simpler than recalculation
            If isVertical Then
                ' Vertical reflection: angles become mirrored
                _storedBendStartAngle = -_storedBendStartAngle
                ' Mirroring across a horizontal line negates both angles. Example: start 30 with
                ' sweep 60 becomes start -30 with sweep -60.
                _storedBendSweepAngle = -_storedBendSweepAngle
            Else
                ' Horizontal reflection: angles become supplementary and reversed
                _storedBendStartAngle = 180.0F - _storedBendStartAngle
                ' Mirroring across a vertical line maps θ to 180 - θ and reverses the sweep.
                ' Example: the arc from 30 to 90 (start 30, sweep 60) becomes start 150 with sweep
                ' -60, which ends at 90.
                _storedBendSweepAngle = -_storedBendSweepAngle
            End If
        End If

        ' Uses the FlipPointAcrossCenter helper method for reflection.
        If _hasStoredAxisGeometry Then
            _storedAxisPoint = FlipPointAcrossCenter(_storedAxisPoint, center, isVertical)

            ' When flipping, the direction vectors are also reflected.
            If isVertical Then
                ' Vertical reflection flips the Y component
                _storedLine1Direction = New PointF(_storedLine1Direction.X, -_storedLine1Direction.Y)
                _storedLine2Direction = New PointF(_storedLine2Direction.X, -_storedLine2Direction.Y)
            Else
                ' Horizontal reflection flips the X component
                _storedLine1Direction = New PointF(-_storedLine1Direction.X, _storedLine1Direction.Y)
                _storedLine2Direction = New PointF(-_storedLine2Direction.X, _storedLine2Direction.Y)
            End If
        End If
    End Sub

    ' This helper method ensures that Scale() doesn't break the link between the vertex position and the arc shape.
    Public Sub Scale(center As PointF, scaleFactor As Single)
        ' This version *always* scales the radius and tangent distance values.
        ' This maintains the relative proportions of the shape's parameters during scaling operations.

        ' This scales the main radius value, regardless of its sign.

        ' 1. Scale the primary position of the vertex.
        Dim dx = _position.X - center.X
        Dim dy = _position.Y - center.Y
        ' Example: center (0,0), position (10,4), factor 2 gives (20,8). The fields are written
        ' directly, so no setter clears stored geometry.
        _position = New PointF(center.X + dx * scaleFactor, center.Y + dy * scaleFactor)

        ' 2. Scale the core geometric parameters.
        _bendRadius *= scaleFactor
        _tangentDistance *= scaleFactor

        ' 3. Scale per-side tangent distances if set.
        If _tangentDistance1 >= 0.0F Then _tangentDistance1 *= scaleFactor
        If _tangentDistance2 >= 0.0F Then _tangentDistance2 *= scaleFactor

        ' 4. Invalidate caches by updating the timestamp.
        LastUpdatedTimestamp = DateTime.Now

        ' 5. Scale the stored determinate geometry to move the arc with the vertex.
        ' This is critical for the bend to scale correctly with the shape proportions.
        If _hasStoredBendGeometry Then
            ' Only points are scaled. A uniform scale by a positive factor keeps the start and
            ' sweep angles valid.
            ScaleStoredGeometry(center, scaleFactor)
        End If

        ' 6. Also scale the stored axis geometry if it exists.
        If _hasStoredAxisGeometry Then
            Dim axisDx = _storedAxisPoint.X - center.X
            Dim axisDy = _storedAxisPoint.Y - center.Y
            ' Line directions are left unscaled; only the axis point moves with the shape.
            _storedAxisPoint = New PointF(center.X + axisDx * scaleFactor, center.Y + axisDy * scaleFactor)
        End If
    End Sub

    ' Helper to scale the determinate geometry points of a bend.
    Private Sub ScaleStoredGeometry(center As PointF, scaleFactor As Single)
        ' Scale the stored bend geometry points to keep the arc's relative shape and size.
        ' Updating stored points maintains geometric consistency for arc rendering.
        ' This ensures the arc moves with the shape and maintains its relative proportions during scaling.

        Dim centerDx = _storedBendCenter.X - center.X
        Dim centerDy = _storedBendCenter.Y - center.Y
        ' Each point keeps its direction from the scale center, and its distance is multiplied by
        ' scaleFactor.
        _storedBendCenter = New PointF(center.X + centerDx * scaleFactor, center.Y + centerDy * scaleFactor)

        Dim t1Dx = _storedBendTangent1.X - center.X
        Dim t1Dy = _storedBendTangent1.Y - center.Y
        _storedBendTangent1 = New PointF(center.X + t1Dx * scaleFactor, center.Y + t1Dy * scaleFactor)

        Dim t2Dx = _storedBendTangent2.X - center.X
        Dim t2Dy = _storedBendTangent2.Y - center.Y
        _storedBendTangent2 = New PointF(center.X + t2Dx * scaleFactor, center.Y + t2Dy * scaleFactor)
    End Sub

    ' A private helper function to perform the matrix multiplication for rotation.
    Private Function RotatePointAroundPivot(p As PointF, pivot As PointF, cos As Double, sin As Double) As PointF
        Dim dx As Double = p.X - pivot.X
        Dim dy As Double = p.Y - pivot.Y
        ' Standard 2D rotation of the offset from the pivot, computed in Double and rounded back
        ' to Single.
        Return New PointF(CSng(pivot.X + dx * cos - dy * sin),
                          CSng(pivot.Y + dx * sin + dy * cos))
    End Function

    ' A private helper function to perform the matrix multiplication for rotation.
    ' This Is a simple transformation used for vectors that don't need pivoting (like UI direction vectors).
    Private Function RotatePointAroundPivot(p As PointF, cos As Double, sin As Double) As PointF
        Dim dx As Double = p.X
        Dim dy As Double = p.Y
        Return New PointF(CSng(dx * cos - dy * sin),
                          CSng(dx * sin + dy * cos))
    End Function

    ' Helper function to handle the reflection logic for both point flipping and stored line direction flipping.
    Private Function FlipPointAcrossCenter(p As PointF, center As PointF, isVertical As Boolean) As PointF
        If isVertical Then
            ' isVertical mirrors Y about center.Y. Example: center.Y 10 and p.Y 4 give 16.
            ' Otherwise X is mirrored about center.X.
            Return New PointF(p.X, 2.0F * center.Y - p.Y)
        Else
            Return New PointF(2.0F * center.X - p.X, p.Y)
        End If
    End Function

#End Region

End Class
