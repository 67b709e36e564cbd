' Stand-in for the ACC controller (the device), which is not rebuilt: its bootloader's side of the
' protocol that TComm speaks, with the flash held in memory and written to IMAGE when a download
' completes. Run as: mono ACCController.exe DEVICE IMAGE, DEVICE being the controller's end of a
' socat pty pair.
Imports System.IO

Public Class Controller
    ' Status codes, numbered as TComm's OP_STATUS_CONSTANTS
    Private Const NO_ERRORS As Byte = 0
    Private Const INVALID_BLOCK_NUMBER As Byte = 2
    Private Const INVALID_ADDRESS As Byte = 3
    Private Const INVALID_BYTE_TOTAL As Byte = 10
    Private Const UNNOWN_COMMAND As Byte = 14
    Private Const INVALID_CHECKSUM As Byte = 15

    Private Const CMD_ID As Byte = &HA0
    Private Const ACK_ID As Byte = &H60
    Private Const OPERATION_STATUS_CMD As Byte = 6

    ' Mono's FileStream writes back what it has buffered from a read: one stream each way
    Private Input As Stream
    Private Output As Stream
    Private ImageFile As String
    Private Flash(&H7FFFF) As Byte
    Private HighestAddress As Integer = -1
    Private ByteCount As Integer
    Private SeqNo As Byte

    Public Sub New(ByVal Device As String, ByVal ImageFile As String)
        Input = New FileStream(Device, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
        Output = New FileStream(Device, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
        Me.ImageFile = ImageFile
    End Sub

    Public Shared Sub Main(ByVal Args() As String)
        Call New Controller(Args(0), Args(1)).Run()
    End Sub

    ' Answers frames until the port closes
    Public Sub Run()
        Dim Frame() As Byte = ReadFrame()
        Do While Frame IsNot Nothing
            If CheckSum(Frame) <> Frame(UBound(Frame)) Then
                SendStatus(INVALID_CHECKSUM)
            ElseIf (Frame(1) And &HF0) <> ACK_ID Then
                ' - Acknowledge, then answer with the command's status
                Send(ACK_ID + (Frame(1) And &HF), New Byte() {})
                SendStatus(Execute(Frame))
            End If
            Frame = ReadFrame()
        Loop
    End Sub

    Private Function Execute(ByVal Frame() As Byte) As Byte
        Dim DataLen As Integer = Frame.Length - 4
        Select Case Frame(2)
            Case 1 ' Prepare to Download
                ByteCount = 0
                Return NO_ERRORS
            Case 2 ' Erase Firmware
                If DataLen < 1 OrElse Frame(3) <> 0 Then Return INVALID_BLOCK_NUMBER
                For Address = &H8 To UBound(Flash)
                    If Address < &HC000 Or Address >= &H10000 Then Flash(Address) = &HFF
                Next
                Return NO_ERRORS
            Case 3 ' Firmware Data: 4 address bytes, least significant first, then the data
                If DataLen < 4 Then Return INVALID_ADDRESS
                Dim Address As Integer = BitConverter.ToInt32(Frame, 3)
                Dim Count As Integer = DataLen - 4
                If Not ((Address >= &H8 And Address + Count <= &HC000) Or
                        (Address >= &H10000 And Address + Count <= Flash.Length)) Then Return INVALID_ADDRESS
                Array.Copy(Frame, 7, Flash, Address, Count)
                ByteCount = ByteCount + Count
                HighestAddress = Math.Max(HighestAddress, Address + Count - 1)
                Return NO_ERRORS
            Case 4 ' Download Complete: the byte count, least significant first
                If DataLen < 4 OrElse BitConverter.ToInt32(Frame, 3) <> ByteCount Then Return INVALID_BYTE_TOTAL
                Using Image As New FileStream(ImageFile, FileMode.Create)
                    Image.Write(Flash, 0, HighestAddress + 1)
                End Using
                Return NO_ERRORS
            Case Else
                Return UNNOWN_COMMAND
        End Select
    End Function

    Private Sub SendStatus(ByVal Status As Byte)
        Send(CMD_ID + SeqNo, New Byte() {OPERATION_STATUS_CMD, Status})
        SeqNo = (SeqNo + 1) Mod 16
    End Sub

    ' Length, type and sequence, the rest, then the checksum
    Private Sub Send(ByVal TypeAndSeq As Byte, ByVal Rest() As Byte)
        Dim Frame(Rest.Length + 2) As Byte
        Frame(0) = Frame.Length
        Frame(1) = TypeAndSeq
        Rest.CopyTo(Frame, 2)
        Frame(UBound(Frame)) = CheckSum(Frame)
        Output.Write(Frame, 0, Frame.Length)
        Output.Flush()
    End Sub

    ' The sum of the bytes before the last, mod 256
    Private Function CheckSum(ByVal Frame() As Byte) As Byte
        Dim Sum As Integer = 0
        For i = 0 To UBound(Frame) - 1
            Sum = Sum + Frame(i)
        Next
        Return Sum Mod 256
    End Function

    ' The frame's bytes, its first byte giving their count; Nothing once the port has closed
    Private Function ReadFrame() As Byte()
        Dim Length As Integer = Input.ReadByte()
        If Length <= 0 Then Return Nothing
        Dim Frame(Length - 1) As Byte
        Frame(0) = Length
        Dim Received As Integer = 1
        Do While Received < Length
            Dim Count As Integer = Input.Read(Frame, Received, Length - Received)
            If Count = 0 Then Return Nothing
            Received = Received + Count
        Loop
        Return Frame
    End Function
End Class
