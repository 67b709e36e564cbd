' Drives a firmware download to a controller over a serial port, using checksummed frames with
' sequence numbers and acknowledgements. Each public command builds a frame into OutputBuffer with
' BuildCommand, writes it with Send, and then blocks in WaitForResponse until the controller has
' acknowledged it and returned an error-free status command. Incoming bytes arrive through the
' port's DataReceived event. ReceiveByte assembles them into frames and ParseReceiveBuffer decodes
' them, setting flags that WaitForResponse polls. A timer marks each timeout and counts retries,
' and the waiting loop resends OutputBuffer until the retry limit is reached. Only one command can
' be in flight at a time, because the flags, buffers and counters are single shared fields.
Option Strict Off
Option Explicit On

Imports System.IO.Ports
Imports System.Timers
Imports L337ToolkitV2

Friend Class TComm
   ''' <summary>
   ''' Its DataReceived event runs on a thread other than the caller's, so the receive flags are
   ''' written there while WaitForResponse polls them.
   ''' </summary>
   Private WithEvents ComPort As New SerialPort
   ''' <summary>
   ''' With no synchronizing object set, Elapsed fires on a pool thread; ReceiveReset sets its
   ''' interval again before every send.
   ''' </summary>
   Private WithEvents ReceiveTimer As New Timers.Timer
   Public Event Message(ByRef Msg As String)
   ''' <summary>
   ''' The port gets this value only when OpenPort configures it, so a change made while the port is
   ''' open has no effect until the port is closed and reopened.
   ''' </summary>
   Private m_iBaudRate As Short
   Private m_Port As String
   Private ExHandler As New UnexpectedExceptionHandler("TComm", True, "Sample Manufacturing")
   ''' <summary>
   ''' While True, ReceiveReset shortens the timeout to 500 ms; PrepareDownload sets it only for its
   ''' own exchange.
   ''' </summary>
   Private IsPreparing As Boolean = False
   ''' <summary>
   ''' Used as an upper bound when dimensioning, so RcvBuffer and each read chunk hold 65 bytes.
   ''' </summary>
   Private Const RECEIVE_BUFFER_SIZE As Short = 64
   ''' <summary>
   ''' Number of timeouts that end a wait; see WaitForResponse for the resulting two resends.
   ''' </summary>
   Private Const MAX_RETRIES As Short = 3
   ''' <summary>
   ''' BuildCommand counts the size and type bytes with this, and the trailing checksum byte with
   ''' CS_SIZE.
   ''' </summary>
   Private Const PREAMBLE_SIZE As Short = 2
   Private Const CS_SIZE As Short = 1

   ''' <summary>
   ''' The second byte of each frame holds one of the three IDs in its upper nibble and a sequence
   ''' number 0 to 15 in its lower nibble; the masks split them, so 0xA3 is a command with sequence
   ''' 3.
   ''' </summary>
   Public Enum SERIAL_PROTOCOL_VALUES ' ACC Serial Protocol values
      CMD_ID = &HA0              ' Command ID
      RETRANSMISSION_ID = &HB0   ' Retransmission ID
      ACK_ID = &H60              ' Acknowledgement ID
      SEQ_NUM_MASK = &HF         ' Sequence Number mask      
      CMD_MASK = &HF0            ' Command ID or Acknowledgemnet ID mask
   End Enum

   ''' <summary>
   ''' Kept between sends so that a timeout retry retransmits the identical frame, sequence number
   ''' included.
   ''' </summary>
   Private OutputBuffer() As Byte ' Data buffer to be transmitted
   Private RcvBuffer() As Byte
   ''' <summary>
   ''' Zero means the next byte received is the size byte of a new frame.
   ''' </summary>
   Private RcvCount As Short ' Index into receive buffer
   ''' <summary>
   ''' The timer increments it on each timeout, and WaitForResponse resets it to zero whenever it
   ''' returns normally.
   ''' </summary>
   Private RetryCount As Short ' Command retry count
   Private ReceiveTimeout As Boolean
   Private DataReceived As Boolean
   Private ACKReceived As Boolean
   Private CMDReceived As Boolean
   Private CommandError As Boolean
   ''' <summary>
   ''' BuildCommand uses this value and then advances it; PrepareDownload resets it to zero.
   ''' </summary>
   Private SeqNo As Byte

   ''' <summary>
   ''' Byte offsets within a frame: size at 0, type and sequence at 1, command code at 2, then any
   ''' data, then one checksum byte.
   ''' </summary>
   Private Const COMMAND_TYPE As Short = 1
   Private Const COMMAND_BYTE As Short = 2
   Private Const SIZE_BYTE As Short = 0

   ''' <summary>
   ''' Command codes placed in the third byte of an outgoing frame.
   ''' </summary>
   Private Const PREPARE_TO_DOWNLOAD_CMD As Integer = &H1I
   Private Const ERASE_FIRMWARE_CMD As Integer = &H2I
   Private Const FIRMWARE_DATA_CMD As Integer = &H3I
   Private Const DOWNLOAD_COMPLETE_CMD As Integer = &H4I
   Private Const OPERATION_STATUS_CMD As Integer = &H6I
   Private Const VERIFY_FIRMWARE_CMD As Integer = &H7I
   Private Const MEMORY_READ_REQUEST As Integer = &H8I
   Private Const MEMORY_READ_RESPONSE As Integer = &H9I
   Private Const MEMORY_WRITE_CMD As Integer = &HAI

   Private Const APPLICATION_BLOCK As Integer = &H0I
   Private Const BOOT_BLOCK As Integer = &H1I
    Private Const MAX_READ_LEN As Integer = &H80I

   Private Const ONBOARD_EEPROM As Short = 0
   Private Const EXTERNAL_EEPROM As Short = 1
   Private Const EXTERNAL_RAM As Short = 2

    ''' <summary>
    ''' Values are consecutive from zero and arrive as the second byte of an operation status
    ''' command; NUM_OP_STATUS is their count and bounds lookups.
    ''' </summary>
    Enum OP_STATUS_CONSTANTS As Integer
      NO_ERRORS = 0
      INVALID_COMMAND
      INVALID_BLOCK_NUMBER
      INVALID_ADDRESS
      ONBOARD_APP_ERASE_FAILED
      ONBOARD_RESET_ERASE_FAILED
      EXTERNAL_FLASH_ERASE_FAILED
      ONBOARD_FLASH_PRG_FAILED
      EXTERNAL_FLASH_PRG_FAILED
      EEPROM_APP_PROGRAMMING_FAILED
      INVALID_BYTE_TOTAL
      FLASH_CHECKSUM_BLOCK_FAILED
      EEPROM_DATA_PROGRAMMING_FAILED
      ERROR_IN_COMMAND
      UNNOWN_COMMAND
      INVALID_CHECKSUM
      INVALID_ADDRESS_RANGE
      VERIFY_FAILED
      NUM_OP_STATUS
   End Enum

   ''' <summary>
   ''' Indexed directly by the received status byte, so the enum order has to match the controller's
   ''' codes.
   ''' </summary>
   Private StatusMessage(OP_STATUS_CONSTANTS.NUM_OP_STATUS) As String

   ''' <summary>
   ''' Sets the default 5 second receive timeout and fills the status text table; OpenPort
   ''' configures the port itself later.
   ''' </summary>
   Public Sub New()
      Try
         Me.ReceiveTimer.Interval = 5000.0#
         Me.StatusMessage(OP_STATUS_CONSTANTS.NO_ERRORS) = "No Errors"
         Me.StatusMessage(OP_STATUS_CONSTANTS.INVALID_COMMAND) = "Invalid Command"
         Me.StatusMessage(OP_STATUS_CONSTANTS.INVALID_BLOCK_NUMBER) = "Invalid Block Number"
         Me.StatusMessage(OP_STATUS_CONSTANTS.INVALID_ADDRESS) = "Invalid Address"
         Me.StatusMessage(OP_STATUS_CONSTANTS.ONBOARD_APP_ERASE_FAILED) = "Onboard Flash Erase Failed"
         Me.StatusMessage(OP_STATUS_CONSTANTS.ONBOARD_RESET_ERASE_FAILED) = "Onboard Reset Erase Failed"
         Me.StatusMessage(OP_STATUS_CONSTANTS.EXTERNAL_FLASH_ERASE_FAILED) = "External Flash Erase Failed"
         Me.StatusMessage(OP_STATUS_CONSTANTS.ONBOARD_FLASH_PRG_FAILED) = "Onboard Flash Programming Failed"
         Me.StatusMessage(OP_STATUS_CONSTANTS.EXTERNAL_FLASH_PRG_FAILED) = "External Flash Programming Failed"
         Me.StatusMessage(OP_STATUS_CONSTANTS.EEPROM_APP_PROGRAMMING_FAILED) = "EEPROM Application Programming Failed"
         Me.StatusMessage(OP_STATUS_CONSTANTS.INVALID_BYTE_TOTAL) = "Invalid Byte Count"
         Me.StatusMessage(OP_STATUS_CONSTANTS.FLASH_CHECKSUM_BLOCK_FAILED) = "Flash Checksum Failed"
         Me.StatusMessage(OP_STATUS_CONSTANTS.EEPROM_DATA_PROGRAMMING_FAILED) = "EEPROM Data Programming Failed"
         Me.StatusMessage(OP_STATUS_CONSTANTS.ERROR_IN_COMMAND) = "Error in Command"
         Me.StatusMessage(OP_STATUS_CONSTANTS.UNNOWN_COMMAND) = "Unknown Command"
         Me.StatusMessage(OP_STATUS_CONSTANTS.INVALID_CHECKSUM) = "Invalid Checksum"
         Me.StatusMessage(OP_STATUS_CONSTANTS.INVALID_ADDRESS_RANGE) = "Invalid Address Range"
         Me.StatusMessage(OP_STATUS_CONSTANTS.VERIFY_FAILED) = "Firmware Verify Failed"
         RaiseEvent Message("Communications initialized.")
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
      End Try
   End Sub

   Property BaudRate() As Short
      Get
         BaudRate = Me.m_iBaudRate
      End Get
      Set(ByVal Value As Short)
         Me.m_iBaudRate = Value
      End Set
   End Property

   Property Port() As String
      Get
         Port = Me.m_Port
      End Get
      Set(ByVal Value As String)
         Me.m_Port = Value
         ' The name goes to the SerialPort at once, as well as into m_Port; SerialPort refuses a
         ' new name while it is open.
         Me.ComPort.PortName = Value
      End Set
   End Property

   Public Function OpenPort() As Boolean
      Try
         ' See if the port is already open.
         If Me.ComPort.IsOpen Then
            Me.ExHandler.WriteToDebugFile(Me.m_Port & " is already open")
            OpenPort = True
            Exit Function
         End If
         ' Set up the serial port.
         With Me.ComPort
            .BaudRate = Me.m_iBaudRate
            .Parity = Parity.None
            .DataBits = 8
            .StopBits = StopBits.One
            .PortName = Me.m_Port
            .Handshake = Handshake.None
            .DiscardNull = False ' Otherwise the MSComm control loses sync
            .ReceivedBytesThreshold = 1 ' Trigger event on each byte
            .DtrEnable = True
            .RtsEnable = True
         End With
      Catch e As Exception
         Me.ExHandler.HandleException(e, True, "")
         OpenPort = False
         Exit Function
      End Try

      ' Open the port.
      Try
         ' A failure to open, for example a port that is busy or absent, is only logged to the
         ' debug file and returns False; setup errors above go through the exception handler
         ' instead.
         Me.ComPort.Open()
      Catch e As Exception
         Me.ExHandler.WriteToDebugFile("unable to open : " & Me.m_Port)
         OpenPort = False
         Exit Function
      End Try
      RaiseEvent Message("Comm Port " & Me.m_Port & " opened")
      OpenPort = True
   End Function

   Public Function ClosePort() As Boolean
      Try
         If Me.ComPort.IsOpen Then ' *not* if m_bOpen!
            Me.ComPort.Close()
         End If
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
         ClosePort = False
         Exit Function
      End Try
      ClosePort = True
   End Function

   Private Sub ComPort_DataReceived(ByVal sender As Object, ByVal e As System.IO.Ports.SerialDataReceivedEventArgs) Handles ComPort.DataReceived
      Try
         ' Drains all buffered input and feeds each byte to the frame assembler in arrival order.
         ' DataReceived is set only after a whole chunk is processed, so the flags WaitForResponse
         ' reads already reflect any frames completed in that chunk.
         While Me.ComPort.BytesToRead > 0
            Dim RcvBytes(RECEIVE_BUFFER_SIZE) As Byte
            Dim i As Integer
            Dim BytesRead As Integer = Me.ComPort.Read(RcvBytes, 0, Me.ComPort.BytesToRead)
            If BytesRead > 0 Then
               For i = 0 To (BytesRead - 1)
                  Me.ReceiveByte(RcvBytes(i))
               Next
               Me.DataReceived = True
            End If
         End While
      Catch e1 As Exception
         Me.ExHandler.HandleException(e1, False, "")
         Me.DataReceived = False
      End Try
   End Sub

   ''' <summary>
   ''' Running sum of the frame bytes, compared with the frame's last byte.
   ''' </summary>
   Private CheckSum As Short ' Short to detect overflow condition
   ''' <summary>
   ''' Index of the checksum byte, which is the frame's size byte minus one.
   ''' </summary>
   Private ExpectedByteCount As Short

   ''' <summary>
   ''' Assembles one frame from the byte stream: the first byte gives the total frame length, the
   ''' bytes before the last are summed modulo 256, and the last byte has to equal that sum. For the
   ''' acknowledgement 03 65 68, the expected index is 2 and 3 + 0x65 = 0x68 matches, so the frame
   ''' is parsed.
   ''' </summary>
   Private Sub ReceiveByte(ByRef RcvByte As Byte)
      Try
         If Me.RcvCount = 0 Then ' Start checksum
            Me.CheckSum = RcvByte
            ' ReceiveReset allocates RcvBuffer, so bytes can be stored only after a Send has run.
            Me.RcvBuffer(Me.RcvCount) = RcvByte
            Me.ExpectedByteCount = RcvByte - 1
            Me.RcvCount = Me.RcvCount + 1
         ElseIf Me.RcvCount < Me.ExpectedByteCount Then ' Everything but last byte 
            Me.CheckSum = (Me.CheckSum + RcvByte) Mod 256
            Me.RcvBuffer(Me.RcvCount) = RcvByte
            Me.RcvCount = Me.RcvCount + 1
         ElseIf Me.RcvCount = Me.ExpectedByteCount Then
            Me.RcvBuffer(Me.RcvCount) = RcvByte
            If RcvByte = Me.CheckSum Then
               Me.ParseReceiveBuffer()
            Else
               RaiseEvent Message("Receive Buffer Checksum Error")
            End If
            ' Resetting the count after both a good and a bad checksum makes the next byte start a
            ' new frame; a bad frame is dropped once the message is raised.
            Me.RcvCount = 0
         Else
            ' Reached when the size byte is 0 or 1, which puts the expected index below the count
            ' already reached.
            RaiseEvent Message("Receive buffer overflow")
         End If
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
      End Try
   End Sub

   ''' <summary>
   ''' Splits the type byte into ID and sequence, and copies the command code, the data and the
   ''' trailing checksum into CmdBuffer. The status frame 05 A2 06 00 AD gives ID 0xA0, sequence 2,
   ''' DataLen 2 and CmdBuffer 06 00 AD. Frames with any other ID are ignored.
   ''' </summary>
   Private Sub ParseReceiveBuffer()
      Dim i As Short
      Dim ValueID As Byte
      Dim SequenceNumber As Byte
      Dim DataLen As Byte ' # of Data bytes (zero to 32)
      Dim CmdBuffer() As Byte
      Try
         ValueID = Me.RcvBuffer(COMMAND_TYPE) And SERIAL_PROTOCOL_VALUES.CMD_MASK
         SequenceNumber = Me.RcvBuffer(COMMAND_TYPE) And SERIAL_PROTOCOL_VALUES.SEQ_NUM_MASK
         DataLen = Me.RcvBuffer(SIZE_BYTE) - 3 ' Data length  i.e. message length - three header bytes
         ReDim CmdBuffer(Me.RcvBuffer(SIZE_BYTE) - 1)
         Select Case ValueID
            Case SERIAL_PROTOCOL_VALUES.ACK_ID
               Me.ACKReceived = True
               ' Re-enables the receive timer, which a timeout may have stopped, so the wait for
               ' the status command still has a timeout.
               Me.ReceiveTimer.Enabled = True
            Case SERIAL_PROTOCOL_VALUES.RETRANSMISSION_ID
               Me.CMDReceived = True
               ' A retransmitted command is always acknowledged, but its content is processed only
               ' if its sequence number differs from the last new command's, so a repeat of one
               ' already handled does not set the status again.
               SendAcknowledgement(SequenceNumber)
               If SequenceNumber <> Me.RxSeqNo Then
                  For i = 0 To DataLen
                     CmdBuffer(i) = Me.RcvBuffer(i + COMMAND_BYTE)
                  Next
                  Me.ProcessCommand(CmdBuffer, DataLen)
               End If
            Case SERIAL_PROTOCOL_VALUES.CMD_ID
               Me.CMDReceived = True
               ' A new command's sequence number is saved for spotting retransmissions, and its
               ' acknowledgement goes out only after it has been processed.
               Me.RxSeqNo = SequenceNumber
               For i = 0 To DataLen
                  CmdBuffer(i) = Me.RcvBuffer(i + COMMAND_BYTE)
               Next
               Me.ProcessCommand(CmdBuffer, DataLen)
               SendAcknowledgement(SequenceNumber)
         End Select
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
      End Try
   End Sub

   ''' <summary>
   ''' The first transmission and every retry pass through here. ReceiveReset clears the receive
   ''' state and restarts the timer before the write, so the reply is matched only to this
   ''' transmission.
   ''' </summary>
   Private Function Send() As Boolean
      Try
         Send = True ' Start with optimism
         If Not Me.ComPort.IsOpen Then
            RaiseEvent Message("Comm Port is not open.")
            Send = False
            Exit Function
         End If
         Me.ReceiveReset()
         Me.ComPort.Write(Me.OutputBuffer, 0, Me.OutputBuffer.Length)
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
         Send = False
      End Try
   End Function

   Private RxSeqNo As Byte

   ''' <summary>
   ''' Polls the shared flags, calling DoEvents on each pass, until it succeeds, reaches the retry
   ''' limit or fails a resend. With the 5 second timeout, the first timeout resends at RetryCount 1
   ''' and the second at 2, and the third reaches MAX_RETRIES. The wait therefore gives up after
   ''' about 15 seconds and two retransmissions, or about 1.5 seconds while preparing.
   ''' </summary>
   Private Function WaitForResponse(ByVal CommandID As Byte, ByRef Msg As String) As Boolean
      Try
         While True
            If Me.RetryCount = MAX_RETRIES Then
               WaitForResponse = False
               Me.RetryCount = 0
               Me.ReceiveTimer.Enabled = False
               RaiseEvent Message("Timeout waiting for response")
               Exit Function
            ElseIf Me.RetryCount <= MAX_RETRIES And Me.ReceiveTimeout Then
               If Not (Send()) Then
                  RaiseEvent Message("Retry of previous command failed")
                  WaitForResponse = False
                  Me.RetryCount = 0
                  Me.ReceiveTimer.Enabled = False
                  Exit Function
               End If
            End If
            If Me.DataReceived Then
               ' Success needs both the acknowledgement and the controller's status command, with
               ' no error. An error status does not end the wait: the command is resent on each
               ' timeout until the retry limit. DataReceived is cleared before the flags are read,
               ' so a frame that arrives meanwhile sets it again and is checked on the next pass.
               Me.DataReceived = False
               If (Me.ACKReceived And Me.CMDReceived) And Not Me.CommandError Then
                  WaitForResponse = True
                  Me.RetryCount = 0
                  Me.ReceiveTimer.Enabled = False
                  Exit Function
               End If
               ' Reset for the next round
            End If
            Common.DoEvents()

         End While
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
         WaitForResponse = False
         Exit Function
      End Try
   End Function

   Private Sub SendAcknowledgement(ByRef SeqNo As Byte)
      ' Three bytes: length 3, ACK ID plus sequence, and the sum of those two as checksum, so
      ' sequence 5 gives 03 65 68.
      Dim AckBuffer(2) As Byte
      Try
         AckBuffer(SIZE_BYTE) = 3 ' 3 byte total length
         AckBuffer(COMMAND_TYPE) = SERIAL_PROTOCOL_VALUES.ACK_ID + SeqNo
         AckBuffer(COMMAND_BYTE) = AckBuffer(COMMAND_TYPE) + AckBuffer(SIZE_BYTE)
         Me.ComPort.Write(AckBuffer, 0, AckBuffer.Length)
       Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
      End Try
   End Sub

   Private Sub ReceiveReset()
      Try
         ' The timer is stopped before its interval changes, and started again only after a new
         ' 65-byte buffer is allocated and the frame count cleared.
         Me.ReceiveTimer.Enabled = False
         If Not Me.IsPreparing Then
            Me.ReceiveTimer.Interval = 5000.0#
         Else
            Me.ReceiveTimer.Interval = 500.0#
         End If
         ReceiveTimeout = False ' Reset timeout flag      
         ReDim RcvBuffer(RECEIVE_BUFFER_SIZE)
         RcvCount = 0
         Me.ReceiveTimer.Enabled = True
         DataReceived = False
         ACKReceived = False
         CMDReceived = False
         CommandError = False
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
      End Try
   End Sub

   ' Add preamble, sequence number, command ID, size, and checksum to a message
   Private Function BuildCommand(ByRef CommandID As Byte, ByRef data() As Byte, Optional ByRef NoData As Boolean = False) As Byte()
      ' Layout: a size byte counting the whole frame, CMD_ID plus sequence, the command code, the
      ' data bytes, and the low byte of the sum of all earlier bytes. EraseFirmware with sequence
      ' 0 gives 05 A0 02 00 A7, because 5 + 0xA0 + 2 + 0 = 167.
      Dim CmdTotalLen As Short ' Total message length 
      Dim CmdDataLen As Short  ' Data portion message length
      Dim i As Short
      Dim CheckSum As Integer
      Dim CmdBuffer() As Byte

      Try
         ' Determine data length
         If NoData Then
            CmdDataLen = 0
         Else
            ' UBound is one less than the data count, and the extra 1 added below for data frames
            ' makes up for it: n data bytes give an n + 4 byte frame, and no data gives 4 bytes.
            CmdDataLen = UBound(data)
         End If

         ' Total command length includes CmdDataLen plus two bytes for command ID plus preamble bytes plus checksum byte
         CmdTotalLen = CmdDataLen + PREAMBLE_SIZE + CS_SIZE + IIf(NoData, 0, 1)

         ReDim CmdBuffer(CmdTotalLen)

         ' Build preamble
         CmdBuffer(SIZE_BYTE) = CmdTotalLen + 1
         CmdBuffer(COMMAND_TYPE) = SERIAL_PROTOCOL_VALUES.CMD_ID + Me.SeqNo
         ' The frame carries the value from before this increment, which wraps from 15 to 0 to fit
         ' the four-bit field.
         SeqNo = IIf(SeqNo = 15, 0, SeqNo + 1)
         CmdBuffer(COMMAND_BYTE) = CommandID

         ' Now copy the data portion of the message
         CheckSum = CShort(CmdBuffer(SIZE_BYTE)) + CmdBuffer(COMMAND_TYPE) + CmdBuffer(COMMAND_BYTE)
         If Not NoData Then
            For i = 0 To UBound(data)
               CmdBuffer(i + COMMAND_BYTE + 1) = data(i)
               CheckSum = CheckSum + data(i)
            Next i
         End If

         ' Put checksum in last byte position
         CmdBuffer(UBound(CmdBuffer)) = CheckSum Mod 256
         BuildCommand = CmdBuffer
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
         ' On failure a two-byte zero array is returned, not Nothing.
         CmdBuffer = New Byte(1) {}
         BuildCommand = CmdBuffer
      End Try
   End Function

   ''' <summary>
   ''' IsPreparing gives this exchange the 500 ms timeout and is cleared on every exit path. SeqNo
   ''' is zeroed after the frame is built, so this frame carries the previous sequence number and
   ''' the next command starts at 0.
   ''' </summary>
   Public Function PrepareDownload() As Boolean
      Dim CmdArgs As Byte() = New Byte(0) {}
      Dim ErrMsg As String = ""

      Try
         Me.IsPreparing = True
         ' Build the command
         Me.OutputBuffer = Me.BuildCommand(PREPARE_TO_DOWNLOAD_CMD, CmdArgs, True)

         SeqNo = 0

         ' Send the command
         If Not (Me.Send()) Then
            RaiseEvent Message("Bootloader Prepare to Download Failed: - " & ErrMsg)
            PrepareDownload = False
            Me.IsPreparing = False
            Exit Function
         End If

         ' And wait for the response
         If Me.WaitForResponse(PREPARE_TO_DOWNLOAD_CMD, ErrMsg) Then
            RaiseEvent Message("Prepare to Download Complete")
            PrepareDownload = True
         Else
            RaiseEvent Message("Prepare to Download Failed: - " & ErrMsg)
            PrepareDownload = False
         End If
         Me.IsPreparing = False
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
         PrepareDownload = False
         Me.IsPreparing = False
      End Try
   End Function

   ''' <summary>
   ''' Copies the first BytesToWrite bytes of data into a new array and sends them as one firmware
   ''' data frame. A data array shorter than BytesToWrite throws, and the handler reports it as
   ''' False. A count of 0 yields the same four-byte frame as a command with no data.
   ''' </summary>
   Public Function WriteFirmware(ByVal BytesToWrite As Byte, ByRef data() As Byte) As Boolean
      Dim i As Short
      Dim ErrMsg As String = ""
      Dim CmdArgs() As Byte

      Try
         ReDim CmdArgs(BytesToWrite - 1)

         For i = 0 To BytesToWrite - 1
            CmdArgs(i) = data(i)
         Next i

         Me.OutputBuffer = Me.BuildCommand(FIRMWARE_DATA_CMD, CmdArgs)

         If Not (Me.Send()) Then
            RaiseEvent Message("Flash Write failed: ")
            WriteFirmware = False
            Exit Function
         End If

         If (Me.WaitForResponse(FIRMWARE_DATA_CMD, ErrMsg)) Then
            WriteFirmware = True
         Else
            RaiseEvent Message("Flash Write failed [" & ErrMsg & "] -   Bytes: " & BytesToWrite)

            WriteFirmware = False
         End If
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
         WriteFirmware = False
      End Try

   End Function

   ''' <summary>
   ''' Sends the erase command with APPLICATION_BLOCK as its only argument.
   ''' </summary>
   Public Function EraseFirmware() As Boolean
      Dim CmdArgs(0) As Byte
      Dim ErrMsg As String = ""

      Try
         CmdArgs(0) = APPLICATION_BLOCK ' Erase all application blocks
         Me.OutputBuffer = Me.BuildCommand(ERASE_FIRMWARE_CMD, CmdArgs)

         If Not (Me.Send()) Then
            RaiseEvent Message("Firmware Erase failed: ")
            EraseFirmware = False
            Exit Function
         End If

         If Me.WaitForResponse(ERASE_FIRMWARE_CMD, ErrMsg) Then
            RaiseEvent Message("Firmware Erase Complete")
            EraseFirmware = True
         Else
            RaiseEvent Message("Firmware Erase failed: ")
            EraseFirmware = False
         End If
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
         EraseFirmware = False
      End Try
   End Function

   ''' <summary>
   ''' Sends the byte total as four bytes, least significant first, so 70000 becomes 70 11 01 00.
   ''' </summary>
   Public Function FirmwareDownloadComplete(ByVal BytesDownloaded As Integer) As Boolean
      Dim CmdArgs(3) As Byte
      Dim ErrMsg As String = ""

      Try
         CmdArgs(0) = BytesDownloaded Mod 256
         CmdArgs(1) = (BytesDownloaded \ 256) Mod 256
         CmdArgs(2) = (BytesDownloaded \ 65536) Mod 256
         CmdArgs(3) = (BytesDownloaded \ 16777216) Mod 256

         Me.OutputBuffer = Me.BuildCommand(DOWNLOAD_COMPLETE_CMD, CmdArgs)

         If Not (Me.Send()) Then
            RaiseEvent Message("Firmware Download Complete Failed: - " & ErrMsg)
            FirmwareDownloadComplete = False
            Exit Function
         End If

         If (Me.WaitForResponse(DOWNLOAD_COMPLETE_CMD, ErrMsg)) Then
            RaiseEvent Message("Firmware Download Complete")
            FirmwareDownloadComplete = True
         Else
            RaiseEvent Message("Firmware Download Complete Failed: - " & ErrMsg)
            FirmwareDownloadComplete = False
         End If
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
         FirmwareDownloadComplete = False
      End Try
   End Function

   ''' <summary>
   ''' Only marks and counts the timeout; the waiting loop does the resend. Disabling the timer
   ''' means each armed period adds at most one to the count.
   ''' </summary>
   Private Sub ReceiveTimer_Timer() Handles ReceiveTimer.Elapsed
      Try
         Me.ReceiveTimer.Enabled = False
         Me.ReceiveTimeout = True
         Me.RetryCount = RetryCount + 1
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
      End Try
   End Sub

   ''' <summary>
   ''' Only operation status commands are understood: byte 0 is the command code and byte 1 the
   ''' status. Zero clears CommandError; any other value sets it, which keeps WaitForResponse
   ''' waiting, and values past the table are reported by number.
   ''' </summary>
   Private Sub ProcessCommand(ByRef CmdBuffer() As Byte, ByVal CmdLen As Byte)
      Try
         ' CmdLen comes from ParseReceiveBuffer and includes the command code, so a status command
         ' arrives with 2.
         If CmdLen >= 2 Then
            Select Case CmdBuffer(0)
               Case OPERATION_STATUS_CMD
                  If CmdBuffer(1) = OP_STATUS_CONSTANTS.NO_ERRORS Then
                     Me.CommandError = False
                  Else
                     Me.CommandError = True
                     If CmdBuffer(1) < OP_STATUS_CONSTANTS.NUM_OP_STATUS Then
                        RaiseEvent Message("ACC Error: " & Me.StatusMessage(CmdBuffer(1)))
                     Else
                        RaiseEvent Message("Unknown ACC Op Status: " & CmdBuffer(1))
                     End If
                  End If
               Case Else
                  RaiseEvent Message("Unknown Response from ACC: " & CmdBuffer(0))
            End Select
         Else
            RaiseEvent Message("Invalid Message Length (" & CmdLen & ")from ACC")
         End If
      Catch e As Exception
         Me.ExHandler.HandleException(e, False, "")
      End Try
   End Sub
End Class
