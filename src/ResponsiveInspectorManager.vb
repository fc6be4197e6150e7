''' <summary>
''' Module centralisé pour la gestion du dimensionnement responsive de l'Inspector
''' </summary>
Public Module ResponsiveInspectorManager

    ' ===== CONSTANTES DE CONFIGURATION =====
    Public Const DEFAULT_INSPECTOR_WIDTH_PERCENT As Single = 0.337F
    ''' <summary>
    ''' Clamp for the computed default only. A width set by the user or the splitter is stored
    ''' without this clamp.
    ''' </summary>
    Public Const MIN_INSPECTOR_WIDTH As Integer = 300
    Public Const MAX_INSPECTOR_WIDTH As Integer = 1200
    Public Const BASE_FONT_SIZE As Single = 8.0F

    ' Largeurs des colonnes de l'Inspector
    Public Const EXPANDER_WIDTH As Integer = 25
    Public Const TYPE_WIDTH As Integer = 60
    Public Const NAME_WIDTH As Integer = 95
    Public Const COORD_WIDTH As Integer = 55
    Public Const ANGLE_WIDTH As Integer = 55
    Public Const LENGTH_WIDTH As Integer = 85
    Public Const BEND_WIDTH As Integer = 70
    Public Const TANGENT_WIDTH As Integer = 70
    Public Const BULGE_WIDTH As Integer = 70
    Public Const DATE_WIDTH As Integer = 75

    ' ===== VARIABLES D'ÉTAT =====
    Private _isInitialDefaultSizeSet As Boolean = False
    ''' <summary>
    ''' 0 means no preference yet, so the next SetupInspector computes the default.
    ''' </summary>
    Private _userPreferredInspectorWidth As Integer = 0
    Private _userHasSetPreferredWidth As Boolean = False

    ' ===== MÉTHODES PUBLIQUES PRINCIPALES =====

    ''' <summary>
    ''' Point d'entrée principal - configure l'Inspector selon le nouveau workflow
    ''' </summary>
    Public Sub SetupInspector(form As Form1)
        ' With Panel1 collapsed nothing is applied and the stored preference is left
        ' unchanged.
        If form Is Nothing OrElse form.mainSplitContainer Is Nothing OrElse
           form.mainSplitContainer.Panel1Collapsed Then
            Return
        End If

        ' Utiliser la largeur préférée de l'utilisateur ou la valeur par défaut
        Dim targetWidth As Integer

        ' The first call seeds the preference with the default. If UserResizedInspector stores
        ' 0 or less, the next call recomputes the default.
        If _userPreferredInspectorWidth > 0 Then
            targetWidth = _userPreferredInspectorWidth
        Else
            targetWidth = CalculateDefaultWidth()
            _userPreferredInspectorWidth = targetWidth
        End If

        ' Appliquer la largeur
        form.mainSplitContainer.SplitterDistance = targetWidth

        ' Marquer la configuration comme faite
        _userHasSetPreferredWidth = True

        ' Configurer le DataGridView une seule fois
        If form.InspectorControl IsNot Nothing AndAlso form.InspectorControl.Grid IsNot Nothing Then
            ' The module-level flag means the grid is configured once per process, even if
            ' SetupInspector runs again or for another form.
            If Not _isInitialDefaultSizeSet Then
                ConfigureDataGridView(form.InspectorControl.Grid)
                _isInitialDefaultSizeSet = True
            End If
        End If

    End Sub

    ''' <summary>
    ''' Appelée quand l'utilisateur redimensionne manuellement l'Inspector
    ''' </summary>
    Public Sub UserResizedInspector(newWidth As Integer)
        ' Sauvegarder la préférence utilisateur silencieusement
        _userPreferredInspectorWidth = newWidth
    End Sub

    ''' <summary>
    ''' Définit la largeur initiale de l'Inspector (appelé seulement au démarrage)
    ''' </summary>
    Public Sub SetInitialWidth(form As Form1)
        ' Unlike SetupInspector, this applies even when Panel1 is collapsed, and it always
        ' overwrites the stored preference.
        If form Is Nothing OrElse form.mainSplitContainer Is Nothing Then
            Return
        End If

        ' Calculer la largeur par défaut
        Dim defaultWidth As Integer = CalculateDefaultWidth()

        ' Appliquer la largeur
        form.mainSplitContainer.SplitterDistance = defaultWidth

        ' Sauvegarder cette valeur comme préférence
        _userPreferredInspectorWidth = defaultWidth

    End Sub

    ' ===== MÉTHODES DE CALCUL =====

    ''' <summary>
    ''' Calcule la largeur par défaut de l'Inspector (33.7% de l'écran)
    ''' </summary>
    Private Function CalculateDefaultWidth() As Integer
        ' Utiliser la résolution actuelle de l'écran principal
        Dim screenWidth = Screen.PrimaryScreen.WorkingArea.Width

        ' Calculer 33.7% de la largeur
        Dim targetWidth = CInt(screenWidth * (DEFAULT_INSPECTOR_WIDTH_PERCENT))

        ' Borner entre les min et max
        targetWidth = Math.Max(MIN_INSPECTOR_WIDTH, Math.Min(MAX_INSPECTOR_WIDTH, targetWidth))

        ' Examples: 1920 gives 647.04, which becomes 647. 800 gives 269.6, rounded to 270,
        ' then raised to 300. 4000 gives 1348, then lowered to 1200.
        Return targetWidth
    End Function

    ' ===== MÉTHODES DE CONFIGURATION DGV =====

    ''' <summary>
    ''' Effectue la configuration de base du DataGridView
    ''' </summary>
    Private Sub ConfigureDataGridView(dgv As DataGridView)
        If dgv Is Nothing Then Return

        ' Configuration de base
        dgv.AutoSizeColumnsMode = DataGridViewAutoSizeColumnsMode.None
        ' Auto-sizing is turned off so the fixed widths and row height set below are not
        ' overridden.
        dgv.AutoSizeRowsMode = DataGridViewAutoSizeRowsMode.None

        ' Autres propriétés
        dgv.ScrollBars = ScrollBars.Both
        dgv.DefaultCellStyle.WrapMode = DataGridViewTriState.False

        ' S'assurer que l'utilisateur peut redimensionner les colonnes individuellement
        dgv.AllowUserToResizeColumns = True

        ' Configuration de la police et du header
        dgv.DefaultCellStyle.Font = New Font(CoordinateInfo.Current.InspectorDefaultFontName, BASE_FONT_SIZE)
        dgv.ColumnHeadersDefaultCellStyle.Font = New Font(CoordinateInfo.Current.InspectorDefaultFontName, BASE_FONT_SIZE)
        ' Fixed row height chosen to fit the 8-point font.
        dgv.RowTemplate.Height = 18

        ' Force column widths directly
        Dim totalWidth As Integer = 0
        Dim visibleColumnCount As Integer = 0

        For Each col As DataGridViewColumn In dgv.Columns
            ' Set column behavior
            col.AutoSizeMode = DataGridViewAutoSizeColumnMode.None
            ' Setting Width below MinimumWidth throws. Every width constant is at least 25,
            ' which stays above this 20.
            col.MinimumWidth = 20

            ' Set approximate width based on column name
            Dim width As Integer = GetPreferredColumnWidth(col.Name)
            col.Width = width

            ' Track total width for debugging
            If col.Visible Then
                ' Only visible columns count toward the total.
                totalWidth += width
                visibleColumnCount += 1
            End If
        Next

        ' Calculate expected columns per screen
        If totalWidth > dgv.ClientSize.Width Then
            Dim pixelsOverflow = totalWidth - dgv.ClientSize.Width
            Dim expectedColumns = CInt(dgv.ClientSize.Width / totalWidth * visibleColumnCount)
        End If

    End Sub

    ''' <summary>
    ''' Méthode publique pour obtenir la largeur préférée de l'utilisateur
    ''' </summary>
    Public Function GetUserPreferredWidth() As Integer
        Return _userPreferredInspectorWidth
    End Function

    ''' <summary>
    ''' Affiche des informations de débogage sur l'état actuel de l'Inspector
    ''' </summary>
    <System.Diagnostics.CodeAnalysis.SuppressMessage("Style", "IDE0059")>
    Public Sub PrintDebugInfo(form As Form1, location As String)

        If form Is Nothing Then
            Return
        End If

        Dim splitContainer = form.mainSplitContainer
        If splitContainer Is Nothing Then
            Return
        End If

    End Sub

    ''' <summary>
    ''' Retourne la largeur préférée pour une colonne donnée
    ''' </summary>
    Private Function GetPreferredColumnWidth(columnName As String) As Integer
        ' Matching is case-insensitive against the localized column names. When two names are
        ' equal the first Case wins. Unknown columns get COORD_WIDTH, and a Nothing name
        ' throws.
        Select Case columnName.ToLower()
            Case CoordinateInfo.Current.ExpanderColumnName.ToLower()
                Return EXPANDER_WIDTH
            Case CoordinateInfo.Current.TypeColumnName.ToLower()
                Return TYPE_WIDTH
            Case CoordinateInfo.Current.NameColumnName.ToLower()
                Return NAME_WIDTH
            Case CoordinateInfo.Current.X_ColumnName.ToLower(),
                 CoordinateInfo.Current.Y_ColumnName.ToLower()
                Return COORD_WIDTH
            Case CoordinateInfo.Current.AngleColumnName.ToLower()
                Return ANGLE_WIDTH
            Case CoordinateInfo.Current.LengthColumnName.ToLower()
                Return LENGTH_WIDTH
            Case CoordinateInfo.Current.Bend_ColumnName.ToLower()
                Return BEND_WIDTH
            ' These columns share the 55-pixel coordinate width.
            Case CoordinateInfo.Current.Radius_X_ColumnName.ToLower(),
                 CoordinateInfo.Current.Radius_Y_ColumnName.ToLower(),
                 CoordinateInfo.Current.RotationColumnName.ToLower(),
                 CoordinateInfo.Current.TotalLengthColumnName.ToLower()
                Return COORD_WIDTH
            Case CoordinateInfo.Current.TangentF_ColumnName.ToLower()
                Return TANGENT_WIDTH
            Case CoordinateInfo.Current.BulgeColumnName.ToLower()
                Return BULGE_WIDTH
            Case CoordinateInfo.Current.CreationColumnName.ToLower(),
                 CoordinateInfo.Current.ModificationColumnName.ToLower()
                Return DATE_WIDTH
            Case Else
                Return COORD_WIDTH ' Valeur par défaut
        End Select
    End Function

End Module
