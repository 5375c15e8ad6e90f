' Stand-in for Windows' file browser (explorer.exe), which these machines lack. Found on the PATH
' and started as "explorer.exe /select,<file>" (or "explorer.exe <folder>"), it records the folder
' and the selected file it was asked to show: it prints them and adds them, tab-separated, as a
' line to explorer.txt in the temp folder.
Imports System.IO

Module Explorer
    Sub Main(Arguments As String())
        Dim Argument As String = String.Join(" ", Arguments)
        Dim Folder As String = Argument, Selected As String = ""
        If Argument.StartsWith("/select,", StringComparison.OrdinalIgnoreCase) Then
            Selected = Argument.Substring(8).Trim(""""c)
            Folder = Path.GetDirectoryName(Selected)
        End If
        Console.WriteLine("Showing " & Folder & If(Selected = "", "", " with " & Selected & " selected"))
        File.AppendAllText(Path.Combine(Path.GetTempPath(), "explorer.txt"), Folder & vbTab & Selected & Environment.NewLine)
    End Sub
End Module
