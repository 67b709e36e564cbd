Imports System.IO
Imports System.Threading
Imports Microsoft.Win32
Imports Xunit

Public Class TCommTests
    Implements IDisposable
    ''' <summary>
    ''' xUnit builds a new instance for each test, so each test gets a folder of its own.
    ''' </summary>
    Private Folder As String = Path.Combine(Path.GetTempPath(), Path.GetRandomFileName())
    Private Socats As New List(Of Process)
    Private Messages As New List(Of String)

    ' A socat pty pair; returns the program's end. Given an Image file, the controller stand-in
    ' answers on the other end and writes its flash there.
    Private Function PtyPair(ByVal Name As String, Optional ByVal Image As String = Nothing) As String
        Dim Host As String = Path.Combine(Folder, Name)
        Dim Device As String = Host & ".acc"
        Directory.CreateDirectory(Folder)
        Socats.Add(Process.Start("socat", "pty,link=" & Host & ",raw,echo=0 pty,link=" & Device & ",raw,echo=0"))
        ' Waits up to 100 × 50 ms, five seconds, for socat to create both links, and goes on even
        ' if they never appear.
        For Waited = 1 To 100
            If File.Exists(Host) And File.Exists(Device) Then Exit For
            Thread.Sleep(50)
        Next
        ' Without an Image nothing answers on the far end, which is what the timeout check needs.
        If Image IsNot Nothing Then
            Dim Acc As New ACCController.Controller(Device, Image)
            Dim Runner As New Thread(AddressOf Acc.Run)
            Runner.IsBackground = True
            Runner.Start()
        End If
        Return Host
    End Function

    Private Function OpenComm(ByVal Port As String) As TComm
        Dim Comm As New TComm
        AddHandler Comm.Message, AddressOf OnMessage
        Comm.BaudRate = 19200
        Comm.Port = Port
        Assert.True(Comm.OpenPort())
        Return Comm
    End Function

    Private Sub OnMessage(ByRef Msg As String)
        SyncLock Messages
            Messages.Add(Msg)
        End SyncLock
    End Sub

    <Fact>
    Public Sub SearchFindsTheControllerAndTimesOutWhereNoneAnswers()
        Dim Controller As String = PtyPair("controller", Path.Combine(Folder, "image.bin"))
        Dim Silent As String = PtyPair("silent")
        Using Key = Registry.LocalMachine.CreateSubKey("HARDWARE\DEVICEMAP\SERIALCOMM")
            Key.SetValue("\Device\VCP0", Controller)
            Key.SetValue("\Device\VCP1", Silent)
            Key.SetValue("\Device\Serial0", "not FTDI")
            ' The values are deleted before the asserts, so a failing assert does not leave them
            ' in the registry.
            Dim Ports() As String = GetFTDIPorts()
            For Each Name In {"\Device\VCP0", "\Device\VCP1", "\Device\Serial0"}
                Key.DeleteValue(Name)
            Next
            Assert.Contains(Controller, Ports)
            Assert.Contains(Silent, Ports)
            Assert.DoesNotContain("not FTDI", Ports)
        End Using

        Dim Missing As New TComm
        Missing.Port = Path.Combine(Folder, "missing")
        Assert.False(Missing.OpenPort())
        Assert.True(OpenComm(Controller).PrepareDownload())
        Assert.Contains("Prepare to Download Complete", Messages)
        ' No controller answers on Silent, so PrepareDownload fails only once TComm gives up
        ' waiting.
        Assert.False(OpenComm(Silent).PrepareDownload())
        Assert.Contains("Timeout waiting for response", Messages)
    End Sub

    <Fact>
    Public Sub UpdateWritesTheBlocksIntoTheControllersFlash()
        Dim Image As String = Path.Combine(Folder, "image.bin")
        Dim Comm As TComm = OpenComm(PtyPair("controller", Image))
        Assert.True(Comm.PrepareDownload())
        Assert.True(Comm.EraseFirmware())
        Dim Blocks As New Dictionary(Of Integer, Byte())
        For Each Address In {&H8, &H10000}
            ' - As UpdateController_Click builds it: 4 address bytes, least significant first, then
            ' 247 image bytes
            Dim Buffer(250) As Byte
            BitConverter.GetBytes(Address).CopyTo(Buffer, 0)
            For i = 4 To 250
                ' Fills each block with its own pattern: the first byte is 12 for &H8 and 4 for
                ' &H10000.
                Buffer(i) = (Address + i) Mod 256
            Next
            Assert.True(Comm.WriteFirmware(251, Buffer))
            Blocks(Address) = Buffer
        Next
        Assert.True(Comm.FirmwareDownloadComplete(2 * 247))

        Dim Flash() As Byte = File.ReadAllBytes(Image)
        ' The image runs to the highest address written: &H10000 + 247 − 1, plus one.
        Assert.Equal(&H10000 + 247, Flash.Length)
        For Each Block In Blocks
            Assert.Equal(Block.Value.Skip(4), Flash.Skip(Block.Key).Take(247))
        Next
    End Sub

    <Fact>
    Public Sub DownloadCompleteWithAWrongCountFails()
        Dim Comm As TComm = OpenComm(PtyPair("controller", Path.Combine(Folder, "image.bin")))
        Assert.True(Comm.PrepareDownload())
        ' PrepareDownload reset ByteCount to 0, so a count of 1 mismatches.
        Assert.False(Comm.FirmwareDownloadComplete(1))
        Assert.Contains("ACC Error: Invalid Byte Count", Messages)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each Socat In Socats
            Socat.Kill()
        Next
        Directory.Delete(Folder, True)
    End Sub
End Class
