Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Public Class InternetTests
    Inherits ProgramTest

    Private Shared ReadOnly Downloads As String = Path.Combine(Folder, "..", "..", "..", "..", "stubs", "downloads")

    ''' <summary>
    ''' Starts the download server's stand-in and makes it the proxy, as start.sh does.
    ''' </summary>
    Private Shared Function ServeDownloads(Optional ByVal Root As String = Nothing) As DownloadServer.FileServer
        Dim Server As New DownloadServer.FileServer(If(Root, Downloads), 0)
        Server.Start()
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & Server.Port)
        Return Server
    End Function

    <Fact>
    Public Sub FoundDeviceIsUpdatedFromTheInternet()
        Run(Sub()
                UseBinFiles("QFX")
                Using Server = ServeDownloads(), Device = PlugIn("QFX", "2.23", 2)
                    Dim Form As frmReflectometer = FindDevice()
                    Assert.Equal("Source : Internet", Form.lblFile.Text)
                    Assert.Contains(" - version of internet updtate file is : 1.48", Form._Report.ToString)
                    Dim Downloaded As String = Path.Combine(Path.GetTempPath, "relax_update", "qrelax_mn2.prg")
                    Assert.True(File.Exists(Downloaded))
                    Form.cmdWriteUpdate.PerformClick()
                    Assert.Equal("Update complete!", Form.lblInfo.Text)
                    Assert.Equal(File.ReadAllBytes(Downloaded), File.ReadAllBytes(FlashFile))
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub FirmwareMissingOnTheServerLeavesLocalSources()
        Run(Sub()
                UseBinFiles("MSC")
                Using Server = ServeDownloads(), Device = PlugIn("MSC", "1.32", 2)
                    Dim Form As frmReflectometer = FindDevice()
                    Assert.Equal("http://downloads.example/portals/0/Firmware/QRelax/MS/2/qrelax_ms2.zip not found!", Form.lblInfo.Text)
                    Assert.Equal("Source : Local file or compiled resource", Form.lblFile.Text)
                    Assert.True(Form.cmdOpenUpdate.Visible AndAlso Form.cmdWriteUpdate.Visible)
                    Form.Close()
                End Using
            End Sub)
    End Sub

    ''' <summary>
    ''' Serves the downloads as an HTTP/1.0 server may: with no Content-Length, the body ending where
    ''' the connection closes.
    ''' </summary>
    Private Shared Function ServeDownloadsWithoutLength() As TcpListener
        Dim Listener As New TcpListener(IPAddress.Loopback, 0)
        Listener.Start()
        Dim Worker As New Thread(Sub()
                                     Try
                                         Do
                                             Using Client As TcpClient = Listener.AcceptTcpClient(), Stream As NetworkStream = Client.GetStream()
                                                 Dim Reader As New StreamReader(Stream, Encoding.ASCII)
                                                 Dim Url As String = Reader.ReadLine().Split(" "c)(1)
                                                 Do While Reader.ReadLine() <> String.Empty
                                                 Loop
                                                 Dim Body As Byte() = File.ReadAllBytes(Path.Combine(Downloads, New Uri(Url).AbsolutePath.TrimStart("/"c)))
                                                 Dim Head As Byte() = Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & vbCrLf)
                                                 Stream.Write(Head, 0, Head.Length)
                                                 Stream.Write(Body, 0, Body.Length)
                                             End Using
                                         Loop
                                     Catch ex As SocketException
                                     End Try
                                 End Sub) With {.IsBackground = True}
        Worker.Start()
        Environment.SetEnvironmentVariable("http_proxy", "http://127.0.0.1:" & CType(Listener.LocalEndpoint, IPEndPoint).Port)
        Return Listener
    End Function

    <Fact>
    Public Sub DownloadWithoutContentLengthIsUsed()
        Run(Sub()
                UseBinFiles("QFX")
                Dim Server As TcpListener = ServeDownloadsWithoutLength()
                Try
                    Using PlugIn("QFX", "2.23", 2)
                        Dim Form As frmReflectometer = FindDevice()
                        Assert.Equal("Source : Internet", Form.lblFile.Text)
                        Form.Close()
                    End Using
                Finally
                    Server.Stop()
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub DamagedZipLeavesLocalSources()
        Run(Sub()
                UseBinFiles("QFX")
                Dim Root As String = Path.Combine(Path.GetTempPath, "damaged_downloads")
                Dim Zip As String = Path.Combine(Root, "portals", "0", "Firmware", "QRelax", "MN", "2", "qrelax_mn2.zip")
                Directory.CreateDirectory(Path.GetDirectoryName(Zip))
                File.WriteAllText(Zip, "no zip")
                Using Server = ServeDownloads(Root), Device = PlugIn("QFX", "2.23", 2)
                    Dim Form As frmReflectometer = FindDevice()
                    Assert.Equal("Source : Local file or compiled resource", Form.lblFile.Text)
                    Assert.True(Form.cmdOpenUpdate.Visible AndAlso Form.cmdWriteUpdate.Visible)
                    Form.cmdWriteUpdate.PerformClick()
                    Assert.Equal("Update complete!", Form.lblInfo.Text)
                    Assert.Equal("qrelax_mn2.prg", Form.lblFile.Text)
                    Form.Close()
                End Using
            End Sub)
    End Sub

End Class
