Imports DalnoZo.Radical.Pure3D

Namespace DalnoZo.Radical.Simpsons.HitAndRun
    Partial Public Module Util
        ''' <summary>
        ''' A character: its skeleton, its composite drawable (named after the skeleton with "_h")
        ''' and its multi controller (named like the skeleton); the skeleton and the controller
        ''' may be missing.
        ''' </summary>
        Public Class Character
            Public Name As String
            Public SkeletonChunk As SkeletonChunk
            Public CompositeDrawableChunk As CompositeDrawableChunk
            Public MultiControllerChunk As MultiControllerChunk
        End Class

        ''' <summary>
        ''' A pickup: its composite drawable and the multi controller named after it with
        ''' "_controller".
        ''' </summary>
        Public Class Pickup
            Public Name As String
            Public CompositeDrawableChunk As CompositeDrawableChunk
            Public MultiControllerChunk As MultiControllerChunk
        End Class

        ''' <summary>
        ''' A car: a composite drawable named like its skeleton.
        ''' </summary>
        Public Class Car
            Public Name As String
        End Class

        ''' <summary>
        ''' The names known for the hashes of the game's strings, by hash; a hash missing here is
        ''' shown in hex. No names are known until some are added.
        ''' </summary>
        Public ReadOnly TextEntries As New Dictionary(Of UInt32, TextEntry)

        Public Class TextEntry
            Public Name As String
        End Class

        Private Function GetNamedChild(Of T As NamedChunk)(Chunk As Chunk, Name As String) As T
            Return Chunk.Children.OfType(Of T)().FirstOrDefault(Function(Child) Child.Name = Name)
        End Function

        ''' <summary>
        ''' The characters among Chunk's children (none for Nothing), in the order of their
        ''' composite drawables.
        ''' </summary>
        Public Function LoadCharacters(Chunk As Chunk) As Character()
            If Chunk Is Nothing Then Return {}
            Return Chunk.Children.OfType(Of CompositeDrawableChunk)().Where(Function(Drawable) Drawable.Name = Drawable.SkeletonName & "_h").Select(Function(Drawable) New Character With {
                .Name = Drawable.SkeletonName,
                .SkeletonChunk = GetNamedChild(Of SkeletonChunk)(Chunk, Drawable.SkeletonName),
                .CompositeDrawableChunk = Drawable,
                .MultiControllerChunk = GetNamedChild(Of MultiControllerChunk)(Chunk, Drawable.SkeletonName)}).ToArray()
        End Function

        ''' <summary>
        ''' The pickups among Chunk's children (none for Nothing), in the order of their composite
        ''' drawables.
        ''' </summary>
        Public Function LoadPickups(Chunk As Chunk) As Pickup()
            If Chunk Is Nothing Then Return {}
            Return Chunk.Children.OfType(Of CompositeDrawableChunk)().Select(Function(Drawable) New Pickup With {
                .Name = Drawable.Name,
                .CompositeDrawableChunk = Drawable,
                .MultiControllerChunk = GetNamedChild(Of MultiControllerChunk)(Chunk, Drawable.Name & "_controller")}).Where(Function(Pickup) Pickup.MultiControllerChunk IsNot Nothing).ToArray()
        End Function

        Public Function LoadCars(Chunk As Chunk) As Car()
            If Chunk Is Nothing Then Return {}
            Return Chunk.Children.OfType(Of CompositeDrawableChunk)().Where(Function(Drawable) Drawable.Name = Drawable.SkeletonName).Select(Function(Drawable) New Car With {.Name = Drawable.Name}).ToArray()
        End Function
    End Module
End Namespace
