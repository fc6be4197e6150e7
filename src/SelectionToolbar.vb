''' <summary>
''' A toolbar control that paints its own translucent panel and border and forwards its child
''' buttons' input as its own events, always with itself as sender. The move button's down, move and
''' up events pass the original MouseEventArgs through, so listeners can drive a drag, while the
''' other buttons raise argument-free notifications. It keeps no state of its own; all behaviour
''' lives in the listeners.
''' </summary>
Public Class SelectionToolbar
    ''' <summary>當使用者按下住拖曳按鈕時觸發</summary>
    Public Event MoveHandleMouseDown As MouseEventHandler
    Public Event MoveHandleMouseMove As MouseEventHandler
    Public Event MoveHandleMouseUp As MouseEventHandler
    ''' <summary>當使用者點擊複製按鈕時觸發</summary>
    Public Event CopyClicked As EventHandler
    ''' <summary>當使用者點擊水平翻轉按鈕時觸發</summary>
    Public Event FlipHorizontalClicked As EventHandler
    ''' <summary>當使用者點擊垂直翻轉按鈕時觸發</summary>
    Public Event FlipVerticalClicked As EventHandler
    ''' <summary>當使用者點擊更多選項按鈕時觸發</summary>
    Public Event MoreOptionsClicked As EventHandler

    Sub New()

        ' 設計工具需要此為必要項
        InitializeComponent()
        ' Together with OptimizedDoubleBuffer, each paint is composed off-screen first, so the
        ' fill and border appear at once.
        Me.DoubleBuffered = True ' 減少繪製時的閃爍
        SetStyle(ControlStyles.OptimizedDoubleBuffer, True)

        ' 在 InitializeComponent() 呼叫之後加入任何初始設定

    End Sub

    ''' <summary>
    ''' 防止背景重繪（由 OnPaint 統一處理）。
    ''' </summary>
    Protected Overrides Sub OnPaintBackground(e As PaintEventArgs)
        ' 空實作：防止 UserControl 繪製背景導致外層閃爍
    End Sub

    ''' <summary>
    ''' 繪製工具列面板的背景和邊框。
    ''' </summary>
    Protected Overrides Sub OnPaint(e As PaintEventArgs)
        ' 繪製半透明白色背景
        Using brush As New SolidBrush(Color.FromArgb(220, 245, 245, 245))
            ' Alpha 220 of 255 leaves the fill mostly opaque near-white, letting about 14% of what
            ' is already in the buffer show through.
            e.Graphics.FillRectangle(brush, Me.ClientRectangle)
        End Using

        ' 繪製邊框
        Using pen As New Pen(Color.Gray)
            ' DrawRectangle with a one-pixel pen covers width+1 pixels, so subtracting one keeps
            ' the right and bottom edges inside a 100-pixel-wide control at x=99.
            e.Graphics.DrawRectangle(pen, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)
        End Using

        ' Called after the custom drawing so that Paint event handlers draw on top of the panel.
        MyBase.OnPaint(e)
    End Sub

    Private Sub btn_MouseDown(sender As Object, e As MouseEventArgs) Handles btnMove.MouseDown
        ' The coordinates in e are relative to the move button, not to the toolbar.
        RaiseEvent MoveHandleMouseDown(Me, e)
    End Sub
    Private Sub guide_MouseMove(sender As Object, e As MouseEventArgs) Handles btnMove.MouseMove
        RaiseEvent MoveHandleMouseMove(Me, e)
    End Sub
    Private Sub guide_MouseUp(sender As Object, e As MouseEventArgs) Handles btnMove.MouseUp
        RaiseEvent MoveHandleMouseUp(Me, e)
    End Sub
    Private Sub btnCopy_Click(sender As Object, e As EventArgs) Handles btnCopy.Click
        ' EventArgs.Empty replaces the click's arguments, so listeners learn only which action was
        ' chosen.
        RaiseEvent CopyClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub btnFlipHorizontal_Click(sender As Object, e As EventArgs) Handles btnFlipHorizontal.Click
        RaiseEvent FlipHorizontalClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub btnFlipVertical_Click(sender As Object, e As EventArgs) Handles btnFlipVertical.Click
        RaiseEvent FlipVerticalClicked(Me, EventArgs.Empty)
    End Sub

    Private Sub btnMore_Click(sender As Object, e As EventArgs) Handles btnMore.Click
        RaiseEvent MoreOptionsClicked(Me, EventArgs.Empty)
    End Sub

End Class
