''' <summary>
''' Lets the user choose, for each shader of the model viewer whose texture is one of a random
''' texture's, which of that random texture's textures the viewer draws.
''' </summary>
Friend Class RandomTextures
    Inherits Form

    Public ModelChunkViewer As ModelChunkViewer
    Public ReadOnly Shaders As New List(Of ModelChunkViewer.Shader)
    Private Table As TableLayoutPanel

    Public Sub New()
        Text = "Random Textures"
        FormBorderStyle = FormBorderStyle.FixedToolWindow
        ShowInTaskbar = False
        AutoSize = True : AutoSizeMode = AutoSizeMode.GrowAndShrink
        Initialise()
    End Sub

    ''' <summary>
    ''' Empties the list, to be filled again by AddShader.
    ''' </summary>
    Public Sub Initialise()
        Shaders.Clear()
        Controls.Clear()
        Table = New TableLayoutPanel With {.ColumnCount = 2, .AutoSize = True, .Padding = New Padding(8)}
        Controls.Add(Table)
    End Sub

    ''' <summary>
    ''' Lists the shader if its texture is a random texture's; other shaders have nothing to choose.
    ''' </summary>
    Public Sub AddShader(Shader As ModelChunkViewer.Shader)
        If Shader.Texture Is Nothing OrElse Shader.Texture.ParentChunk Is Nothing OrElse Shader.Texture.ParentChunk.Type <> Chunk.Types.RandomTexture Then Return
        Dim Textures As TextureChunk() = Shader.Texture.ParentChunk.GetChildrenOfType(Of TextureChunk)(Chunk.Types.Texture)
        Dim Box As New ComboBox With {.DropDownStyle = ComboBoxStyle.DropDownList, .Width = 200}
        Box.Items.AddRange(Textures.Select(Function(Texture) Texture.Name).ToArray())
        Box.SelectedIndex = Array.IndexOf(Textures, Shader.Texture)
        AddHandler Box.SelectedIndexChanged, Sub()
                                                 Shader.Texture = Textures(Box.SelectedIndex)
                                                 ModelChunkViewer.Process()
                                             End Sub
        Table.Controls.Add(New Label With {.Text = Shader.ShaderChunk.Name & ":", .AutoSize = True, .Anchor = AnchorStyles.Left Or AnchorStyles.Top, .Margin = New Padding(3, 6, 3, 3)}, 0, Shaders.Count)
        Table.Controls.Add(Box, 1, Shaders.Count)
        Shaders.Add(Shader)
    End Sub
End Class
