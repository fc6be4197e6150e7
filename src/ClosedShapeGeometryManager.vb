Imports LineBendDrawer.GeometryUtils_Bends

''' <summary>
''' Both dictionaries live for the whole module and are shared by every shape. Entries stay
''' until ClearClosingDirection removes them.
''' </summary>
Public Module ClosedShapeGeometryManager
    ' Stockage des directions de fermeture par forme
    ' Cl√© = Shape, Valeur = Direction de fermeture normalis√©e (vecteur)
    Private _closingDirections As New Dictionary(Of PolylineShape, PointF)

    ' Stockage des tangentes originales de v0 pour restauration
    ' Cl√© = Shape, Valeur = Tangente sortante originale de v0
    Private _originalTangent0 As New Dictionary(Of PolylineShape, PointF)

    ''' <summary>
    ''' Capture la direction de fermeture d'une forme ferm√©e (TOUJOURS v‚Çô ‚Üí v‚ÇÄ)
    ''' √Ä appeler uniquement lors de la cr√©ation initiale de la forme.
    ''' </summary>
    ''' <param name="shape">La forme ferm√©e dont capturer la direction</param>
    Public Sub CaptureClosingDirection(shape As PolylineShape)
        ' Shapes that are open or have fewer than three vertices are ignored and leave any
        ' stored direction as it was.
        If shape Is Nothing OrElse Not shape.IsClosed OrElse shape.VertexCount < 3 Then
            Return
        End If

        Dim v0 As Vertex = shape.Vertices(0)
        Dim vn As Vertex = shape.Vertices(shape.VertexCount - 1)

        ' Only a non-empty tangent is recorded, so a tangent saved earlier survives when v0's
        ' is empty.
        If v0.HasStoredBendGeometry Then
            ' Sauvegarder cette tangente originale pour la restaurer lors des r√©ajustements
            If Not v0.StoredBendTangent1.IsEmpty Then
                _originalTangent0(shape) = v0.StoredBendTangent1
            End If
        End If

        ' üéØ CALCUL DE LA DIRECTION NORMALIS√âE
        If v0.HasStoredBendGeometry AndAlso vn.HasStoredBendGeometry Then
            ' Direction bas√©e sur les tangentes de fermeture
            Dim directionX As Single = v0.StoredBendTangent1.X - vn.StoredBendTangent2.X
            ' The direction runs from vn's outgoing tangent to v0's incoming tangent. For
            ' example, (10, 0) to (13, 4) gives (3, 4), length 5, stored as (0.6, 0.8).
            Dim directionY As Single = v0.StoredBendTangent1.Y - vn.StoredBendTangent2.Y

            Dim magnitude As Double = Math.Sqrt(directionX * directionX + directionY * directionY)
            ' Below 0.001 the two points coincide and no direction can be formed, so any
            ' direction stored earlier for this shape is kept.
            If magnitude > 0.001 Then
                ' Normaliser la direction
                Dim normalizedDir As New PointF(CSng(directionX / magnitude), CSng(directionY / magnitude))
                _closingDirections(shape) = normalizedDir
            End If
        ElseIf v0.HasStoredBendGeometry Then
            ' Fallback : utiliser la direction depuis la position de v‚Çô
            Dim directionX As Single = v0.StoredBendTangent1.X - vn.Position.X
            ' Without stored geometry on vn, its position stands in for its outgoing tangent.
            ' If v0 has none either, nothing is recorded.
            Dim directionY As Single = v0.StoredBendTangent1.Y - vn.Position.Y

            Dim magnitude As Double = Math.Sqrt(directionX * directionX + directionY * directionY)
            If magnitude > 0.001 Then
                ' Normaliser la direction
                Dim normalizedDir As New PointF(CSng(directionX / magnitude), CSng(directionY / magnitude))
                _closingDirections(shape) = normalizedDir
            End If
        End If
    End Sub

    ''' <summary>
    ''' G√®re la modification d'un sommet et recalcule la g√©om√©trie des formes ferm√©es qui le contiennent.
    ''' </summary>
    ''' <param name="modifiedVertex">Le sommet qui a √©t√© modifi√© directement</param>
    ''' <param name="drawingModel">Le mod√®le de dessin contenant les formes</param>
    Public Sub OnVertexModified(modifiedVertex As Vertex, drawingModel As DrawingModel)
        If modifiedVertex Is Nothing OrElse drawingModel Is Nothing Then
            Return
        End If

        ' Trouver toutes les formes ferm√©es qui contiennent ce sommet modifi√©
        Dim affectedShapes As List(Of PolylineShape) = drawingModel.FindShapesContaining(modifiedVertex)

        For Each shape In affectedShapes
            If Not shape.IsClosed OrElse shape.VertexCount < 3 Then
                Continue For
            End If

            Dim v0 = shape.Vertices(0)

            ' The vertex is matched by reference, so an equal copy of v0 takes the other
            ' branches.
            If modifiedVertex Is v0 Then
                ' v‚ÇÄ modifi√© directement : recalcul complet avec MVV sur v‚ÇÄ
                RecalculateWithMVV(shape)
            ElseIf v0.HasStoredBendGeometry Then
                RecalculateWithV0Preserved(shape)
            Else
                ' With no geometry on v0 the full recalculation runs, but the closing
                ' direction is not changed.
                RecalculateAllFromV0(shape, False) ' Calcul standard si v‚ÇÄ n'a pas de g√©om√©trie
            End If
        Next
    End Sub

    ' Helper pour stocker les tangentes 1 et 2, et l'angle si c'est un arc
    Private Sub StoreGeometryOnVertex(vertex As Vertex, geometry As BendGeometry, Optional asymmetric As Boolean = False)
        ' Arcs store their centre and angles. Other bend types put ControlPoint1 in the same
        ' slot with zero angles.
        If geometry.BendType = BendType.Circular Then
            vertex.StoreBendGeometry(geometry.ArcCenter, geometry.TangentPoint1, geometry.TangentPoint2, geometry.StartAngle, geometry.SweepAngle, asymmetric)
        Else
            vertex.StoreBendGeometry(geometry.ControlPoint1, geometry.TangentPoint1, geometry.TangentPoint2, 0, 0, asymmetric)
        End If
    End Sub

    ''' <summary>
    ''' Turns the stored closing direction of a shape by the angle the shape was rotated by.
    ''' </summary>
    Public Sub RotateClosingDirection(shape As PolylineShape, angleDegrees As Single)
        If _closingDirections.ContainsKey(shape) Then
            _closingDirections(shape) = GeometryUtils_Core.RotatePointDegrees(_closingDirections(shape), PointF.Empty, angleDegrees)
        End If
    End Sub

    ''' <summary>
    ''' Mirrors the stored closing direction of a shape as the shape was flipped: across a horizontal
    ''' line when isVertical, else across a vertical one. The vertex order stays, so the direction
    ''' still runs from vn to v0, and v0 bends the mirrored way.
    ''' </summary>
    Public Sub MirrorClosingDirection(shape As PolylineShape, isVertical As Boolean)
        If _closingDirections.ContainsKey(shape) Then
            Dim d = _closingDirections(shape)
            _closingDirections(shape) = If(isVertical, New PointF(d.X, -d.Y), New PointF(-d.X, d.Y))
        End If
    End Sub

    ''' <summary>
    ''' A copy of every stored closing direction, for RestoreClosingDirections to put back on undo.
    ''' </summary>
    Public Function SaveClosingDirections() As Dictionary(Of PolylineShape, PointF)
        Return New Dictionary(Of PolylineShape, PointF)(_closingDirections)
    End Function

    ''' <summary>
    ''' Puts back the closing directions that SaveClosingDirections copied.
    ''' </summary>
    Public Sub RestoreClosingDirections(saved As Dictionary(Of PolylineShape, PointF))
        For Each kvp In saved
            _closingDirections(kvp.Key) = kvp.Value
        Next
    End Sub

    ''' <summary>
    ''' Efface compl√®tement la direction de fermeture et la tangente originale (utile pour le debug ou l'annulation)
    ''' </summary>
    ''' <param name="shape">La forme dont effacer la direction</param>
    Public Sub ClearClosingDirection(shape As PolylineShape)
        ' Both entries are removed together, and the next capture or recalculation can create
        ' them again.
        If shape IsNot Nothing Then
            _closingDirections.Remove(shape)
            _originalTangent0.Remove(shape)
        End If
    End Sub

    ''' <summary>
    ''' Recalcule compl√®tement toute la g√©om√©trie d'une forme ferm√©e.
    ''' </summary>
    ''' <param name="shape">La forme ferm√©e dont recalculer toute la g√©om√©trie</param>
    Public Sub RecalculateAllStoredGeometry(shape As PolylineShape)
        ' Open shapes and shapes with fewer than three vertices are silently skipped.
        If shape IsNot Nothing AndAlso shape.IsClosed AndAlso shape.VertexCount >= 3 Then
            RecalculateAllFromV0(shape, True) ' updateDirection = True pour ce cas
        End If
    End Sub

    ''' <summary>
    ''' üéØ NOUVELLE LOGIQUE SIMPLIFI√âE : Recalcule √† partir de v‚ÇÄ (point de r√©f√©rence unique).
    ''' v‚ÇÄ sert de point de r√©f√©rence unique pour tous les calculs, √©liminant les incoh√©rences.
    ''' </summary>
    ''' <param name="shape">La forme √† recalculer</param>
    ''' <param name="updateDirection">Si True, met √† jour la direction de fermeture</param>
    Private Sub RecalculateAllFromV0(shape As PolylineShape, updateDirection As Boolean)
        Dim vertices = shape.Vertices
        Dim n = vertices.Count

        Dim v0 As Vertex = vertices(0)
        Dim v1 As Vertex = vertices(1)
        Dim vn As Vertex = vertices(n - 1)

        ' Calculer le pr√©c√©dent temporaire pour le bend de v‚ÇÄ selon la direction de fermeture
        Dim tempPrevious As PointF
        ' Without a captured direction, vn's position serves as v0's predecessor.
        If _closingDirections.ContainsKey(shape) Then
            ' Projeter v‚ÇÄ dans la direction de fermeture (v‚Çô ‚Üí v‚ÇÄ)
            Dim closingDir As PointF = _closingDirections(shape)
            ' The 200 units only place a point behind v0 along the closing direction. For
            ' example, v0 at (100, 50) with direction (0.6, 0.8) gives (-20, -110).
            Dim projectionDistance As Single = 200.0F ' Distance arbitraire mais significative
            tempPrevious = New PointF(v0.Position.X - closingDir.X * projectionDistance,
                                     v0.Position.Y - closingDir.Y * projectionDistance)
        Else
            ' Fallback : utiliser la position du dernier point (vn) comme pr√©c√©dent temporaire
            tempPrevious = vn.Position
        End If

        ' Utiliser la g√©om√©trie axe si disponible, sinon calcul standard
        If v0.HasStoredAxisGeometry AndAlso v0.HasAsymmetricTangents Then
            ' In axis mode v0's stored geometry is kept as it is, and only its computed
            ' tangents are used below.
            Dim mvvAxisGeom = GeometryUtils_Bends.CalculateBendWithAxisGeometry(v0)
            If mvvAxisGeom.IsValid Then
                tempPrevious = mvvAxisGeom.TangentPoint2
            End If
        Else
            Dim v0TempBend As BendGeometry = GeometryUtils_Bends.CalculateBend(tempPrevious, v0.Position, v1.Position, v0.BendRadius, v0.TangentDistance, v0.BulgeFactor)
            ' If v0 cannot bend, nothing in the shape is recalculated and every vertex keeps
            ' its previous geometry, v0 included.
            If Not v0TempBend.IsValid Then
                Return
            End If
            ' Only v0 is stored with asymmetric set to True. All other vertices are stored
            ' with False.
            StoreGeometryOnVertex(v0, v0TempBend, True)
            _originalTangent0(shape) = v0TempBend.TangentPoint1 ' Nouvelle tangente entrante de v‚ÇÄ
        End If

        ' Tangente sortante de v0 comme point de d√©part de la propagation
        Dim v0Tangent1 As PointF
        If v0.HasStoredAxisGeometry AndAlso v0.HasAsymmetricTangents Then
            Dim v0AxisGeom = GeometryUtils_Bends.CalculateBendWithAxisGeometry(v0)
            v0Tangent1 = If(v0AxisGeom.IsValid, v0AxisGeom.TangentPoint2, v0.Position)
        ElseIf v0.HasStoredBendGeometry Then
            v0Tangent1 = v0.StoredBendTangent2
        Else
            v0Tangent1 = v0.Position
        End If

        ' Recalculer de v‚ÇÅ vers v‚Çô-1 avec propagation s√©quentielle
        For i As Integer = 1 To n - 2
            ' Each pass feeds the previous vertex's outgoing tangent point into the next bend,
            ' so vertices must be processed in index order, and an edit near v0 shifts every
            ' later corner. An axis-mode vertex is only read here, never stored. An invalid
            ' bend clears the vertex and falls back to its position so the chain still
            ' continues.
            Dim vi = vertices(i)
            Dim vn1 = vertices(i + 1)

            If vi.HasStoredAxisGeometry AndAlso vi.HasAsymmetricTangents Then
                Dim axisGeom = GeometryUtils_Bends.CalculateBendWithAxisGeometry(vi)
                If axisGeom.IsValid Then
                    v0Tangent1 = axisGeom.TangentPoint2
                Else
                    v0Tangent1 = vi.Position
                End If
            Else
                Dim bendGeom As BendGeometry = GeometryUtils_Bends.CalculateBend(v0Tangent1, vi.Position, vn1.Position, vi.BendRadius, vi.TangentDistance, vi.BulgeFactor)
                If bendGeom.IsValid Then
                    StoreGeometryOnVertex(vi, bendGeom, False)
                    v0Tangent1 = bendGeom.TangentPoint2
                Else
                    ' CALCUL INVALIDE : effacer la g√©om√©trie stock√©e
                    vi.ForceClearStoredBendGeometry()
                    v0Tangent1 = vi.Position
                End If
            End If
        Next

        ' Point de fermeture : tangente entrante de v0
        Dim closingTarget As PointF
        If v0.HasStoredAxisGeometry AndAlso v0.HasAsymmetricTangents Then
            Dim v0ClosingGeom = GeometryUtils_Bends.CalculateBendWithAxisGeometry(v0)
            closingTarget = If(v0ClosingGeom.IsValid, v0ClosingGeom.TangentPoint1, v0.Position)
        ElseIf v0.HasStoredBendGeometry Then
            closingTarget = v0.StoredBendTangent1
        Else
            closingTarget = v0.Position
        End If

        ' Traitement final de v‚Çô
        If vn.HasStoredAxisGeometry AndAlso vn.HasAsymmetricTangents Then
            ' An axis-mode vn keeps its stored geometry and is only read to refresh the
            ' direction.
            Dim vnAxisGeom = GeometryUtils_Bends.CalculateBendWithAxisGeometry(vn)
            If vnAxisGeom.IsValid Then
                ' Only RecalculateAllStoredGeometry passes True, so edits routed through
                ' OnVertexModified leave the closing direction as it was.
                If updateDirection Then
                    Dim directionX As Single = closingTarget.X - vnAxisGeom.TangentPoint2.X
                    Dim directionY As Single = closingTarget.Y - vnAxisGeom.TangentPoint2.Y
                    Dim magnitude As Double = Math.Sqrt(directionX * directionX + directionY * directionY)
                    If magnitude > 0.001 Then
                        _closingDirections(shape) = New PointF(CSng(directionX / magnitude), CSng(directionY / magnitude))
                    End If
                End If
            End If
        Else
            ' vn bends between the last propagated tangent and v0's incoming tangent, which
            ' closes the loop, so v0 must be settled before this call.
            Dim vnSortant As BendGeometry = GeometryUtils_Bends.CalculateBend(v0Tangent1, vn.Position, closingTarget,
                                                                                  vn.BendRadius, vn.TangentDistance, vn.BulgeFactor)

            If vnSortant.IsValid Then
                StoreGeometryOnVertex(vn, vnSortant, False)

                ' Met √† jour la direction de fermeture si demand√©
                If updateDirection Then
                    Dim directionX As Single = closingTarget.X - vnSortant.TangentPoint2.X
                    Dim directionY As Single = closingTarget.Y - vnSortant.TangentPoint2.Y
                    Dim magnitude As Double = Math.Sqrt(directionX * directionX + directionY * directionY)
                    If magnitude > 0.001 Then
                        _closingDirections(shape) = New PointF(CSng(directionX / magnitude), CSng(directionY / magnitude))
                    End If
                End If
            Else
                ' V‚Çô CALCUL INVALIDE : effacer la g√©om√©trie
                vn.ForceClearStoredBendGeometry()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Recalcule v0 (MVV) puis propage les tangentes sur toute la forme et met √† jour la direction de fermeture.
    ''' </summary>
    ''' <param name="shape">La forme √† recalculer</param>
    Private Sub RecalculateWithMVV(shape As PolylineShape)
        Dim vertices = shape.Vertices
        Dim n = vertices.Count

        Dim v0 As Vertex = vertices(0)
        Dim v1 As Vertex = vertices(1)
        Dim vn As Vertex = vertices(n - 1)

        ' R√©cup√©rer la direction de fermeture normalis√©e
        Dim hasStoredDirection = _closingDirections.ContainsKey(shape)
        Dim closingDir As PointF = If(hasStoredDirection, _closingDirections(shape), New PointF(0, 0))

        Dim tempPrevious As PointF
        If hasStoredDirection Then
            Dim projectionDistance As Single = 200.0F
            tempPrevious = New PointF(v0.Position.X - closingDir.X * projectionDistance,
                                     v0.Position.Y - closingDir.Y * projectionDistance)
        ElseIf vn.HasStoredBendGeometry Then
            ' Without a stored direction, vn's outgoing tangent is used before its position as
            ' v0's predecessor.
            tempPrevious = vn.StoredBendTangent2
        Else
            tempPrevious = vn.Position
        End If

        ' Unlike RecalculateAllFromV0, v0 is bent here even when it is in axis mode.
        Dim v0Bend As BendGeometry = GeometryUtils_Bends.CalculateBend(tempPrevious, v0.Position, v1.Position, v0.BendRadius, v0.TangentDistance, v0.BulgeFactor)
        ' When v0's bend is invalid the whole shape is left untouched, including the closing
        ' direction.
        If v0Bend.IsValid Then
            StoreGeometryOnVertex(v0, v0Bend, True)
            _originalTangent0(shape) = v0Bend.TangentPoint1
            Dim previousTangent As PointF = v0Bend.TangentPoint2

            For i As Integer = 1 To n - 2
                Dim vi = vertices(i)
                Dim vn1 = vertices(i + 1)

                If vi.HasStoredAxisGeometry AndAlso vi.HasAsymmetricTangents Then
                    Dim axisGeom = GeometryUtils_Bends.CalculateBendWithAxisGeometry(vi)
                    If axisGeom.IsValid Then
                        previousTangent = axisGeom.TangentPoint2
                    Else
                        previousTangent = vi.Position
                    End If
                Else
                    Dim bendGeom As BendGeometry = GeometryUtils_Bends.CalculateBend(previousTangent, vi.Position, vn1.Position, vi.BendRadius, vi.TangentDistance, vi.BulgeFactor)
                    If bendGeom.IsValid Then
                        StoreGeometryOnVertex(vi, bendGeom, False)
                        previousTangent = bendGeom.TangentPoint2
                    Else
                        vi.ForceClearStoredBendGeometry()
                        previousTangent = vi.Position
                    End If
                End If
            Next

            ' Here the closing direction is always refreshed, from vn's outgoing tangent to
            ' the new v0 incoming tangent.
            If vn.HasStoredAxisGeometry AndAlso vn.HasAsymmetricTangents Then
                Dim vnAxisGeom = GeometryUtils_Bends.CalculateBendWithAxisGeometry(vn)
                If vnAxisGeom.IsValid Then
                    Dim directionX As Single = v0Bend.TangentPoint1.X - vnAxisGeom.TangentPoint2.X
                    Dim directionY As Single = v0Bend.TangentPoint1.Y - vnAxisGeom.TangentPoint2.Y
                    Dim magnitude As Double = Math.Sqrt(directionX * directionX + directionY * directionY)
                    If magnitude > 0.001 Then
                        _closingDirections(shape) = New PointF(CSng(directionX / magnitude), CSng(directionY / magnitude))
                    End If
                End If
            Else
                Dim vnSortant As BendGeometry = GeometryUtils_Bends.CalculateBend(previousTangent, vn.Position, v0Bend.TangentPoint1,
                                                                                      vn.BendRadius, vn.TangentDistance, vn.BulgeFactor)
                If vnSortant.IsValid Then
                    StoreGeometryOnVertex(vn, vnSortant, False)
                    Dim directionX As Single = v0Bend.TangentPoint1.X - vnSortant.TangentPoint2.X
                    Dim directionY As Single = v0Bend.TangentPoint1.Y - vnSortant.TangentPoint2.Y
                    Dim magnitude As Double = Math.Sqrt(directionX * directionX + directionY * directionY)
                    If magnitude > 0.001 Then
                        _closingDirections(shape) = New PointF(CSng(directionX / magnitude), CSng(directionY / magnitude))
                    End If
                Else
                    vn.ForceClearStoredBendGeometry()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Version sp√©ciale de RecalculateWithMVV qui pr√©serve la g√©om√©trie de v‚ÇÄ existante.
    ''' Utilis√©e quand v‚ÇÄ a d√©j√† sa g√©om√©trie,
    ''' et ne met PAS √† jour la direction de fermeture pour √©viter la propagation de modifications.
    ''' </summary>
    ''' <param name="shape">La forme √† recalculer</param>
    Public Sub RecalculateWithV0Preserved(shape As PolylineShape)
        ' OnVertexModified only calls this after checking that the shape is closed with at
        ' least three vertices. Other callers must ensure the same, since vertices(n - 1)
        ' needs at least one vertex.
        Dim vertices = shape.Vertices
        Dim n = vertices.Count

        ' Sauvegarder la g√©om√©trie existante de v‚ÇÄ
        Dim v0 As Vertex = vertices(0)
        ' v0's tangents are read as stored and never rewritten, whether or not v0 is in axis
        ' mode. OnVertexModified calls this only when v0 has stored bend geometry.
        Dim originalV0Tangent1 As PointF = v0.StoredBendTangent1
        Dim originalV0Tangent2 As PointF = v0.StoredBendTangent2

        ' Propager les tangentes apr√®s v‚ÇÄ qui est d√©j√† trait√©

        Dim vnTangent2 As PointF = originalV0Tangent2 ' On utilise la tangente originale de v0 comme point de d√©part
        For i As Integer = 1 To n - 2
            Dim vi = vertices(i)
            Dim vn1 = vertices(i + 1)

            If vi.HasStoredAxisGeometry AndAlso vi.HasAsymmetricTangents Then
                Dim axisGeom = GeometryUtils_Bends.CalculateBendWithAxisGeometry(vi)
                If axisGeom.IsValid Then
                    vnTangent2 = axisGeom.TangentPoint2
                Else
                    vnTangent2 = vi.Position
                End If
            Else
                Dim calcBendGeom As BendGeometry = GeometryUtils_Bends.CalculateBend(vnTangent2, vi.Position, vn1.Position, vi.BendRadius, vi.TangentDistance, vi.BulgeFactor)
                If calcBendGeom.IsValid Then
                    StoreGeometryOnVertex(vi, calcBendGeom, False)

                    vnTangent2 = calcBendGeom.TangentPoint2
                Else
                    ' CALCUL INVALIDE : effacer la g√©om√©trie stock√©e
                    vi.ForceClearStoredBendGeometry()
                    vnTangent2 = vi.Position
                End If
            End If
        Next

        ' v‚Çô se ferme sur la tangente entrante de v‚ÇÄ existante
        ' En mode axe, la g√©om√©trie de v‚Çô n'est pas recalcul√©e
        Dim vn As Vertex = vertices(n - 1)
        ' An axis-mode vn is left exactly as stored.
        If Not (vn.HasStoredAxisGeometry AndAlso vn.HasAsymmetricTangents) Then
            Dim vnSortant As BendGeometry = GeometryUtils_Bends.CalculateBend(vnTangent2, vn.Position, originalV0Tangent1,
                                                                              vn.BendRadius, vn.TangentDistance, vn.BulgeFactor)
            If vnSortant.IsValid Then
                StoreGeometryOnVertex(vn, vnSortant, False)
                '' NE PAS mettre √† jour la direction de fermeture dans ce cas
            Else
                vn.ForceClearStoredBendGeometry()
            End If
        End If
        ' Sinon, la g√©om√©trie de v‚Çô reste inchang√©e en mode axe

        ' IMPORTANT : NE PAS recalculer la g√©om√©trie de v‚ÇÄ, la garder telle quelle
        ' IMPORTANT : NE PAS mettre √† jour la direction de fermeture
    End Sub

End Module
