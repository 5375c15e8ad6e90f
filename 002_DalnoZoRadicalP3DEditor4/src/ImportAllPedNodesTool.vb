''' <summary>
''' Specialises ImportAllP3DXMLTool for PedNode chunks: it names the menu entry after the PedNode
''' type, reports the PedNode tool type, and accepts a root chunk type only when it is PedNode.
''' </summary>
Class ImportAllPedNodesTool
	Inherits ImportAllP3DXMLTool

	Public Overrides Function GetName(ByVal InContextMenu As Boolean, ByVal Chunk2 As Pure3D.Chunk) As String
		Return "Import All " & MainWindow.GetChunkTypeName(Pure3D.Chunk.Types.PedNode) & "..."
	End Function

	Public Overrides Function GetToolType() As MainWindow.ToolType
		Return MainWindow.ToolType.PedNode
	End Function

	Protected Overrides Function ShouldIncludeRootChunk(Type As Pure3D.Chunk.Types) As Boolean
		Return Type = Pure3D.Chunk.Types.PedNode
	End Function
End Class
