' Starts the application by working out per-user data folders, hooking assembly resolution,
' loading the stored settings and passing the command line to the main window. SharedUserDataPath
' is set in the startup handler before the resolve handler is added, since that handler builds its
' extraction paths from it. Initialise loads settings, then checks the platform, then registers
' types and initialises the window; returning False cancels startup. BrowseForGame keeps the game
' path fields and the shared settings in step and tells the main window when they change.
Imports DalnoZo
Imports DalnoZo.Radical

Namespace My
  Partial Friend Class MyApplication
    Public SharedUserDataPath As String
    Public P3DEditorUserDataPath As String
    Public GamePath As String = Nothing
    Public GameEXEPath As String = Nothing


    Public Property SharedSettings As Settings
    Public Property P3DEditorSettings As Settings

    'Returns true on success
    Public Function BrowseForGame(Force As Boolean) As Boolean
      ' The user is prompted only when forced, or when the stored executable path is missing or
      ' fails validation; otherwise the current paths are kept and True is returned.
      If Force OrElse GameEXEPath Is Nothing OrElse (Not Simpsons.HitAndRun.Util.IsValidGameEXEPath(GameEXEPath)) Then
        If Not Simpsons.HitAndRun.Util.BrowseForGame(GamePath, GameEXEPath, My.Forms.MainWindow) Then Return False
        ' Both paths are saved and the window notified only after the browse call succeeds, so a
        ' failed browse returns False with nothing stored.
        My.Application.SharedSettings.Set(Nothing, "Game Path", GamePath)
        My.Application.SharedSettings.Set(Nothing, "Game EXE Path", GameEXEPath)
        My.Forms.MainWindow.OnGamePathChanged()
      End If
      Return True
    End Function

    Private Function OnAssemblyResolve(sender As Object, e As System.ResolveEventArgs) As Reflection.Assembly
      Dim Name As New System.Reflection.AssemblyName(e.Name)
      ' Satellite resource assemblies get Nothing, leaving them to the normal lookup.
      If Name.Name.EndsWith(".resources", StringComparison.InvariantCulture) Then Return Nothing

      Dim FileNames As New List(Of String)
      ' In a 64-bit process a request for "X" tries the resource "X64" before "X"; the first
      ' resource found is used.
      If IntPtr.Size = 8 Then
        FileNames.Add(Name.Name & "64") 'Try 64-bit SlimDX assembly first
      End If
      FileNames.Add(Name.Name)
      Dim FileName As String = Nothing
      Dim ResourceBytes As Byte() = Nothing
      For Each FileName In FileNames
        ' Resource keys use underscores for dots, e.g. "DalnoZo.Radical" becomes "DalnoZo_Radical".
        ResourceBytes = Resources.ResourceManager.GetObject(FileName.Replace(".", "_"))
        If ResourceBytes IsNot Nothing Then Exit For
      Next
      ' FileName is the candidate whose resource was found, or the last candidate if none was, so
      ' a 64-bit copy is cached on disk under its own name.
      Dim DllPath As String = SharedUserDataPath + System.IO.Path.DirectorySeparatorChar & FileName & ".dll"

      ' A DLL already extracted to disk wins over the embedded bytes.
      If System.IO.File.Exists(DllPath) Then Return System.Reflection.Assembly.LoadFile(DllPath)
      ' The assembly named here is never loaded from memory and always goes through the extracted
      ' file.
      If ResourceBytes IsNot Nothing AndAlso Name.Name <> "SlimDX" Then
        Try
          Return System.Reflection.Assembly.Load(ResourceBytes)
        Catch ex As Exception
          'Fall through and extract it to disk because there was an error loading it
        End Try
      End If
      If ResourceBytes Is Nothing Then
        'Don't find the assembly... let the normal load process handle things.
        Return Nothing
      End If

      System.IO.Directory.CreateDirectory(SharedUserDataPath)
      System.IO.File.WriteAllBytes(DllPath, ResourceBytes)
      Try
        Return System.Reflection.Assembly.LoadFile(DllPath)
      Catch ex2 As Exception
        'If loading the extracted assembly fails... delete
        'it and let fusion try to find it elsewhere.
        System.IO.File.Delete(DllPath)
      End Try
      Return Nothing
    End Function

    Sub InitialiseSettings()
      Dim RootSettings As Settings = New RegistrySettings("DalnoZo")
      SharedSettings = New SubSettings(RootSettings, "Meldara' Simpsons Hit & Run Tools")
      P3DEditorSettings = New SubSettings(SharedSettings, "Meldara' P3D Editor")
      GamePath = My.Application.SharedSettings.GetString(Nothing, "Game Path")
      GameEXEPath = My.Application.SharedSettings.GetString(Nothing, "Game EXE Path")
    End Sub
    Function Initialise(CommandLine As List(Of String)) As Boolean
      InitialiseSettings()

      ' Non-Windows platforms are still accepted when the Mono runtime type can be found.
      If Environment.OSVersion.Platform <> PlatformID.Win32NT AndAlso Environment.OSVersion.Platform <> PlatformID.Win32Windows AndAlso System.Type.GetType("Mono.Runtime") Is Nothing Then
        TaskMessage.Show(Nothing, TaskMessage.TaskMessageIcon.Error, TaskMessage.TaskMessageButtons.Close, "Meldara' Pure3D Editor requires a Windows environment to run.", Nothing, False, False)
        Return False
      End If

      Pure3D.AddTypes()
      My.Forms.MainWindow.Initialise(CommandLine)

      Return True
    End Function

    Public Sub MyApplication_Startup(sender As Object, e As Microsoft.VisualBasic.ApplicationServices.StartupEventArgs)
      Dim CommandLine As New List(Of String)(e.CommandLine)

      SharedUserDataPath = Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData) & System.IO.Path.DirectorySeparatorChar & "DalnoZo"
      P3DEditorUserDataPath = SharedUserDataPath & System.IO.Path.DirectorySeparatorChar & "Meldara' P3D Editor 4"

      ' The handler is added before Initialise so assemblies requested during initialisation can
      ' be resolved.
      AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf OnAssemblyResolve

      ' Cancelling here ends the application without opening the main window.
      If Not Initialise(CommandLine) Then e.Cancel = True
    End Sub

    Public ReadOnly Property OpenForms As FormCollection
      Get
        Return System.Windows.Forms.Application.OpenForms
      End Get
    End Property

    Public Function FormatVersion() As String
      Return "Scarface Test 1"
    End Function
  End Class
End Namespace
