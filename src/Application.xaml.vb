' Shows an error box and shuts the program down at startup when another process with the same
' executable name is already running.
Imports System.Windows

Public Class Application

    Sub New()
        ' - SingleInstance application
        If Process.GetProcessesByName(Process.GetCurrentProcess.ProcessName).Length > 1 Then
            MessageBox.Show("Another instance of this program is already running", "Error", MessageBoxButton.OK, MessageBoxImage.Error)
            Application.Current.Shutdown()
        End If
    End Sub


End Class
