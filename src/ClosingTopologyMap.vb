' Keeps one shared topology table for the closed-mode preview, with the active vertices in order
' followed by two computed entries, P4 and P5, that close the loop back to the first vertex.
' BuildFromClosingPreview clears the table and fills the ordered list and the id dictionary
' together. CalculateAllBendGeometry then walks the chain and computes each corner's arc with
' GeometryUtils_Bends.CalculateBend. Each bend's second tangent becomes the next bend's incoming
' point, and P4 is moved onto the last vertex's outgoing tangent. ApplyGeometryToVertices and
' GetP5Geometry return results only after that pass has run on the current build, because every
' rebuild resets the geometry flag. All state lives at module level, so every caller shares the
' same map.
Option Explicit On
Option Infer On
Option Strict On
''' <summary>
''' 封闭拓扑图模块 - 支持灵活顶点数
'''
''' === 用途 ===
''' 专门用于处理闭合模式下的封闭预览
''' 整合所有圆弧的几何计算
'''
''' === 数据结构 ===
'''   顶点0 -> 顶点1 -> ... -> 最后顶点 -> P4(直线起点) -> P5(封闭弧) -> 封闭弧终点
''' </summary>
Public Module ClosingTopologyMap
    ' ============================================================================
    '                           内部数据结构
    ' ============================================================================
    ''' <summary>
    ''' 拓扑表项 - 存储一个点的完整信息
    ''' </summary>
    Public Class TopologyEntry
        ''' <summary>点ID (string)</summary>
        Public Property PointId As String = ""
        ''' <summary>点坐标</summary>
        Public Property Position As PointF
        ''' <summary>到下一个点的连接类型</summary>
        Public Property ConnectionToNext As ConnectionType
        ''' <summary>下一个点的ID</summary>
        Public Property NextPointId As String = ""
        ''' <summary>点角色</summary>
        Public Property Role As PointRole
        ''' <summary>Bend半径（仅当ConnectionToNext=Bend时有效）</summary>
        Public Property BendRadius As Single
        ''' <summary>来源顶点对象（用于Bend计算）</summary>
        Public Property SourceVertex As Vertex
        ''' <summary>是否为预计算的点（P4、P5）</summary>
        Public Property IsCalculated As Boolean

        ''' <summary>Bend圆心</summary>
        Public Property BendCenter As PointF
        ''' <summary>Bend切点1（接近前一点一侧）</summary>
        Public Property BendTangent1 As PointF
        ''' <summary>Bend切点2（接近下一点一侧）</summary>
        Public Property BendTangent2 As PointF
        ''' <summary>起始角度（度数）</summary>
        Public Property BendStartAngle As Single
        ''' <summary>扫过角度（度数）</summary>
        Public Property BendSweepAngle As Single
        ''' <summary>是否已计算Bend几何</summary>
        Public Property HasBendGeometry As Boolean

        ''' <summary>进入Bend的方向点</summary>
        Public Property IncomingPoint As PointF
        ''' <summary>离开Bend的方向点</summary>
        Public Property OutgoingPoint As PointF

        ''' <summary>
        ''' Leaves every field at its default: empty ids, ConnectionType.None, PointRole.None, zero
        ''' radius, no source vertex and no bend geometry.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Sets only the identity and link fields; the bend fields stay at their defaults, and
        ''' HasBendGeometry stays False until CalculateAllBendGeometry fills them.
        ''' </summary>
        Public Sub New(id As String, pos As PointF, conn As ConnectionType, nextId As String,
                       role As PointRole, radius As Single, vertex As Vertex, calculated As Boolean)
            PointId = id
            Position = pos
            ConnectionToNext = conn
            NextPointId = nextId
            ' Me. is required because VB names are case-insensitive, so the parameter role hides
            ' the property Role inside this constructor.
            Me.Role = role
            BendRadius = radius
            SourceVertex = vertex
            IsCalculated = calculated
        End Sub
    End Class

    ''' <summary>
    ''' 连接类型枚举
    ''' </summary>
    Public Enum ConnectionType
        ''' <summary>
        ''' BuildFromClosingPreview never assigns None: vertices get Line or Bend, P4 gets Line and
        ''' P5 gets ClosingArc.
        ''' </summary>
        None        ' 无连接（预览中）
        Line        ' 直线（Bend=0）
        Bend        ' Bend圆弧
        ClosingArc  ' 封闭圆弧
    End Enum

    ''' <summary>
    ''' 点角色枚举
    ''' </summary>
    Public Enum PointRole
        ''' <summary>
        ''' Vertices between the second and the last one keep None, so GetRoleDescription reports
        ''' them as "Unknown".
        ''' </summary>
        None                ' 普通点
        P1_TargetVertex     ' 第1个顶点
        P2_SecondVertex     ' 第2个顶点
        P3_LastClicked      ' 最后一个顶点
        P4_LineStart        ' 封闭直线起点
        P5_SnapPoint        ' 吸附点（封闭弧起点）
    End Enum

    ''' <summary>
    ''' 封闭前预览数据结构（来自BuildClosingPreview）
    ''' </summary>
    Public Structure ClosingPreviewData
        Public P1_TargetPosition As PointF
        Public P2_SecondPosition As PointF
        Public P3_LastClickedPosition As PointF
        Public P4_LineStartPosition As PointF
        Public P5_SnapPosition As PointF
        ''' <summary>
        ''' Copied into the module's ArcCenter property by the build; the bend calculation does not
        ''' use it.
        ''' </summary>
        Public ArcCenter As PointF
        Public ClosingRadius As Single
        Public TargetVertex As Vertex
        Public SecondVertex As Vertex
        Public LastVertex As Vertex
    End Structure

    ''' <summary>
    ''' P5几何数据结构
    ''' </summary>
    Public Structure P5GeometryData
        ''' <summary>
        ''' Filled from the P5 entry's bend fields. IsValid is True on every value GetP5Geometry
        ''' returns, and a missing result is signalled by Nothing instead.
        ''' </summary>
        Public Center As PointF
        Public Tangent1 As PointF
        Public Tangent2 As PointF
        Public StartAngle As Single
        Public SweepAngle As Single
        Public Radius As Single
        Public IsValid As Boolean
    End Structure

    ' ============================================================================
    '                           内部数据存储
    ' ============================================================================

    ' Entry ids: active vertices use their index ("0".."n-1"), so the closing arc ends at vertex
    ' "0" (P1) and the vertex after it is "1" (P2); P4 and P5 get ids of their own.
    Private Const PointId_P1 As String = "P1"
    Private Const PointId_P2 As String = "P2"
    ''' <summary>
    ''' P1, P2 and P3 are never used as dictionary keys; they serve only as labels in
    ''' GetRoleDescription.
    ''' </summary>
    Private Const PointId_P3 As String = "P3"
    Private Const PointId_P4LineStart As String = "P4"
    Private Const PointId_P5ArcStart As String = "P5"
    Private Const PointId_P5ArcEnd As String = "0"
    Private Const PointId_P2SecondVertex As String = "1"

    ''' <summary>
    ''' The list holds chain order (vertices 0..n-1, then P4, then P5), so index Count-2 is P4 and
    ''' Count-1 is P5. The dictionary maps ids to the same objects, and both must change together.
    ''' </summary>
    Private ReadOnly _entries As New List(Of TopologyEntry)
    Private ReadOnly _entryByPointId As New Dictionary(Of String, TopologyEntry)

    ''' <summary>
    ''' Set only by a successful build. _hasCalculatedGeometry is set only by
    ''' CalculateAllBendGeometry, and both flags are reset by Clear.
    ''' </summary>
    Private _isValid As Boolean = False
    Private _closingRadius As Single = 0F
    Private _arcCenter As PointF = PointF.Empty
    Private _hasCalculatedGeometry As Boolean = False

    ' ============================================================================
    '                           只读属性
    ' ============================================================================

    Public ReadOnly Property IsValid As Boolean
        Get
            ' After a successful build the list holds at least four entries (two vertices, P4 and
            ' P5).
            Return _isValid AndAlso _entries.Count > 0
        End Get
    End Property

    Public ReadOnly Property HasCalculatedGeometry As Boolean
        Get
            Return _hasCalculatedGeometry
        End Get
    End Property

    Public ReadOnly Property Entries As IReadOnlyList(Of TopologyEntry)
        Get
            ' The wrapper reflects the live list, so later rebuilds show through it. The entries
            ' themselves are mutable objects that callers can still change.
            Return _entries.AsReadOnly()
        End Get
    End Property

    Public ReadOnly Property PointCount As Integer
        Get
            Return _entries.Count
        End Get
    End Property

    Public ReadOnly Property ClosingRadius As Single
        Get
            Return _closingRadius
        End Get
    End Property

    Public ReadOnly Property ArcCenter As PointF
        Get
            Return _arcCenter
        End Get
    End Property

    ' ============================================================================
    '                    清空拓扑图
    ' ============================================================================

    Public Sub Clear()
        ' BuildFromClosingPreview calls this first, so a build that is rejected leaves the map
        ' empty with both flags False.
        _entries.Clear()
        _entryByPointId.Clear()
        _isValid = False
        _hasCalculatedGeometry = False
        _closingRadius = 0F
        _arcCenter = PointF.Empty
    End Sub

    ' ============================================================================
    '                    封闭预览更新拓扑图（核心方法）
    ' ============================================================================

    ''' <summary>
    ''' 根据封闭预览数据和原始顶点列表构建拓扑图
    '''
    ''' === 核心逻辑 ===
    ''' 1. 每个顶点按顺序加入拓扑表，半径取自原顶点
    ''' 2. 第1个顶点为P1，第2个顶点为P2，最后一个顶点为P3
    ''' 3. 最后一个顶点连接到P4（直线起点）
    ''' 4. P4以直线连接到P5
    ''' 5. P5以固定半径的封闭弧连接到封闭弧终点
    ''' </summary>
    ''' <param name="activeVertices">当前顶点列表</param>
    ''' <param name="previewData">封闭预览数据（来自BuildClosingPreview）</param>
    ''' <param name="closingRadius">封闭圆弧半径</param>
    Public Sub BuildFromClosingPreview(activeVertices As IReadOnlyList(Of Vertex),
                                        previewData As ClosingPreviewData,
                                        closingRadius As Single)
        Clear()
        ' With a null list or fewer than two vertices the map stays cleared, and every later
        ' method returns early or returns its empty result.
        If activeVertices Is Nothing OrElse activeVertices.Count < 2 Then Exit Sub

        _closingRadius = closingRadius
        _arcCenter = previewData.ArcCenter

        ' 直接使用传入的activeVertices，不需要修改
        For i = 0 To activeVertices.Count - 1
            Dim vtx = activeVertices(i)
            ' The id is the index as a decimal string ("0", "1", ...), which is what lets the
            ' constants "0" and "1" find the first and second vertices.
            Dim id = $"{i}"

            Dim nextId As String
            Dim conn As ConnectionType
            Dim role = PointRole.None

            ' The ElseIf order matters: with exactly two vertices, index 1 becomes P2 and no entry
            ' gets the P3 role. With three vertices the roles are P1, P2 and P3.
            If i = 0 Then
                ' P1: 第1个顶点
                role = PointRole.P1_TargetVertex
            ElseIf i = 1 Then
                ' P2: 第2个顶点
                role = PointRole.P2_SecondVertex
            ElseIf i = activeVertices.Count - 1 Then
                ' 最后一个顶点（根据实际的activeVertices.Count动态判断）
                role = PointRole.P3_LastClicked
            End If

            ' Both branches choose the connection by the same rule and differ only in nextId,
            ' where the last vertex links to "P4". The rule uses |radius| > 0.01, so radius 0.005
            ' counts as Line while -2 counts as Bend.
            If i < activeVertices.Count - 1 Then
                ' 连接到下一个顶点
                nextId = $"{i + 1}"
                conn = If(Math.Abs(vtx.BendRadius) > 0.01F, ConnectionType.Bend, ConnectionType.Line)
            Else
                ' 最后一个顶点连接到P4
                nextId = PointId_P4LineStart
                conn = If(Math.Abs(vtx.BendRadius) > 0.01F, ConnectionType.Bend, ConnectionType.Line)
            End If

            ' IsCalculated False marks the entries backed by real vertices;
            ' ApplyGeometryToVertices writes back only to these.
            Dim entry As New TopologyEntry(id, vtx.Position, conn, nextId, role, vtx.BendRadius, vtx, False)
            _entries.Add(entry)
            _entryByPointId(id) = entry
        Next

        ' P4: 直线起点
        Dim p4Entry As New TopologyEntry(PointId_P4LineStart, previewData.P4_LineStartPosition,
                                         ConnectionType.Line, PointId_P5ArcStart, PointRole.P4_LineStart, 0F, Nothing, True)
        ' P4 has radius 0 and no source vertex, so it never gets bend geometry. Its position may
        ' later be replaced by the last vertex's outgoing tangent.
        _entries.Add(p4Entry)
        _entryByPointId(PointId_P4LineStart) = p4Entry

        ' P5: 吸附点（封闭弧起点）
        Dim p5Entry As New TopologyEntry(PointId_P5ArcStart, previewData.P5_SnapPosition,
                                         ConnectionType.ClosingArc, PointId_P5ArcEnd, PointRole.P5_SnapPoint, closingRadius, Nothing, True)
        ' P5 carries the closing radius as its BendRadius and links to "0", closing the chain onto
        ' the first vertex.
        _entries.Add(p5Entry)
        _entryByPointId(PointId_P5ArcStart) = p5Entry

        _isValid = True
        ' Any geometry from an earlier build is invalidated here, so the geometry accessors return
        ' nothing until the bends are recalculated.
        _hasCalculatedGeometry = False
    End Sub

    ' ============================================================================
    '                    计算所有Bend几何
    ' ============================================================================

    ''' <summary>
    ''' 计算所有连接的Bend几何数据
    '''
    ''' 步骤：
    '''   - 封闭弧终点处的Bend（前一点为P5）
    '''   - 中间顶点的Bend，依次以上一个Bend的切点2作为前一点
    '''   - 最后一个顶点处的Bend（后一点为P5），并以其切点2更新P4位置
    '''   - P5处的Bend（用于绘制吸附的弧）
    ''' </summary>
    Public Sub CalculateAllBendGeometry()
        ' Must run after a successful BuildFromClosingPreview; otherwise it returns without
        ' setting _hasCalculatedGeometry.
        If Not _isValid OrElse _entries.Count < 3 Then Exit Sub

        ' 获取拓扑表中已有的点
        Dim endEntry = _entryByPointId(PointId_P5ArcEnd)             ' 封闭弧终点
        Dim P5Entry = _entryByPointId(PointId_P5ArcStart)
        Dim afterEndEntry = _entryByPointId(PointId_P2SecondVertex)  ' 封闭弧终点之后的点

        ' 步骤1：处理封闭弧终点处的Bend
        If endEntry.SourceVertex IsNot Nothing AndAlso Math.Abs(endEntry.BendRadius) > 0.01F Then
            ' The first vertex's corner is measured from P5, where the closing arc arrives, toward
            ' the second vertex.
            Dim geomEnd = GeometryUtils_Bends.CalculateBend(P5Entry.Position, endEntry.Position, afterEndEntry.Position,
                                                            endEntry.BendRadius, endEntry.SourceVertex.TangentDistance, endEntry.SourceVertex.BulgeFactor)

            If geomEnd.IsValid Then
                endEntry.BendCenter = geomEnd.ArcCenter
                endEntry.BendTangent1 = geomEnd.TangentPoint1
                endEntry.BendTangent2 = geomEnd.TangentPoint2
                endEntry.BendStartAngle = geomEnd.StartAngle
                endEntry.BendSweepAngle = geomEnd.SweepAngle
                endEntry.HasBendGeometry = True
                endEntry.IncomingPoint = P5Entry.Position
                endEntry.OutgoingPoint = afterEndEntry.Position
            End If
        End If

        ' 步骤2：依次处理中间顶点的Bend
        ' 前一点：封闭弧终点Bend的切点2（如无Bend则为其位置）
        Dim currentPreviousPoint As PointF = If(endEntry.HasBendGeometry, endEntry.BendTangent2, endEntry.Position)
        ' With n vertices Count is n+2, so p4Index is n and the loop covers vertices 1..n-1,
        ' including the last one. For example, n=4 gives Count 6, p4Index 4 and i=1..3.
        Dim p4Index As Integer = _entries.Count - 2
        For i = 1 To p4Index - 1  ' 从第2个顶点到最后一个顶点
            Dim entryId = $"{i}"
            Dim entry = _entryByPointId(entryId)

            If entry.SourceVertex Is Nothing Then Continue For

            ' A straight corner passes its own position on as the incoming point of the next bend.
            If Math.Abs(entry.BendRadius) <= 0.01F Then
                ' 没有bend时
                currentPreviousPoint = entry.Position
                Continue For
            End If

            Dim nextPoint As PointF
            ' Only the last vertex (i = n-1) aims at P4. For n=4, i=1 and 2 use vertex i+1 and i=3
            ' uses P4. Step 3 recomputes that last bend toward P5, so this result survives only
            ' when the step-3 calculation is invalid.
            If i < p4Index - 1 Then
                ' nextPoint使用下一个顶点的位置
                nextPoint = _entryByPointId($"{i + 1}").Position
            Else
                ' 最后一个顶点：nextPoint使用P4的位置
                nextPoint = _entryByPointId(PointId_P4LineStart).Position
            End If

            ' 计算几何：需要前一点(currentPreviousPoint), 当前点(entry.Position), 下一点
            Dim geom = GeometryUtils_Bends.CalculateBend(currentPreviousPoint, entry.Position, nextPoint,
                                                         entry.BendRadius, entry.SourceVertex.TangentDistance, entry.SourceVertex.BulgeFactor)

            If geom.IsValid Then
                entry.BendCenter = geom.ArcCenter
                entry.BendTangent1 = geom.TangentPoint1
                entry.BendTangent2 = geom.TangentPoint2
                entry.BendStartAngle = geom.StartAngle
                entry.BendSweepAngle = geom.SweepAngle
                entry.HasBendGeometry = True
                entry.IncomingPoint = currentPreviousPoint
                entry.OutgoingPoint = nextPoint

                ' 更新currentPreviousPoint为当前Bend的Tangent2，供下个顶点使用
                currentPreviousPoint = geom.TangentPoint2
            Else
                ' 如果计算失败，使用原位置作为前一点
                currentPreviousPoint = entry.Position
            End If
        Next

        ' 步骤3：处理最后一个顶点处的Bend（后一点为P5）
        Dim p3Index As Integer = p4Index - 1  ' 最后一个顶点在拓扑表中的位置
        Dim P3Entry = _entryByPointId($"{p3Index}")

        If P3Entry.SourceVertex IsNot Nothing AndAlso Math.Abs(P3Entry.BendRadius) > 0.01F Then
            Dim prevPoint As PointF
            ' p4Index > 2 means at least three vertices, so the previous corner is vertex n-2
            ' (vertex "2" when n=4). With two vertices the previous corner is the first vertex.
            If p4Index > 2 Then
                ' 前一点：前一个顶点Bend的切点2（如无Bend则为其位置）
                Dim prevEntry = _entryByPointId($"{p4Index - 2}")
                prevPoint = If(prevEntry.HasBendGeometry, prevEntry.BendTangent2, prevEntry.Position)
            Else
                prevPoint = If(endEntry.HasBendGeometry, endEntry.BendTangent2, endEntry.Position)
            End If
            ' The last corner is aimed at P5, not at P4, because P4 is about to be moved onto this
            ' bend's outgoing tangent.
            Dim nextPoint As PointF = P5Entry.Position

            Dim geomP3 = GeometryUtils_Bends.CalculateBend(prevPoint, P3Entry.Position, nextPoint,
                                                           P3Entry.BendRadius, P3Entry.SourceVertex.TangentDistance, P3Entry.SourceVertex.BulgeFactor)

            If geomP3.IsValid Then
                P3Entry.BendCenter = geomP3.ArcCenter
                P3Entry.BendTangent1 = geomP3.TangentPoint1
                P3Entry.BendTangent2 = geomP3.TangentPoint2
                P3Entry.BendStartAngle = geomP3.StartAngle
                P3Entry.BendSweepAngle = geomP3.SweepAngle
                P3Entry.HasBendGeometry = True
                P3Entry.IncomingPoint = prevPoint
                P3Entry.OutgoingPoint = nextPoint

                ' 更新P4的Position = 最后一个顶点Bend的切点2
                _entryByPointId(PointId_P4LineStart).Position = geomP3.TangentPoint2
            End If
        End If

        ' 步骤4：处理P5处的Bend（用于绘制吸附的弧）
        Dim lastPoint As PointF = If(P3Entry.HasBendGeometry, P3Entry.BendTangent2, _entryByPointId(PointId_P4LineStart).Position)
        ' The P5 bend turns toward where the first vertex's arc begins (its first tangent), or
        ' toward the vertex itself if it has no bend.
        Dim controlLine As PointF = If(endEntry.HasBendGeometry, endEntry.BendTangent1, endEntry.Position)
        Dim p5Radius As Single = P5Entry.BendRadius

        ' 如果radius未设置，使用封闭弧终点的半径
        If Math.Abs(p5Radius) < 0.01F Then
            p5Radius = endEntry.BendRadius
        End If

        If Math.Abs(p5Radius) > 0.01F Then
            ' 不对应顶点，TangentDistance和BulgeFactor按默认值
            Dim geom = GeometryUtils_Bends.CalculateBend(lastPoint, P5Entry.Position, controlLine,
                                                        p5Radius, 0F, 0F)

            If geom.IsValid Then
                ' 将计算结果全部存入TopologyEntry
                P5Entry.BendCenter = geom.ArcCenter
                P5Entry.BendTangent1 = geom.TangentPoint1
                P5Entry.BendTangent2 = geom.TangentPoint2
                P5Entry.BendStartAngle = geom.StartAngle
                P5Entry.BendSweepAngle = geom.SweepAngle
                P5Entry.HasBendGeometry = True
                P5Entry.IncomingPoint = lastPoint
                P5Entry.OutgoingPoint = controlLine
                ' Bend的半径需要赋值（用于绘制弧）
                P5Entry.BendRadius = p5Radius
            End If
        End If

        ' Set even when some or all bends were invalid; the flag only records that this pass ran
        ' on the current build.
        _hasCalculatedGeometry = True
    End Sub

    ' ============================================================================
    '                    调试/可视化辅助方法
    ' ============================================================================

    Public Function ToDebugString() As String
        ' Checks the raw flag instead of IsValid; after a successful build the two agree.
        If Not _isValid Then Return "ClosingTopologyMap: Invalid"

        Dim sb As New System.Text.StringBuilder()
        sb.AppendLine("╠══════════════════════════════════════════════════════════════╣")
        sb.AppendLine("║              ClosingTopologyMap v2.1 Debug                   ║")
        sb.AppendLine("╠══════════════════════════════════════════════════════════════╣")
        sb.AppendLine($"║  Points: {_entries.Count}    ClosingRadius: {_closingRadius:F2}               ║")
        sb.AppendLine($"║  GeometryCalculated: {_hasCalculatedGeometry}                                  ║")
        sb.AppendLine("║  # │ ID │   Position    │   Connection   │ Role │ Radius   ║")

        For Each entry In _entries
            ' ✓ marks the computed P4 and P5 entries, and ○ marks vertex-backed entries.
            Dim calcMark As String = If(entry.IsCalculated, "✓", "○")
            Dim roleStr As String = GetRoleDescription(entry.Role).PadRight(4)
            Dim connStr As String = GetConnectionDescription(entry).PadRight(18)
            sb.AppendLine($"║ {calcMark}  │ {entry.PointId,2} │ ({entry.Position.X,6:F1},{entry.Position.Y,6:F1}) │ {entry.NextPointId,4} │ {connStr} │ {roleStr} ║")

            If entry.HasBendGeometry Then
                sb.AppendLine($"║      │    │ Center:({entry.BendCenter.X,5:F1},{entry.BendCenter.Y,5:F1})                         ║")
                sb.AppendLine($"║      │    │ Tan1:({entry.BendTangent1.X,5:F1},{entry.BendTangent1.Y,5:F1}) Tan2:({entry.BendTangent2.X,5:F1},{entry.BendTangent2.Y,5:F1}) ║")
                sb.AppendLine($"║      │    │ StartAngle:{entry.BendStartAngle,6:F1}° SweepAngle:{entry.BendSweepAngle,6:F1}°          ║")
                sb.AppendLine($"║      │    │ In:({entry.IncomingPoint.X,5:F1},{entry.IncomingPoint.Y,5:F1}) Out:({entry.OutgoingPoint.X,5:F1},{entry.OutgoingPoint.Y,5:F1})      ║")
            End If
        Next

        sb.AppendLine("╠══════════════════════════════════════════════════════════════╣")
        Return sb.ToString()
    End Function


    Public Function GetGeometrySummary(pointId As String) As String
        ' Reports problems as text instead of throwing. It does not require the geometry pass,
        ' only the entry's own HasBendGeometry.
        If Not _entryByPointId.ContainsKey(pointId) Then Return "Point not found"

        Dim entry = _entryByPointId(pointId)
        If Not entry.HasBendGeometry Then Return "No Bend geometry"

        Return $"Center:({entry.BendCenter.X:F2},{entry.BendCenter.Y:F2})" & " " &
               $"Tan1:({entry.BendTangent1.X:F2},{entry.BendTangent1.Y:F2})" & " " &
               $"Tan2:({entry.BendTangent2.X:F2},{entry.BendTangent2.Y:F2})" & " " &
               $"Start:{entry.BendStartAngle:F1}° Sweep:{entry.BendSweepAngle:F1}°"
    End Function

    Public Function ApplyGeometryToVertices() As Boolean
        ' Requires both a build and a geometry pass on it, since the bend fields are filled only
        ' by CalculateAllBendGeometry.
        If Not _isValid OrElse Not _hasCalculatedGeometry Then Return False

        Dim appliedCount As Integer = 0
        For Each et In _entries
            ' IsCalculated excludes P4 and P5, so only real vertices with a valid bend receive
            ' geometry.
            If Not et.IsCalculated AndAlso et.SourceVertex IsNot Nothing AndAlso et.HasBendGeometry Then
                et.SourceVertex.StoreBendGeometry(et.BendCenter, et.BendTangent1, et.BendTangent2,
                                                  et.BendStartAngle, et.BendSweepAngle, True)
                appliedCount += 1
            End If
        Next

        ' Also returns False when every corner is straight or every bend calculation was invalid,
        ' even though nothing was rejected.
        Return appliedCount > 0
    End Function

    ''' <summary>
    ''' 获取P5几何数据（用于绘制吸附）
    ''' </summary>
    Public Function GetP5Geometry() As P5GeometryData?
        ' Nothing covers three cases: no valid build, no geometry pass, or no P5 bend (for
        ' example, both usable radii are 0.01 or less).
        If Not _isValid OrElse Not _hasCalculatedGeometry Then Return Nothing

        If Not _entryByPointId.ContainsKey(PointId_P5ArcStart) Then Return Nothing

        Dim p5Entry = _entryByPointId(PointId_P5ArcStart)

        If Not p5Entry.HasBendGeometry Then Return Nothing

        Return New P5GeometryData With {
            .Center = p5Entry.BendCenter,
            .Tangent1 = p5Entry.BendTangent1,
            .Tangent2 = p5Entry.BendTangent2,
            .StartAngle = p5Entry.BendStartAngle,
            .SweepAngle = p5Entry.BendSweepAngle,
            .Radius = p5Entry.BendRadius,
            .IsValid = True
        }
    End Function
    ' ============================================================================
    '                           查询方法
    ' ============================================================================

    Public Function GetEntry(pointId As String) As TopologyEntry
        ' Returns Nothing instead of throwing for unknown ids. Valid ids are "0".."n-1" for
        ' vertices, plus "P4" and "P5".
        Return If(_entryByPointId.ContainsKey(pointId), _entryByPointId(pointId), Nothing)
    End Function

    Public Function GetEntriesByRole(role As PointRole) As IEnumerable(Of TopologyEntry)
        ' The query is lazy and reads the list when enumerated. Rebuilding the map during that
        ' enumeration makes List(Of T) throw InvalidOperationException.
        Return _entries.Where(Function(e) e.Role = role)
    End Function

    ''' <summary>
    ''' A Bend shows the entry's own radius, while a ClosingArc shows the module's closing radius,
    ''' not P5's possibly replaced BendRadius. Null input and None both give "Unknown".
    ''' </summary>
    Public Function GetConnectionDescription(entry As TopologyEntry) As String
        If entry Is Nothing Then Return "Unknown"
        Select Case entry.ConnectionToNext
            Case ConnectionType.Line
                Return "Line"
            Case ConnectionType.Bend
                Return $"Bend(R{entry.BendRadius:F1})"
            Case ConnectionType.ClosingArc
                Return $"ClosingArc(R{_closingRadius:F1})"
            Case Else
                Return "Unknown"
        End Select
    End Function

    ''' <summary>
    ''' Maps only the five named roles to their labels; PointRole.None, used by middle vertices,
    ''' gives "Unknown".
    ''' </summary>
    Public Function GetRoleDescription(role As PointRole) As String
        Select Case role
            Case PointRole.P1_TargetVertex
                Return PointId_P1
            Case PointRole.P2_SecondVertex
                Return PointId_P2
            Case PointRole.P3_LastClicked
                Return PointId_P3
            Case PointRole.P4_LineStart
                Return PointId_P4LineStart
            Case PointRole.P5_SnapPoint
                Return PointId_P5ArcStart
            Case Else
                Return "Unknown"
        End Select
    End Function

End Module
