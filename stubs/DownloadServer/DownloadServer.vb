' Stand-in for the firmware download server: a small HTTP file server on 127.0.0.1 that serves a
' folder laid out as the program's URLs (../downloads). The program reaches it as its proxy
' (http_proxy=http://127.0.0.1:<port>), so a request names the whole URL, of which the path
' picks the file; a missing file is answered 404. With SendLength off it sends no Content-Length, as
' some servers do: the body then ends where the connection closes.
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Module Program

    ''' <summary>
    ''' DownloadServer folder [port]
    ''' </summary>
    Public Sub Main(ByVal Args As String())
        If Args.Length < 1 Then
            Console.Error.WriteLine("usage: DownloadServer <folder> [port]")
            Environment.Exit(2)
        End If
        Dim Server As New FileServer(Args(0), If(Args.Length > 1, CInt(Args(1)), 8080))
        Server.Start()
        Console.WriteLine("Serving " & Args(0) & " on 127.0.0.1:" & Server.Port)
        Thread.Sleep(Timeout.Infinite)
    End Sub

End Module

Public Class FileServer
    Implements IDisposable

    Private ReadOnly Root As String
    Private ReadOnly Listener As TcpListener
    Private Worker As Thread
    Public SendLength As Boolean = True

    Public Sub New(ByVal Folder As String, ByVal PortNumber As Integer)
        Root = Path.GetFullPath(Folder)
        Listener = New TcpListener(IPAddress.Loopback, PortNumber)
    End Sub

    Public ReadOnly Property Port As Integer
        Get
            Return CType(Listener.LocalEndpoint, IPEndPoint).Port
        End Get
    End Property

    Public Sub Start()
        Listener.Start()
        Worker = New Thread(AddressOf Serve) With {.IsBackground = True}
        Worker.Start()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Listener.Stop()
        If Worker IsNot Nothing Then Worker.Join()
    End Sub

    Private Sub Serve()
        Try
            Do
                Using Client As TcpClient = Listener.AcceptTcpClient()
                    Answer(Client.GetStream())
                End Using
            Loop
        Catch ex As SocketException
        Catch ex As ObjectDisposedException
        End Try
    End Sub

    Private Sub Answer(ByVal Stream As NetworkStream)
        Dim Reader As New StreamReader(Stream, Encoding.ASCII)
        Dim RequestLine As String() = Reader.ReadLine().Split(" "c)
        Do While Reader.ReadLine() <> String.Empty
        Loop
        Dim RequestPath As String = Uri.UnescapeDataString(New Uri(New Uri("http://localhost"), RequestLine(1)).AbsolutePath)
        Dim FilePath As String = Path.GetFullPath(Path.Combine(Root, RequestPath.TrimStart("/"c)))
        Dim Status As String = "404 Not Found"
        Dim Body As Byte() = Encoding.ASCII.GetBytes("not found")
        If RequestLine(0) = "GET" AndAlso FilePath.StartsWith(Root, StringComparison.Ordinal) AndAlso File.Exists(FilePath) Then
            Status = "200 OK"
            Body = File.ReadAllBytes(FilePath)
        End If
        Dim Head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.1 " & Status & vbCrLf &
                                                   "Content-Type: application/octet-stream" & vbCrLf &
                                                   If(SendLength, "Content-Length: " & Body.Length & vbCrLf, "") &
                                                   "Connection: close" & vbCrLf & vbCrLf)
        Stream.Write(Head, 0, Head.Length)
        Stream.Write(Body, 0, Body.Length)
    End Sub

End Class
