' Provides a base class for menu tools that act on frontend project, screen or page chunks.
' Subclasses supply only the label and the click action, while this class fixes the tool type and
' gives constant answers for ticking, shortcuts, sub-items and enabling.
Imports DalnoZo.Radical.Pure3D

Friend MustInherit Class FrontendTool : Implements MainWindow.ITool

    Public MustOverride Function GetName(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String Implements MainWindow.ITool.GetName

    Public MustOverride Sub OnClick(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk, SubItemIndex As Integer) Implements MainWindow.ITool.OnClick

    ''' <summary>
    ''' A Nothing chunk gives False. Otherwise the three frontend kinds are checked in turn, each by
    ''' both type code and class, and any other chunk gives False.
    ''' </summary>
    Public Overridable Function IsAvailable(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As Boolean Implements MainWindow.ITool.IsAvailable
        If Chunk2 Is Nothing Then
            Return False
        End If

        If Chunk2.IsType(Pure3D.Chunk.Types.FrontendProject, GetType(FrontendProjectChunk)) Then
            Return True
        End If

        If Chunk2.IsType(Pure3D.Chunk.Types.FrontendScreen, GetType(FrontendScreenChunk)) Then
            Return True
        End If

        If Chunk2.IsType(Pure3D.Chunk.Types.FrontendPage, GetType(FrontendPageChunk)) Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Every frontend tool reports the Frontend tool type, so all of them share one tool category.
    ''' </summary>
    Public Function GetToolType() As MainWindow.ToolType Implements MainWindow.ITool.GetToolType
        Return MainWindow.ToolType.Frontend
    End Function

    Public Function ShortcutKeyDisplayString() As String Implements MainWindow.ITool.ShortcutKeyDisplayString
        Return Nothing
    End Function

    Public Sub OnKeyDown(e As System.Windows.Forms.KeyEventArgs) Implements MainWindow.ITool.OnKeyDown

    End Sub

    Public Function IsTicked(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsTicked
        Return False
    End Function

    Public Function GetSubItemNames(InContextMenu As Boolean, Chunk2 As Pure3D.Chunk) As String() Implements MainWindow.ITool.GetSubItemNames
        Return Nothing
    End Function

    Public Function IsEnabled(SubItemIndex As Integer) As Boolean Implements MainWindow.ITool.IsEnabled
        Return True
    End Function

End Class
