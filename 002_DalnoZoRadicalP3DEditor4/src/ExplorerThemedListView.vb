''' <summary>
''' The list view of FrontendLanguageChunkEditor; its callers need nothing beyond a ListView.
''' </summary>
Public Class ExplorerThemedListView
    Inherits ListView
End Class
