''' <summary>
''' Module pour initialiser les composants UI de l'application
''' Regroupe les fonctions de setup des toolstrips, boutons et menus
''' </summary>
Partial Module UIinitializer
#Region "MENU"

#End Region
End Module
