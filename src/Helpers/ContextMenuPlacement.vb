Imports LineBendDrawer
Namespace Global.Helpers
    ''' <summary>
    ''' Where the inspector's component context menu opens.
    ''' </summary>
    Module ContextMenuPlacement

        ''' <summary>
        ''' The mouse position in screen coordinates, as ContextMenuStrip.Show expects it.
        ''' </summary>
        Public Function GetMenuScreenLocation(form As LineBendDrawer.Form1) As Point
            Return Cursor.Position
        End Function

    End Module
End Namespace
