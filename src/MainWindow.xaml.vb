' Drives a firmware update of a controller attached by serial port. On first activation, or when
' Search is clicked, PrepareComm probes each candidate port through a TComm object and leaves
' oComm on the first one whose PrepareDownload succeeds. Loaded reads the firmware image from
' resources into BinBuffer. UpdateController_Click then prepares, erases and streams the image in
' address-prefixed blocks, and finally reports the byte total. oComm, BinBuffer and max_address
' are shared between these handlers, so the update depends on Loaded and PrepareComm having run.
' CancelUpdate only sets a flag that the block loop reads.
Imports System.Math
Imports System.Windows
Imports L337ToolkitV2

Partial Public Class MainWindow


    WithEvents oComm As TComm
    ''' <summary>
    ''' Set by CancelUpdate_Click and cleared at the start of each update; the block loop checks it
    ''' before building each block.
    ''' </summary>
    Dim DownloadCanceled As Boolean
    Dim BinBuffer() As Byte
    Dim BytesToDownload As Integer
    Dim download_address As Integer
    Dim last_download_address As Integer
    Dim download_bytes As Integer
    ''' <summary>
    ''' One past the last image index, which is the image length (a 4096-byte image gives 4096); the
    ''' loop sends addresses below it.
    ''' </summary>
    Dim max_address As Integer
    Dim CommPort As String
    Dim ExHandler As UnexpectedExceptionHandler
    Dim FirstActivation As Boolean = False
    Public Enum CURRENTSTATUS
        IN_UPDATE = 0
        NOT_IN_UPDATE
    End Enum



    Private Sub ButtonExit_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ButtonExit.Click
        Try
            Application.Current.Shutdown()
        Catch ex As Exception
            ExHandler.HandleException(ex)
        End Try
    End Sub

    Private Sub CancelUpdate_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles CancelUpdate.Click
        Try
            DownloadCanceled = True
        Catch ex As Exception
            ExHandler.HandleException(ex)
        End Try
    End Sub

    Private Sub PrepareComm()
        Try
            Dim ComPorts = GetFTDIPorts()
            ' Sorts as strings, so COM10 is tried before COM3.
            Array.Sort(ComPorts)

            ' - Check which port we have a controller on
            For Each Port In ComPorts
                Dim ControllerFound As Boolean = True
                ' Each candidate gets a fresh TComm, and the previous one is closed first so only
                ' one port is held open.
                If oComm IsNot Nothing Then
                    oComm.ClosePort()
                    oComm = Nothing
                End If
                oComm = New TComm
                oComm.BaudRate = 19200
                oComm.Port = Port
                Try
                    If oComm.OpenPort() = False Then Message("Unable to open : " & Port) : ControllerFound = False
                Catch ex As Exception
                    Message("Unable to open : " & Port)
                    ControllerFound = False
                End Try
                ' Skips the PrepareDownload probe for a port that could not be opened.
                If ControllerFound = False Then GoTo NxtC
                If oComm.PrepareDownload = True Then
                    Message("Controller found on : " & Port)
                    ' Leaves the port open with oComm pointing at it; after a full scan that finds
                    ' no controller, oComm refers to the last port tried.
                    Exit Sub
                End If

NxtC:
            Next
            ' Reached when no port answers.
            Message("Unable to find a controller, Please check.")
        Catch ex As Exception
            ExHandler.HandleException(ex)
        End Try
    End Sub

    Private Sub MainWindow_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Activated
        Try
            ' Activated fires every time the window gains focus, so this flag limits the automatic
            ' port scan to the first activation.
            If FirstActivation = False Then
                PrepareComm()
                FirstActivation = True
            End If
        Catch ex As Exception

        End Try

    End Sub

    Private Sub MainWindow_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles MyBase.Loaded
        Try
            ' Created first because the other handlers report errors through it.
            ExHandler = New UnexpectedExceptionHandler("ACCUpdate", True, "Sample Systems")
            ' - Get the version
            FirmwareVersion.Content = "ACC Version: " & My.Resources.Version
            CopyRightLabel.Content = "Sample Systems © 2016"
            BinBuffer = My.Resources._511026
            BytesToDownload = UBound(BinBuffer)
            ' - Determine buffer size
            max_address = UBound(BinBuffer) + 1
        Catch ex As Exception
            ExHandler.HandleException(ex)
        End Try
    End Sub

    Private Sub UpdateController_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles UpdateController.Click
        ' 251 bytes: indexes 0 to 3 hold the address, leaving up to 247 data bytes per block.
        Dim Buffer(250) As Byte
        Dim i As Short
        Dim CurrentByte As Integer

        Try
            ' - Open port, put the controller into programming mode
            Try
                ' If PrepareComm never assigned oComm, this throws and is reported as an unopened
                ' port.
                If Me.oComm.OpenPort = False Then
                    Message("Unable to open port")
                    Exit Sub
                End If
            Catch ex As Exception
                Message("Unable to open port")
                Exit Sub
            End Try

            If oComm.PrepareDownload() = False Then
                ' - Display some sort of message
                Message("Unable to start update download")
                oComm.ClosePort()
                Exit Sub
            End If

            ' - Clear any possible earlier requests to cancel the download
            DownloadCanceled = False
            ' - Switch screens, disable any controls
            ConfigureInterface(CURRENTSTATUS.IN_UPDATE)

            If oComm.EraseFirmware = False Then
                ' - Display some sort of message
                Message("Firmware Erase operation failure - unable to continue")
                ConfigureInterface(CURRENTSTATUS.NOT_IN_UPDATE)
                Me.UpdateProgress.Value = 0
                oComm.ClosePort()
                Exit Sub
            End If

            download_address = LOWEST_APP_ADDRESS
            download_bytes = 0
            UpdateProgress.Maximum = 100
            Do While download_address < max_address

                ' - Any chance of cancellation?
                If DownloadCanceled = True Then
                    ' - Switch to previous screen, enable controls
                    Message("Firmware download operation canceled- unit state unknown.")
                    ConfigureInterface(CURRENTSTATUS.NOT_IN_UPDATE)
                    UpdateProgress.Value = 0
                    oComm.ClosePort()
                    Exit Sub
                End If

                ' - Skip bootloader code
                If download_address = BOOT_START_ADDRESS Then
                    ' Equality is enough because the inner loop stops exactly at
                    ' BOOT_START_ADDRESS.
                    download_address = HIGH_APP_BLOCK
                End If

                last_download_address = download_address
                ' - Fill lower 4 bytes of buffer () with the current address
                CurrentByte = download_address
                For i = 0 To 3
                    ' Little-endian: &H10000 is sent as 0, 0, 1, 0.
                    Buffer(i) = CurrentByte Mod 256
                    CurrentByte = CurrentByte \ 256
                Next i
                ' - Copy the next bytes into the (data) portion of the buffer
                i = 4
                ' Stopping at BOOT_START_ADDRESS keeps a block from crossing into the skipped range;
                ' e.g. a block starting at &HBF80 carries only 128 bytes, and the next pass jumps
                ' to &H10000.
                Do While i <= UBound(Buffer) And download_address < max_address And _
                        download_address <> BOOT_START_ADDRESS
                    ' i ends as the block length, 4 address bytes plus the data copied, while
                    ' download_bytes counts data bytes only.
                    Buffer(i) = BinBuffer(download_address)
                    i = i + 1
                    download_address = download_address + 1
                    download_bytes = download_bytes + 1
                Loop

                ' - Update our progress
                UpdateProgress.Value = CInt((100 * download_address) / max_address)

                ' With max_address 131072 and download_address 65536, the value is 50, shown as
                ' 50%; odd percentages skip the status text.
                If UpdateProgress.Value Mod 2 = 0 Then
                    Message("Updating Controller (" & Format(UpdateProgress.Value / 100, "0%") & " complete)")
                End If

                ' Because (i) is wrapped in parentheses, WriteFirmware receives a copy of the
                ' length even if its parameter is ByRef.
                If oComm.WriteFirmware((i), Buffer) = False Then
                    MsgBox("Firmware write operation failed.", MsgBoxStyle.Critical, _
                              "Flash Error")
                    Message("Firmware write operation failed.")
                    ConfigureInterface(CURRENTSTATUS.NOT_IN_UPDATE)
                    UpdateProgress.Value = 0
                    oComm.ClosePort()
                    Exit Sub
                End If

            Loop
            ' Reached only after every block below max_address was written.
            Message("Firmware Write Complete.")

            ' - Notify controller that we're done with this dance
            If oComm.FirmwareDownloadComplete(download_bytes) = False Then
                ' A failed completion still falls through to close the port and reset the progress
                ' bar.
                MsgBox("Unable to complete the download", MsgBoxStyle.Critical)
                ConfigureInterface(CURRENTSTATUS.NOT_IN_UPDATE)
            End If

            ' - completely close the port again
            oComm.ClosePort()
            UpdateProgress.Value = 0

            ConfigureInterface(CURRENTSTATUS.NOT_IN_UPDATE)

        Catch ex As Exception
            ' Any exception during the update restores the idle screen, reports the error and then
            ' closes the port.
            UpdateProgress.Value = 0
            ConfigureInterface(CURRENTSTATUS.NOT_IN_UPDATE)
            ExHandler.HandleException(ex)
            oComm.ClosePort()
        End Try
    End Sub

    Private Sub oComm_Message(ByRef Msg As String) Handles oComm.Message
        Try
            ' Shows the progress text from TComm in the status label; display errors are ignored.
            UpdateStatus.Content = Msg
        Catch ex As Exception

        End Try

    End Sub
    ''' <summary>
    ''' Unlike oComm_Message, this lets display exceptions reach the caller.
    ''' </summary>
    Private Sub Message(ByRef Msg As String)
        UpdateStatus.Content = Msg
    End Sub

    Private Sub SearchController_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles SearchController.Click
        Try
            PrepareComm()
        Catch ex As Exception
            ExHandler.HandleException(ex)
        End Try

    End Sub

    Private Sub ViewHelpFile_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles ViewHelpFile.Click

        Dim Help As New HelpFile
        ' Modal: the main window is blocked until the help window closes.
        Help.ShowDialog()
    End Sub

    Private Sub ConfigureInterface(ByVal IsUpdating As CURRENTSTATUS)
        Try
            ' During an update, Cancel replaces the Update button, and Exit, Search and Help are
            ' disabled. The integers 0 and 1 convert to False and True.
            If IsUpdating = CURRENTSTATUS.IN_UPDATE Then
                UpdateController.Visibility = Visibility.Hidden
                CancelUpdate.Visibility = Visibility.Visible
                ViewHelpFile.IsEnabled = 0
                ButtonExit.IsEnabled = 0
                SearchController.IsEnabled = 0
            Else
                UpdateController.Visibility = Visibility.Visible
                CancelUpdate.Visibility = Visibility.Hidden
                ViewHelpFile.IsEnabled = 1
                ButtonExit.IsEnabled = 1
                SearchController.IsEnabled = 1
            End If
        Catch ex As Exception

        End Try

    End Sub
End Class
