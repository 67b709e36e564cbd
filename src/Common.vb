' Shared helpers for the updater: address constants used by the download loop, an address-record
' type, a registry scan for candidate serial ports, and a DoEvents routine. DoEvents and ExitFrame
' work together through the single reused exitFrameCallback delegate.
Imports System.Windows.Threading
Imports System.Windows

Module Common

    Public Const HIGH_BYTE_MASK As Integer = &HFF00
    Public Const LOW_BYTE_MASK As Integer = &HFF
    Public Const SHIFT_BYTE_RIGHT As Integer = &HFF
    Public Const START_ADDRESS_HIGH As Integer = &H8
    Public Const START_ADDRESS_LOW As Integer = &H0
    Public Const ERASE_ALL_ROWS As Integer = &HFFFF
    Public Const COMMAND_FAILURE As Integer = &HFF
    Public Const EE_DEC_NUMH As Integer = &H0
    Public Const EE_VDEC_NUM As Integer = &H2
    ''' <summary>
    ''' Downloads start here, so image bytes 0 through 7 are never sent.
    ''' </summary>
    Public Const LOWEST_APP_ADDRESS As Short = &H8
    ''' <summary>
    ''' Downloads jump from this address to HIGH_APP_BLOCK, skipping image bytes &amp;HC000 through
    ''' &amp;HFFFF.
    ''' </summary>
    Public Const BOOT_START_ADDRESS As Integer = &HC000
    Public Const HIGH_APP_BLOCK As Integer = &H10000
    Public Const MAX_CODE_SIZE As Integer = &H80000


    ''' <summary>
    ''' One delegate shared by every DoEvents call to end its nested frame.
    ''' </summary>
    Private exitFrameCallback As DispatcherOperationCallback = New DispatcherOperationCallback(AddressOf ExitFrame)


    Public Const FILE_SHARE_READ As Integer = &H1
    Public Const FILE_SHARE_WRITE As Integer = &H2
    Public Const OPEN_EXISTING As Short = 3
    Public Const FILE_ATTRIBUTE_NORMAL As Integer = &H80

    ''' <summary>
    ''' data stays Nothing until Initialize allocates its 16 bytes, indexes 0 to 15.
    ''' </summary>
    Public Structure THex32DataRecord
        Public DataBytes As Byte
        Public OffsetHigh As Byte
        Public OffsetLow As Byte
        Public AddressHigh As Byte
        Public AddressLow As Byte
        <VBFixedArray(15)> Public data() As Byte
        Public CS As Byte
        Public Sub Initialize()
            ReDim data(15)
        End Sub
    End Structure

    ''' <summary>
    ''' Combines the bytes from high to low. For example, OffsetLow 1, AddressHigh &amp;H20 and
    ''' AddressLow &amp;H10 give 65536 + 8192 + 16 = 73744. CInt overflows when OffsetHigh is 128 or
    ''' more.
    ''' </summary>
    Public Function ExtAddress(ByRef dr As THex32DataRecord) As Integer
        On Error GoTo Errhandler
        ' - Generate an extended address from a Hex32DataRecord
        ExtAddress = CInt((CDbl(dr.OffsetHigh) * 16777216) + _
                    (CDbl(dr.OffsetLow) * 65536) + CDbl(dr.AddressHigh) * 256 + _
                    CDbl(dr.AddressLow))
        Exit Function
Errhandler:
        ' Any error is raised again to the caller with its original number, source and
        ' description.
        Err.Raise(Err.Number, Err.Source, Err.Description)
    End Function

    Public Function GetFTDIPorts() As String()
        Dim ComPorts As New List(Of String)
        Try
            ' The value data under this key are port names, and only entries whose value name
            ' contains \Device\VCP are kept.
            Dim reg = My.Computer.Registry.LocalMachine.OpenSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
            ' - Copy the FTDI Ports from the registry
            Dim name As String
            For Each name In reg.GetValueNames()
                If name.Contains("\Device\VCP") Then
                    ComPorts.Add(reg.GetValue(name).ToString)

                End If

            Next
            reg.Close()
        Catch ex As Exception

        Finally
            ' Runs even after an exception, such as a missing key, so callers get the ports found
            ' so far or an empty array.
            GetFTDIPorts = ComPorts.ToArray
        End Try

    End Function

    Public Sub DoEvents()
        ' - Pseudo-pumps messages for responsiveness
        Dim frame = New DispatcherFrame()
        ' Queues ExitFrame at Background priority, so the nested frame processes higher-priority
        ' pending work such as input and rendering before it ends.
        Dim op As DispatcherOperation = Dispatcher.CurrentDispatcher.BeginInvoke _
        (DispatcherPriority.Background, exitFrameCallback, frame)
        Dispatcher.PushFrame(frame)
        If op.Status <> DispatcherOperationStatus.Completed Then op.Abort()
    End Sub

    Private Function ExitFrame(ByVal state As Object) As Object
        Dim f As DispatcherFrame = TryCast(state, DispatcherFrame)
        f.Continue = False
        Return Nothing
    End Function

End Module
