' Stand-in for System.IO.Ports.SerialPort, built into ACCUpdate only outside Windows: Mono's
' SerialPort can't run TComm (DiscardNull and ReceivedBytesThreshold throw, Open fails on a pty and
' DataReceived is never raised). In the root namespace it is found before TComm's Imports
' System.IO.Ports. It reads and writes the device file that PortName names, e.g. one end of a
' socat pty pair; the line settings are kept, not applied.
Imports System.IO
Imports System.IO.Ports
Imports System.Threading

Public Class SerialPort
    Public Event DataReceived As SerialDataReceivedEventHandler
    Public Property PortName As String
    Public Property BaudRate As Integer
    Public Property Parity As Parity
    Public Property DataBits As Integer
    Public Property StopBits As StopBits
    Public Property Handshake As Handshake
    Public Property DiscardNull As Boolean
    Public Property ReceivedBytesThreshold As Integer
    Public Property DtrEnable As Boolean
    Public Property RtsEnable As Boolean

    ' One reader per device for the life of the process: a reader left blocked on a closed file
    ' would take the bytes that arrive after the port is opened again.
    Private Shared Devices As New Dictionary(Of String, Device)
    Private Dev As Device

    Private Class Device
        Public Input As FileStream
        Public Output As FileStream
        Public Received As New List(Of Byte)
        Public Owner As SerialPort

        Public Sub Read()
            Dim Buffer(255) As Byte
            Dim Count As Integer
            Try
                Do
                    Count = Input.Read(Buffer, 0, Buffer.Length)
                    Dim Port As SerialPort
                    SyncLock Me
                        Port = Owner
                        ' Bytes that arrive while the port is closed are lost, as on a real port
                        If Port IsNot Nothing Then Received.AddRange(Buffer.Take(Count))
                    End SyncLock
                    If Port IsNot Nothing And Count > 0 Then Port.OnDataReceived()
                Loop While Count > 0
            Catch ex As IOException
                ' The far end has gone
            End Try
        End Sub
    End Class

    Public ReadOnly Property IsOpen As Boolean
        Get
            Return Dev IsNot Nothing
        End Get
    End Property

    Public ReadOnly Property BytesToRead As Integer
        Get
            SyncLock Dev
                Return Dev.Received.Count
            End SyncLock
        End Get
    End Property

    Public Sub Open()
        SyncLock Devices
            If Not Devices.ContainsKey(PortName) Then
                Dim NewDevice As New Device
                NewDevice.Input = New FileStream(PortName, FileMode.Open, FileAccess.Read, FileShare.ReadWrite, 1)
                NewDevice.Output = New FileStream(PortName, FileMode.Open, FileAccess.Write, FileShare.ReadWrite, 1)
                Dim Reader As New Thread(AddressOf NewDevice.Read)
                Reader.IsBackground = True
                Reader.Start()
                Devices(PortName) = NewDevice
            End If
            Dev = Devices(PortName)
        End SyncLock
        SyncLock Dev
            Dev.Received.Clear()
            Dev.Owner = Me
        End SyncLock
    End Sub

    Public Sub Close()
        SyncLock Dev
            If Dev.Owner Is Me Then Dev.Owner = Nothing
        End SyncLock
        Dev = Nothing
    End Sub

    Public Function Read(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer) As Integer
        SyncLock Dev
            Count = Math.Min(Count, Dev.Received.Count)
            Dev.Received.CopyTo(0, Buffer, Offset, Count)
            Dev.Received.RemoveRange(0, Count)
        End SyncLock
        Return Count
    End Function

    Public Sub Write(ByVal Buffer() As Byte, ByVal Offset As Integer, ByVal Count As Integer)
        Dev.Output.Write(Buffer, Offset, Count)
        Dev.Output.Flush()
    End Sub

    Private Sub OnDataReceived()
        RaiseEvent DataReceived(Me, Nothing)
    End Sub
End Class
