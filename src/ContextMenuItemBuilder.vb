Public Module ContextMenuItemBuilder
    ''' <summary>
    ''' Helper method to add a menu item to the context menu (extension-safe version)
    ''' </summary>
    ''' <param name="parent">The parent menu or menu item</param>
    ''' <param name="text">Menu item text</param>
    ''' <param name="action">Action to perform when clicked</param>
    ''' <param name="enabled">Whether the menu item is enabled (defaults to True)</param>
    Public Sub AddMenuItem(parent As Object, text As String, action As System.Action, Optional enabled As Boolean = True)
        ' A parent that is neither a ToolStripMenuItem nor a ContextMenuStrip gets no item and
        ' raises no error. A Nothing action leaves a clickable item that does nothing.
        Dim menuItem As ToolStripMenuItem = New ToolStripMenuItem(text)

        ' Set enabled state
        menuItem.Enabled = enabled

        ' Wire up click handler if action provided
        If action IsNot Nothing Then
            AddHandler menuItem.Click, Sub(sender, e) action()
        End If

        ' Add to parent
        If TypeOf parent Is ToolStripMenuItem Then
            CType(parent, ToolStripMenuItem).DropDownItems.Add(menuItem)
        ElseIf TypeOf parent Is ContextMenuStrip Then
            CType(parent, ContextMenuStrip).Items.Add(menuItem)
        End If
    End Sub
End Module
