' Splits every shader's primitives into groups whose matrix palette stays within 25 entries.
' AddShader is the entry point: it finds or creates the Skin2.Shader for a mesh shader, checks
' each primitive's matrices, picks a group through GetPrimitiveGroup, then appends the primitive
' with AddPrimitive. The matrix list handed to AddPrimitive must be the one computed against that
' same group's palette, with no other change to the group in between.
Option Strict On
Option Explicit On
Option Infer Off

''' <summary>
''' Regroups each shader's primitives into groups whose matrix palette holds at most 25 entries.
''' There is one Shader entry per Skin.Shader, and UnnamedShader holds primitives that have no shader.
''' </summary>
Friend Class Skin2
    Public Class Shader
        Public Shader As Skin.Shader
        Public Class PrimitiveGroup
            Public Vertices As New List(Of Skin.Mesh.Shader.Vertex)
            Public Primitives As New List(Of Skin.Mesh.Shader.Primitive)
            Public MatrixPalette As New List(Of UInt32)
            ''' <summary>
            ''' Callers treat this list as the entries the primitive would add: its count is added
            ''' to the palette size in the 25-entry test, and AddPrimitive appends it verbatim.
            ''' </summary>
            Public Function GetMatrices(ByVal [Primitive] As Skin.Mesh.Shader.Primitive) As List(Of UInt32)
                Dim Matrices As New List(Of UInt32)
                [Primitive].Vertex1.AddMatrices(MatrixPalette, Matrices)
                [Primitive].Vertex2.AddMatrices(MatrixPalette, Matrices)
                [Primitive].Vertex3.AddMatrices(MatrixPalette, Matrices)
                Return Matrices
            End Function
            Public Sub AddPrimitive(ByVal [Primitive] As Skin.Mesh.Shader.Primitive, ByVal Matrices As IList(Of UInt32))
                ' Vertices are stored once per group even when several primitives share them; the
                ' same vertex may still appear in other groups.
                If Not Vertices.Contains([Primitive].Vertex1) Then Vertices.Add([Primitive].Vertex1)
                If Not Vertices.Contains([Primitive].Vertex2) Then Vertices.Add([Primitive].Vertex2)
                If Not Vertices.Contains([Primitive].Vertex3) Then Vertices.Add([Primitive].Vertex3)
                ' The palette only grows, so positions of entries already present stay fixed.
                MatrixPalette.AddRange(Matrices)
                Primitives.Add([Primitive])
            End Sub
        End Class
        Public PrimitiveGroups As New List(Of PrimitiveGroup)
        Public WeightedPrimitiveGroups As New List(Of PrimitiveGroup)
        ''' <summary>
        ''' First fit: groups are tried in creation order. Example: with 23 palette entries and a
        ''' primitive needing 3 more, 26 exceeds 25, so the next group is tried.
        ''' </summary>
        Public Overloads Function GetPrimitiveGroup(ByVal PrimitiveGroups As List(Of PrimitiveGroup), ByVal [Primitive] As Skin.Mesh.Shader.Primitive, ByRef Matrices As List(Of UInt32)) As PrimitiveGroup
            For Each PrimitiveGroup As PrimitiveGroup In PrimitiveGroups
                Dim GroupMatrices As List(Of UInt32) = PrimitiveGroup.GetMatrices([Primitive])
                If PrimitiveGroup.MatrixPalette.Count + GroupMatrices.Count <= 25 Then
                    ' Matrices returns the list computed against the chosen group so the caller
                    ' can pass it straight to AddPrimitive.
                    Matrices = GroupMatrices
                    Return PrimitiveGroup
                End If
            Next
            Dim NewPrimitiveGroup As New PrimitiveGroup
            PrimitiveGroups.Add(NewPrimitiveGroup)
            ' The list is computed again because the new group's palette is empty.
            Matrices = NewPrimitiveGroup.GetMatrices([Primitive])
            Return NewPrimitiveGroup
        End Function
        ''' <summary>
        ''' Weighted primitives go to WeightedPrimitiveGroups, so weighted and unweighted primitives
        ''' never share a group.
        ''' </summary>
        Public Overloads Function GetPrimitiveGroup(ByVal [Primitive] As Skin.Mesh.Shader.Primitive, ByRef Matrices As List(Of UInt32)) As PrimitiveGroup
            If [Primitive].HasWeights() Then
                Return GetPrimitiveGroup(WeightedPrimitiveGroups, [Primitive], Matrices)
            Else
                Return GetPrimitiveGroup(PrimitiveGroups, [Primitive], Matrices)
            End If
        End Function
        Public Sub New(ByVal Shader As Skin.Shader)
            Me.Shader = Shader
        End Sub
    End Class
    ''' <summary>
    ''' One entry per Skin.Shader key, so primitives from different meshes using the same shader end
    ''' up in the same groups.
    ''' </summary>
    Public Shaders As New Dictionary(Of Skin.Shader, Shader)
    Public UnnamedShader As Shader = Nothing
    ''' <summary>
    ''' A Nothing key maps to the single UnnamedShader. Every other shader gets one entry, so repeated
    ''' calls across meshes merge primitives of the same shader.
    ''' </summary>
    Public Function GetShader(ByVal Shader As Skin.Shader) As Shader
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
    Public Function AddShader(ByVal Shader As Skin.Mesh.Shader, ByVal Warnings As List(Of String)) As Boolean
        Dim pShader2 As Skin2.Shader = GetShader(Shader.Shader)
        For Each Primitive As Skin.Mesh.Shader.Primitive In Shader.Primitives
            ' A failed check stops at that primitive and returns False, but primitives already
            ' placed stay in their groups; messages go to Warnings.
            If Not Primitive.CheckMatrices(Warnings) Then Return False
            Dim Matrices As List(Of UInt32) = Nothing
            Dim PrimitiveGroup As Skin2.Shader.PrimitiveGroup = pShader2.GetPrimitiveGroup([Primitive], Matrices)
            ' The Matrices from the call above must be used here, since they were computed against
            ' this group's palette.
            PrimitiveGroup.AddPrimitive([Primitive], Matrices)
        Next
        Return True
    End Function
End Class
