' Keeps the application to a single running instance by taking a named mutex at startup and ending
' any second process that finds it already taken. It also exposes metadata of the running
' assembly.
Imports System.Windows

Class Application
    ''' <summary>
    ''' Held in a field so the mutex stays referenced while the application runs.
    ''' </summary>
    Dim mut As System.Threading.Mutex

    ' Startup,Exit und DispatcherUnhandledException-Ereignisse sind in dieser Datei anzugeben
    Private Sub Application_Startup(sender As Object, e As StartupEventArgs) Handles Me.Startup
        Dim boolCreatedNew As Boolean = False
        ' boolCreatedNew becomes True only if no mutex with this name existed yet.
        mut = New System.Threading.Mutex(True, _
                            "QualaLiaMain", _
                            boolCreatedNew)
        If boolCreatedNew = False Then
            Dim strMsg As String = ""
            strMsg += "QualaLia ist bereits gestartet."
            MessageBox.Show(strMsg, _
                               "Programm kann nicht gestartet werden.", _
                               MessageBoxButton.OK, _
                               MessageBoxImage.Exclamation)
            ' Ends this second process at once with exit code 0.
            Environment.Exit(0)
        End If
    End Sub

    <System.Diagnostics.DebuggerHidden()> _
    Friend ReadOnly Property Info() As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            ' Creates a new AssemblyInfo on each read.
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class
