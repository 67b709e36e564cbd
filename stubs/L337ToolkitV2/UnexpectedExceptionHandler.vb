' Stand-in for the maker's toolkit library, which can't be had: the one class that ACC Update calls.
' It writes the application's debug file and shows the user the exceptions it is asked to show.
Imports System.IO

' The project's root namespace, L337ToolkitV2, holds the class.
Public Class UnexpectedExceptionHandler
    Private Shared FileLock As New Object
    Private DebugFile As String
    Private WriteDebug As Boolean

    Public Sub New(ByVal AppName As String, ByVal DebugEnabled As Boolean, ByVal CompanyName As String)
        ' - One debug file per application, under the company's folder
        Dim Folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), CompanyName)
        DebugFile = Path.Combine(Folder, AppName & ".log")
        WriteDebug = DebugEnabled
    End Sub

    Public Sub WriteToDebugFile(ByVal Text As String)
        If Not WriteDebug Then Exit Sub
        ' Serial-port and timer threads write at the same time
        SyncLock FileLock
            Directory.CreateDirectory(Path.GetDirectoryName(DebugFile))
            File.AppendAllText(DebugFile, Now.ToString("yyyy-MM-dd HH:mm:ss.fff") & " " & Text & Environment.NewLine)
        End SyncLock
    End Sub

    Public Sub HandleException(ByVal e As Exception, Optional ByVal Show As Boolean = True, Optional ByVal Text As String = "")
        WriteToDebugFile(Text & " " & e.ToString)
        If Show Then MsgBox(e.Message, MsgBoxStyle.Critical)
    End Sub
End Class
