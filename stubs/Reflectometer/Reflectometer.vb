' Stand-in for the reflectometer, a device on a serial port, for machines without one. It opens a
' pseudo-terminal and links its slave under a port name the OS lists (/dev/ttyUSB0), so the
' program finds it as a serial port (with the serial-line stand-in, ../serialpty.c). It reads the
' baud rate the program set from the line's settings and stays silent at other rates: an old device
' (generation 1) answers the search at 19200 baud and updates at 9600, a new one (generation 2)
' uses 38400 for both. It answers the framed "?" with its return code and version, "@" with "@" and
' its version, and runs the update protocol: "C" erases a sector (&HFF), "W" writes 64 bytes (a
' flash write clears bits only), "G" starts the firmware, which writes the flash to a file.
Imports System.IO
Imports System.Runtime.InteropServices
Imports System.Text
Imports System.Threading

Public Module Program

    ''' <summary>
    ''' Reflectometer code version generation [port] [flash file]
    ''' </summary>
    Public Sub Main(ByVal Args As String())
        If Args.Length < 3 Then
            Console.Error.WriteLine("usage: Reflectometer <code> <version> <generation 1|2> [port] [flash file]")
            Environment.Exit(2)
        End If
        Dim PortLink As String = If(Args.Length > 3, Args(3), "/dev/ttyUSB0")
        Dim FlashFile As String = If(Args.Length > 4, Args(4), Path.Combine(Path.GetTempPath, "reflectometer_flash.img"))
        Dim Device As New Device(Args(0), Args(1), CInt(Args(2)), PortLink, FlashFile)
        Device.Start()
        Console.WriteLine("Reflectometer " & Args(0) & " " & Args(1) & " (generation " & Args(2) & ") on " & PortLink & ", flash written to " & FlashFile)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module

Public Class Device
    Implements IDisposable

    Private Const O_RDWR As Integer = 2
    Private Const O_NOCTTY As Integer = &H100
    Private Const B9600 As UInteger = 13
    Private Const B19200 As UInteger = 14
    Private Const B38400 As UInteger = 15

    Private ReadOnly Code As String
    Private ReadOnly Version As String
    Private ReadOnly PortLink As String
    Private ReadOnly FlashFile As String
    Private ReadOnly SearchRate As UInteger
    Private ReadOnly UpdateRate As UInteger
    Private ReadOnly FlashBase As Integer
    Private ReadOnly Sectors As Integer()
    Private ReadOnly Flash As Byte()
    Private Master As Integer = -1
    Private Slave As Integer = -1
    Private Reader As Thread
    Private Stopping As Boolean
    Private ReadOnly Buffer(255) As Byte
    Private BufferLength As Integer
    Private BufferIndex As Integer

    Public Sub New(ByVal ReturnCode As String, ByVal SoftwareVersion As String, ByVal Generation As Integer,
                   ByVal Port As String, ByVal FlashPath As String)
        Code = ReturnCode
        Version = SoftwareVersion
        PortLink = Port
        FlashFile = FlashPath
        If Generation = 1 Then
            SearchRate = B19200
            UpdateRate = B9600
            FlashBase = &HFE0000
            Sectors = {&HFE0000, &HFF0000, &HFF8000, &HFFA000, &HFFC000, &H1000000}
        Else
            SearchRate = B38400
            UpdateRate = B38400
            FlashBase = &HFC0000
            Sectors = {&HFC0000, &HFD0000, &HFE0000, &HFF0000, &H1000000}
        End If
        ' Programmed, not erased: a write that no erase went before shows in the flash file.
        Flash = New Byte(&H1000000 - FlashBase - 1) {}
    End Sub

    Public Sub Start()
        Master = posix_openpt(O_RDWR Or O_NOCTTY)
        If Master < 0 OrElse grantpt(Master) <> 0 OrElse unlockpt(Master) <> 0 Then Throw New IOException("no pseudo-terminal")
        Dim SlaveName As String = Marshal.PtrToStringAnsi(ptsname(Master))
        ' Held open, so the line stays up while the program closes and reopens its port.
        Slave = open(SlaveName, O_RDWR Or O_NOCTTY)
        Dim Settings(255) As Byte
        tcgetattr(Slave, Settings)
        cfmakeraw(Settings)
        tcsetattr(Slave, 0, Settings)
        File.Delete(PortLink)
        If symlink(SlaveName, PortLink) <> 0 Then Throw New IOException("can't link " & PortLink)
        Reader = New Thread(AddressOf Serve) With {.IsBackground = True}
        Reader.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Stopping = True
        If Reader IsNot Nothing Then Reader.Join()
        File.Delete(PortLink)
        If Slave >= 0 Then close(Slave)
        If Master >= 0 Then close(Master)
        Slave = -1
        Master = -1
    End Sub

    Private Sub Serve()
        Try
            Do
                Dim B As Byte = ReadByte()
                If B = &HAC Then
                    If ReadByte() = &HAC AndAlso ReadByte() = &HAD Then ServeFrame()
                ElseIf B = 2 Then
                    If ReadByte() = AscW("?"c) AndAlso ReadByte() = 3 AndAlso Rate() = SearchRate Then
                        Send(Encoding.ASCII.GetBytes(ChrW(2) & Code & "|" & Version & ChrW(3)))
                    End If
                ElseIf B = AscW("@"c) AndAlso Rate() = SearchRate Then
                    Send(Encoding.ASCII.GetBytes("@Relax " & Version))
                End If
            Loop
        Catch ex As OperationCanceledException
        End Try
    End Sub

    ''' <summary>
    ''' After Sync1, Prot and Sync2: the escaped bytes 0 0 0 cmd len data 0 0. The reply is Sync3,
    ''' then the escaped RecSt DevSt RecLen 0 0.
    ''' </summary>
    Private Sub ServeFrame()
        For i As Integer = 1 To 3
            ReadEscaped()
        Next
        Dim Command As Char = ChrW(ReadEscaped())
        Dim Data(ReadEscaped() - 1) As Byte
        For i As Integer = 0 To Data.Length - 1
            Data(i) = ReadEscaped()
        Next
        ReadEscaped()
        ReadEscaped()
        If Rate() <> UpdateRate Then Exit Sub
        Dim Address As Integer = Data(0) Or (CInt(Data(1)) << 8) Or (CInt(Data(2)) << 16)
        Select Case Command
            Case "C"c
                Dim SectorEnd As Integer = Array.Find(Sectors, Function(S) S > Address)
                For a As Integer = Address To SectorEnd - 1
                    Flash(a - FlashBase) = &HFF
                Next
            Case "W"c
                For i As Integer = 0 To Data(3) - 1
                    Flash(Address - FlashBase + i) = Flash(Address - FlashBase + i) And Data(4 + i)
                Next
            Case "G"c
                File.WriteAllBytes(FlashFile, Flash)
        End Select
        Dim Reply As New List(Of Byte) From {&HAE}
        For Each B As Byte In New Byte() {0, 0, 0, 0, 0}
            AddEscaped(Reply, B)
        Next
        Send(Reply.ToArray)
    End Sub

    Private Function ReadEscaped() As Byte
        Dim B As Byte = ReadByte()
        If (B And &HFC) = &HAC Then B = ReadByte() Or CByte(&H80)
        Return B
    End Function

    Private Shared Sub AddEscaped(ByVal Reply As List(Of Byte), ByVal B As Byte)
        If (B And &HFC) = &HAC Then
            Reply.Add(&HAF)
            B = B And CByte(&H7F)
        End If
        Reply.Add(B)
    End Sub

    Private Function ReadByte() As Byte
        Do While BufferIndex >= BufferLength
            If Stopping Then Throw New OperationCanceledException()
            Dim Wait As New PollFd With {.fd = Master, .events = 1}
            If poll(Wait, 1, 100) > 0 Then
                BufferLength = CInt(read(Master, Buffer, New IntPtr(Buffer.Length)))
                BufferIndex = 0
                If BufferLength < 0 Then
                    BufferLength = 0
                    Thread.Sleep(50)
                End If
            End If
        Loop
        BufferIndex += 1
        Return Buffer(BufferIndex - 1)
    End Function

    Private Sub Send(ByVal Bytes As Byte())
        write(Master, Bytes, New IntPtr(Bytes.Length))
    End Sub

    ''' <summary>
    ''' The baud rate the program set on its side of the line.
    ''' </summary>
    Private Function Rate() As UInteger
        Dim Settings(255) As Byte
        tcgetattr(Master, Settings)
        Return cfgetospeed(Settings)
    End Function

#Region "libc"
    <StructLayout(LayoutKind.Sequential)>
    Private Structure PollFd
        Public fd As Integer
        Public events As Short
        Public revents As Short
    End Structure

    <DllImport("libc", SetLastError:=True)> Private Shared Function posix_openpt(ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function grantpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function unlockpt(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function ptsname(ByVal fd As Integer) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function open(ByVal path As String, ByVal flags As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function close(ByVal fd As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function read(ByVal fd As Integer, ByVal buf As Byte(), ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function write(ByVal fd As Integer, ByVal buf As Byte(), ByVal count As IntPtr) As IntPtr
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function poll(ByRef fds As PollFd, ByVal nfds As UInteger, ByVal timeout As Integer) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function tcgetattr(ByVal fd As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function tcsetattr(ByVal fd As Integer, ByVal actions As Integer, ByVal termios As Byte()) As Integer
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Sub cfmakeraw(ByVal termios As Byte())
    End Sub
    <DllImport("libc", SetLastError:=True)> Private Shared Function cfgetospeed(ByVal termios As Byte()) As UInteger
    End Function
    <DllImport("libc", SetLastError:=True)> Private Shared Function symlink(ByVal target As String, ByVal linkpath As String) As Integer
    End Function
#End Region

End Class
