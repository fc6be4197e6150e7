''' <summary>
''' Shared drawing settings for the program: hit and layout tolerances, pen widths, marker and font
''' sizes, alpha levels, named colors and a ten-entry measurement palette, plus a few small color
''' helpers. The helpers build on one another: MakeSemiTransparent and MakeFillColor both go through
''' WithAlpha, which clamps the alpha before building the color. Darken and Lighten keep a color's
''' alpha and shift only its red, green and blue channels. All values are read-only, so every caller
''' sees the same settings.
''' </summary>
Public Module RenderingConstants

    Public Const POINT_HIT_TOLERANCE As Single = 10.0F
    Public Const SEGMENT_HIT_TOLERANCE As Single = 5.0F
    Public Const SCREEN_TOLERANCE As Single = 15.0F
    Public Const ARTIFACT_TOLERANCE As Single = 15.0F
    Public Const SELECTION_PADDING As Single = 15.0F
    Public Const GROUP_PADDING As Single = 10.0F
    Public Const DIMENSION_OFFSET As Single = 15.0F
    Public Const SHARP_CORNER_OFFSET As Single = 15.0F
    Public Const TEXT_PADDING As Single = 4.0F
    Public Const EXTENSION_GAP As Single = 5.0F
    Public Const TEXT_OFFSET As Single = 10.0F

    Public Const PEN_WIDTH_STANDARD As Single = 2.0F
    Public Const PEN_WIDTH_SELECTION As Single = 3.0F
    Public Const PEN_WIDTH_MOVABLE As Single = 4.0F
    Public Const PEN_WIDTH_SNAP As Single = 5.0F
    Public Const PEN_WIDTH_THIN As Single = 1.0F
    Public Const PEN_WIDTH_FINE As Single = 1.5F
    Public Const PEN_WIDTH_PREVIEW As Single = 1.5F

    Public Const VERTEX_HIGHLIGHT_SIZE As Single = 12.0F
    Public Const VERTEX_MARKER_SIZE As Single = 9.0F
    Public Const ARROW_SIZE As Single = 4.0F
    Public Const DOT_SIZE As Single = 2.0F
    Public Const INDICATOR_RADIUS As Single = 3.0F
    Public Const ORIGIN_MARKER_SIZE As Single = 20.0F
    Public Const CROSSHAIR_SIZE As Single = 5.0F
    Public Const HANDLE_SIZE As Single = 8.0F
    Public Const BULGE_HANDLE_SIZE As Single = 10.0F
    Public Const FONT_SIZE_STANDARD As Single = 10.0F
    Public Const FONT_SIZE_ICON As Single = 16.0F
    Public Const FONT_SIZE_SMALL As Single = 8.0F

    ''' <summary>
    ''' Alpha levels use the 0 to 255 range that Color.FromArgb accepts, and ALPHA_OPAQUE is also
    ''' the upper clamp in WithAlpha.
    ''' </summary>
    Public Const ALPHA_OPAQUE As Integer = 255
    Public Const ALPHA_HIGH As Integer = 200
    Public Const ALPHA_MEDIUM As Integer = 150
    Public Const ALPHA_LOW As Integer = 100
    Public Const ALPHA_FILL As Integer = 40
    Public Const ALPHA_GHOST As Integer = 20

    ''' <summary>
    ''' These three selection colors share one RGB value and differ only in alpha. The fill's 40 and
    ''' the border's 200 equal ALPHA_FILL and ALPHA_HIGH but are written as literals, so editing
    ''' those constants does not change these colors.
    ''' </summary>
    Public ReadOnly SELECTION_COLOR As Color = Color.FromArgb(255, 30, 144, 255)         ' DodgerBlue
    Public ReadOnly SELECTION_FILL As Color = Color.FromArgb(40, 30, 144, 255)
    Public ReadOnly SELECTION_BORDER As Color = Color.FromArgb(200, 30, 144, 255)
    Public ReadOnly SELECTION_WINDOWS As Color = Color.FromArgb(255, 0, 120, 215)
    ''' <summary>
    ''' An alpha of 80 matches none of the ALPHA_ constants above.
    ''' </summary>
    Public ReadOnly SELECTION_WINDOWS_FILL As Color = Color.FromArgb(80, 0, 120, 215)
    Public ReadOnly LINE_COLOR As Color = Color.DodgerBlue
    Public ReadOnly BEND_COLOR As Color = Color.DarkMagenta
    Public ReadOnly BEND_HIGHLIGHT_COLOR As Color = Color.MediumPurple
    Public ReadOnly PREVIEW_COLOR As Color = Color.Orange
    Public ReadOnly COMPLETED_COLOR As Color = Color.Black

    ''' <summary>
    ''' The three-argument FromArgb overload gives a fully opaque color, with alpha 255.
    ''' </summary>
    Public ReadOnly HANDLE_TANGENT_START As Color = Color.FromArgb(50, 150, 50)        ' Green
    Public ReadOnly HANDLE_TANGENT_END As Color = Color.FromArgb(255, 150, 200)         ' Pink
    Public ReadOnly HANDLE_MID_ARC As Color = Color.Orange
    Public ReadOnly HANDLE_BEND_CENTER As Color = Color.Purple
    Public ReadOnly HANDLE_RADIUS As Color = Color.DarkOrange
    Public ReadOnly MOVABLE_COLOR As Color = Color.DodgerBlue
    Public ReadOnly ANCHOR_COLOR As Color = Color.Gray
    Public ReadOnly ANCHOR_BORDER_COLOR As Color = Color.Red

    Public ReadOnly GROUP_COLOR As Color = Color.Gold
    Public ReadOnly GROUP_FILL As Color = Color.FromArgb(40, 255, 215, 0)
    Public ReadOnly GROUP_TEXT_COLOR As Color = Color.FromArgb(200, 180, 140, 0)

    Public ReadOnly WARNING_COLOR As Color = Color.Orange
    Public ReadOnly ERROR_COLOR As Color = Color.Red
    Public ReadOnly SUCCESS_COLOR As Color = Color.Lime

    ' Other tools
    Public ReadOnly CONSTRUCTION_COLOR As Color = Color.FromArgb(120, Color.Black)
    ''' <summary>
    ''' FromArgb(alpha, color) keeps the named color's RGB and replaces only its alpha, so this is
    ''' LightSkyBlue at alpha 150.
    ''' </summary>
    Public ReadOnly ARMATURE_COLOR As Color = Color.FromArgb(150, Color.LightSkyBlue)
    Public ReadOnly LEADER_COLOR As Color = Color.DarkOrchid
    Public ReadOnly SNAP_TARGET_COLOR As Color = Color.Lime
    Public ReadOnly SNAP_HIGHLIGHT_COLOR As Color = Color.FromArgb(100, Color.Lime)
    ''' <summary>
    ''' The grid grays are opaque, and a lower channel value is darker, so major lines are darker
    ''' than minor ones and the origin is darkest.
    ''' </summary>
    Public ReadOnly GRID_COLOR_MINOR As Color = Color.FromArgb(220, 220, 220)
    Public ReadOnly GRID_COLOR_MAJOR As Color = Color.FromArgb(190, 190, 190)
    Public ReadOnly GRID_ORIGIN_COLOR As Color = Color.FromArgb(150, 150, 150)
    Public ReadOnly TEXT_BACKGROUND As Color = Color.FromArgb(200, Color.White)
    Public ReadOnly TEXT_OUTLINE As Color = Color.FromArgb(120, Color.LightGray)
    Public ReadOnly TEXT_BACKGROUND_SOLID As Color = Color.FromArgb(240, 248, 255)         ' AliceBlue

    ' Diagnostic colors
    Public ReadOnly DIAGNOSTIC_PRIMARY As Color = Color.DarkOrange
    Public ReadOnly DIAGNOSTIC_SECONDARY As Color = Color.DarkBlue
    Public ReadOnly DIAGNOSTIC_TERTIARY As Color = Color.Purple
    Public ReadOnly DIAGNOSTIC_ERROR As Color = Color.Red
    Public ReadOnly DIAGNOSTIC_VALID As Color = Color.LimeGreen

    ' Measurement color palette
    Public ReadOnly MEASUREMENT_PALETTE() As Color = {
        Color.FromArgb(0, 100, 180),      ' Blue
        Color.FromArgb(180, 50, 50),      ' Red
        Color.FromArgb(50, 150, 50),      ' Green
        Color.FromArgb(150, 100, 0),      ' Brown
        Color.FromArgb(150, 0, 150),      ' Purple
        Color.FromArgb(0, 150, 150),      ' Teal
        Color.FromArgb(200, 100, 0),      ' Orange
        Color.FromArgb(100, 100, 100),    ' Gray
        Color.FromArgb(0, 150, 50),       ' Forest Green
        Color.FromArgb(150, 0, 100)       ' Crimson
    }
    ''' <summary>
    ''' The index wraps around the ten entries, so index 12 gives 12 Mod 10 = 2, the green entry. In
    ''' VB, Mod keeps the sign of the dividend, so a negative index gives a negative remainder, and
    ''' the array access then throws.
    ''' </summary>
    Public Function GetMeasurementColor(index As Integer) As Color
        Return MEASUREMENT_PALETTE(index Mod MEASUREMENT_PALETTE.Length)
    End Function

    Public Function WithAlpha(baseColor As Color, alpha As Integer) As Color
        ' Alpha is clamped to 0..255 before use, so 300 becomes 255 and -5 becomes 0. The RGB
        ' channels come unchanged from baseColor.
        Return Color.FromArgb(Math.Max(0, Math.Min(ALPHA_OPAQUE, alpha)), baseColor)
    End Function

    ''' <summary>
    ''' Each channel drops by amount and stops at 0, with alpha kept. For example, (100, 20, 200)
    ''' with the default 40 gives (60, 0, 160). A negative amount can push a channel above 255, and
    ''' FromArgb then throws.
    ''' </summary>
    Public Function Darken(baseColor As Color, Optional amount As Integer = 40) As Color
        Return Color.FromArgb(baseColor.A,
                Math.Max(0, baseColor.R - amount),
                Math.Max(0, baseColor.G - amount),
                Math.Max(0, baseColor.B - amount))
    End Function

    ''' <summary>
    ''' This mirrors Darken, with each channel capped at 255. For example, (230, 100, 10) plus 40
    ''' gives (255, 140, 50).
    ''' </summary>
    Public Function Lighten(baseColor As Color, Optional amount As Integer = 40) As Color
        Return Color.FromArgb(baseColor.A,
                Math.Min(255, baseColor.R + amount),
                Math.Min(255, baseColor.G + amount),
                Math.Min(255, baseColor.B + amount))
    End Function

    ''' <summary>
    ''' This sets the color's alpha to ALPHA_MEDIUM, which is 150.
    ''' </summary>
    Public Function MakeSemiTransparent(baseColor As Color) As Color
        Return WithAlpha(baseColor, ALPHA_MEDIUM)
    End Function

    ''' <summary>
    ''' This gives the color alpha 40, the same alpha that SELECTION_FILL and GROUP_FILL use.
    ''' </summary>
    Public Function MakeFillColor(baseColor As Color) As Color
        Return WithAlpha(baseColor, ALPHA_FILL)
    End Function

End Module
