Imports System.IO

Public Class InternetTests
    Inherits ProgramTest

    ''' <summary>
    ''' Four folders up from the test assembly's folder lies the stubs' downloads tree, laid out as
    ''' the firmware URLs' paths.
    ''' </summary>
    Private Shared ReadOnly Downloads As String = Path.Combine(Folder, "..", "..", "..", "..", "stubs", "downloads")

    ''' <summary>
    ''' Starts the download server's stand-in and makes it the proxy, as start.sh does.
    ''' </summary>
    Private Shared Function ServeDownloads(Optional ByVal Root As String = Nothing, Optional ByVal SendLength As Boolean = True) As DownloadServer.FileServer
        ' Port 0 lets the OS pick a free port. Port reads the bound endpoint, so it only gives
        ' that number once Start has run, which is why Start comes before the proxy is set.
        Dim Server As New DownloadServer.FileServer(If(Root, Downloads), 0) With {.SendLength = SendLength}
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
                    ' The MSC device's firmware zip is requested through the proxy. The test
                    ' expects it to be reported as not found, leaving the local sources in use.
                    Assert.Equal("http://downloads.example/portals/0/Firmware/QRelax/MS/2/qrelax_ms2.zip not found!", Form.lblInfo.Text)
                    Assert.Equal("Source : Local file or compiled resource", Form.lblFile.Text)
                    Assert.True(Form.cmdOpenUpdate.Visible AndAlso Form.cmdWriteUpdate.Visible)
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub DownloadWithoutContentLengthIsUsed()
        Run(Sub()
                UseBinFiles("QFX")
                ' Without Content-Length, the body ends only when the server closes the
                ' connection, and the download must still count as the internet source.
                Using Server = ServeDownloads(SendLength:=False), Device = PlugIn("QFX", "2.23", 2)
                    Dim Form As frmReflectometer = FindDevice()
                    Assert.Equal("Source : Internet", Form.lblFile.Text)
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub DamagedZipLeavesLocalSources()
        Run(Sub()
                UseBinFiles("QFX")
                Dim Root As String = Path.Combine(Path.GetTempPath, "damaged_downloads")
                ' A text file sits at the path of the QFX zip, so the server answers 200 with a
                ' body that is no zip archive.
                Dim Zip As String = Path.Combine(Root, "portals", "0", "Firmware", "QRelax", "MN", "2", "qrelax_mn2.zip")
                Directory.CreateDirectory(Path.GetDirectoryName(Zip))
                File.WriteAllText(Zip, "no zip")
                Using Server = ServeDownloads(Root), Device = PlugIn("QFX", "2.23", 2)
                    Dim Form As frmReflectometer = FindDevice()
                    Assert.Equal("Source : Local file or compiled resource", Form.lblFile.Text)
                    Assert.True(Form.cmdOpenUpdate.Visible AndAlso Form.cmdWriteUpdate.Visible)
                    ' The write still succeeds from the local .prg, as the label checked next
                    ' shows.
                    Form.cmdWriteUpdate.PerformClick()
                    Assert.Equal("Update complete!", Form.lblInfo.Text)
                    Assert.Equal("qrelax_mn2.prg", Form.lblFile.Text)
                    Form.Close()
                End Using
            End Sub)
    End Sub

End Class
