Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' The Model2 counterpart of Skin2: regroups each shader's primitives into groups whose matrix
''' palette holds at most 25 entries. There is one Shader entry per Model2.Shader, and UnnamedShader
''' holds primitives that have no shader.
''' </summary>
Friend Class Model3
    Public Class Shader
        Public SourceShader As Model2.Shader
        ''' <summary>
        ''' The shader the primitive groups are drawn with: the source shader.
        ''' </summary>
        Public ReadOnly Property VertexShader As Model2.Shader
            Get
                Return SourceShader
            End Get
        End Property
        Public Class PrimitiveGroup
            Public Vertices As New List(Of Model2.Mesh.Shader.Vertex)
            Public Primitives As New List(Of Model2.Mesh.Shader.Primitive)
            Public MatrixPalette As New List(Of UInt32)
            ''' <summary>
            ''' The joints of the primitive that are not yet in MatrixPalette, each once.
            ''' </summary>
            Public Function GetMatrices(ByVal [Primitive] As Model2.Mesh.Shader.Primitive) As List(Of UInt32)
                Dim Matrices As New List(Of UInt32)
                [Primitive].Vertex1.AddMatrices(MatrixPalette, Matrices)
                [Primitive].Vertex2.AddMatrices(MatrixPalette, Matrices)
                [Primitive].Vertex3.AddMatrices(MatrixPalette, Matrices)
                Return Matrices
            End Function
            Public Sub AddPrimitive(ByVal [Primitive] As Model2.Mesh.Shader.Primitive, ByVal Matrices As IList(Of UInt32))
                If Not Vertices.Contains([Primitive].Vertex1) Then Vertices.Add([Primitive].Vertex1)
                If Not Vertices.Contains([Primitive].Vertex2) Then Vertices.Add([Primitive].Vertex2)
                If Not Vertices.Contains([Primitive].Vertex3) Then Vertices.Add([Primitive].Vertex3)
                MatrixPalette.AddRange(Matrices)
                Primitives.Add([Primitive])
            End Sub
        End Class
        Public PrimitiveGroups As New List(Of PrimitiveGroup)
        Public WeightedPrimitiveGroups As New List(Of PrimitiveGroup)
        ''' <summary>
        ''' First fit: the first group whose palette plus the primitive's new matrices stays at or
        ''' under 25; a new group when none does.
        ''' </summary>
        Public Overloads Function GetPrimitiveGroup(ByVal PrimitiveGroups As List(Of PrimitiveGroup), ByVal [Primitive] As Model2.Mesh.Shader.Primitive, ByRef Matrices As List(Of UInt32)) As PrimitiveGroup
            For Each PrimitiveGroup As PrimitiveGroup In PrimitiveGroups
                Dim GroupMatrices As List(Of UInt32) = PrimitiveGroup.GetMatrices([Primitive])
                If PrimitiveGroup.MatrixPalette.Count + GroupMatrices.Count <= 25 Then
                    Matrices = GroupMatrices
                    Return PrimitiveGroup
                End If
            Next
            Dim NewPrimitiveGroup As New PrimitiveGroup
            PrimitiveGroups.Add(NewPrimitiveGroup)
            Matrices = NewPrimitiveGroup.GetMatrices([Primitive])
            Return NewPrimitiveGroup
        End Function
        ''' <summary>
        ''' Weighted primitives go to WeightedPrimitiveGroups, so weighted and unweighted primitives never
        ''' share a group.
        ''' </summary>
        Public Overloads Function GetPrimitiveGroup(ByVal [Primitive] As Model2.Mesh.Shader.Primitive, ByRef Matrices As List(Of UInt32)) As PrimitiveGroup
            If [Primitive].HasWeights() Then
                Return GetPrimitiveGroup(WeightedPrimitiveGroups, [Primitive], Matrices)
            Else
                Return GetPrimitiveGroup(PrimitiveGroups, [Primitive], Matrices)
            End If
        End Function
        Public Sub New(ByVal Shader As Model2.Shader)
            SourceShader = Shader
        End Sub
    End Class
    Public Shaders As New Dictionary(Of Model2.Shader, Shader)
    Public UnnamedShader As Shader = Nothing
    ''' <summary>
    ''' A Nothing key maps to the single UnnamedShader; every other shader gets one entry, so the same
    ''' shader's primitives from several meshes are merged.
    ''' </summary>
    Public Function GetShader(ByVal Shader As Model2.Shader) As Shader
        If Shader IsNot Nothing Then
            Dim pShader As Shader = Nothing
            If Shaders.TryGetValue(Shader, pShader) Then Return pShader
            pShader = New Shader(Shader)
            Shaders.Add(Shader, pShader)
            Return pShader
        Else
            If UnnamedShader Is Nothing Then UnnamedShader = New Shader(Nothing)
            Return UnnamedShader
        End If
    End Function
    ''' <summary>
    ''' Adds the shader's primitives to the groups of its Model3 shader. A skin's vertices must
    ''' pass CheckMatrices, which adds to Warnings; other models have no matrices, so Warnings
    ''' may be Nothing. NonOld (the mesh's kind of primitive group) does not change the grouping.
    ''' </summary>
    Public Function AddShader(ByVal Shader As Model2.Mesh.Shader, ByVal Warnings As List(Of String), ByVal Skin As Boolean, ByVal NonOld As Boolean) As Boolean
        Dim pShader2 As Model3.Shader = GetShader(Shader.ModelShader)
        For Each Primitive As Model2.Mesh.Shader.Primitive In Shader.Primitives
            If Skin AndAlso Not Primitive.CheckMatrices(Warnings) Then Return False
            Dim Matrices As List(Of UInt32) = Nothing
            Dim PrimitiveGroup As Model3.Shader.PrimitiveGroup = pShader2.GetPrimitiveGroup([Primitive], Matrices)
            PrimitiveGroup.AddPrimitive([Primitive], Matrices)
        Next
        Return True
    End Function
End Class
