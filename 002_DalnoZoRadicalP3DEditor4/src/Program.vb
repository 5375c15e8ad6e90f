Module Program
    Private Sub RunMainWindow()
        System.Windows.Forms.Application.Run(MainWindow)
    End Sub

    <STAThread()> _
    Public Sub Main(ByVal Arguments() As String)
        ' Both calls must come before any form is created, because
        ' SetCompatibleTextRenderingDefault throws once a window exists.
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        ' load the arguments into the Args collection
        ' and initiate the Startup event.
        Dim StartupArgs As New Microsoft.VisualBasic.ApplicationServices.StartupEventArgs( _
            New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(Arguments))

        ' The Startup handler is called by hand here, so it can cancel the run before MainWindow
        ' is shown.
        My.Application.MyApplication_Startup(My.Application, StartupArgs)

        ' start the application unless Cancel was specified.
        If Not StartupArgs.Cancel Then
            RunMainWindow()
        End If
    End Sub
End Module
