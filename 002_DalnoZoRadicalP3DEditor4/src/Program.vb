Module Program
    Private Sub Main2()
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
        Dim asea As New Microsoft.VisualBasic.ApplicationServices.StartupEventArgs( _
            New System.Collections.ObjectModel.ReadOnlyCollection(Of String)(Arguments))

        ' The Startup handler is called by hand here, so it can cancel the run before MainWindow
        ' is shown.
        My.Application.MyApplication_Startup(My.Application, asea)

        ' start the application unless Cancel was specified.
        If Not asea.Cancel Then
            Main2()
        End If
    End Sub
End Module
