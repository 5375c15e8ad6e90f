Imports System.Windows.Forms

Namespace DalnoZo
    Public Module Util
        Public Function IsPowerOfTwo(Value As Integer) As Boolean
            Return Value > 0 AndAlso (Value And (Value - 1)) = 0
        End Function

        ''' <summary>
        ''' Shows a file dialogue, starting in the folder of its current file name if it has one.
        ''' </summary>
        Public Function ShowFileDialogue(Dialog As FileDialog, Optional Owner As IWin32Window = Nothing) As DialogResult
            If Not String.IsNullOrEmpty(Dialog.FileName) AndAlso String.IsNullOrEmpty(Dialog.InitialDirectory) Then
                Dialog.InitialDirectory = IO.Path.GetDirectoryName(IO.Path.GetFullPath(Dialog.FileName))
                Dialog.FileName = IO.Path.GetFileName(Dialog.FileName)
            End If
            Return Dialog.ShowDialog(Owner)
        End Function
    End Module
End Namespace
