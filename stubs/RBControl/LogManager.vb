' Stand-in for the RBControl framework, written from the program's calls: logging. Plain
' stand-in: every call appends a line to QualaLia.log beside the program; a call whose first flag
' says so (and logInfoMessageBox always) also shows the text in a MessageBox.
Imports System.IO
Imports System.Windows

Public Class LogManager
    Private Shared Sub write(level As String, message As String, ex As Exception, show As Boolean, Optional title As String = Nothing)
        Try
            SyncLock GetType(LogManager)
                File.AppendAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "QualaLia.log"),
                                   Date.Now.ToString("yyyy-MM-dd HH:mm:ss") & " " & level & " " & message & If(ex Is Nothing, "", " | " & ex.ToString()) & Environment.NewLine)
            End SyncLock
        Catch ioError As IOException
        End Try
        If show Then MessageBox.Show(message, If(title, level))
    End Sub

    Public Shared Sub logError(ex As Exception, message As String, show As Boolean, Optional p4 As Boolean = False)
        write("Fehler", message, ex, show)
    End Sub

    Public Shared Sub logFatalError(ex As Exception, message As String, show As Boolean)
        write("Schwerer Fehler", message, ex, show)
    End Sub

    Public Shared Sub logAccessDenied(ex As Exception, message As String, show As Boolean)
        write("Zugriff verweigert", message, ex, show)
    End Sub

    Public Shared Sub logInfo(message As String, show As Boolean, Optional p3 As Boolean = False)
        write("Info", message, Nothing, show)
    End Sub

    Public Shared Sub logDebug(message As String, p2 As Boolean, Optional p3 As Object = Nothing)
        write("Debug", message, Nothing, False)
    End Sub

    Public Shared Sub logInfoMessageBox(message As String, title As String, Optional p3 As Boolean = True, Optional p4 As Boolean = True)
        write("Info", message, Nothing, True, title)
    End Sub
End Class
