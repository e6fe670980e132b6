Imports System.IO

''' <summary>
''' Each test registers bin files and plugs in a device given by code, version text and generation
''' number. Using disposes the device even when an assertion fails. The test then drives the form's
''' buttons and compares the flash file with the expected bytes.
''' </summary>
Public Class UpdateTests
    Inherits ProgramTest

    ''' <summary>
    ''' An update image: code at the bottom and at the top sector, the rest erased (&amp;HFF).
    ''' </summary>
    Private Shared Function MakeUpdateFile(ByVal Name As String, ByVal Length As Integer) As String
        ' The image is Length bytes long, with indexes 0 to Length - 1.
        Dim Image(Length - 1) As Byte
        For i As Integer = 0 To Length - 1
            ' Bytes below &H2000 and the 256 bytes from Length - &H4000 up to Length - &H3F00 get
            ' the pattern (i * 7 + 3) And &HFF. For Length &H20000 that block is &H1C000 to
            ' &H1C0FF, and i = 37 gives 262 And 255 = 6. The mask keeps CByte from overflowing.
            Image(i) = If(i < &H2000 OrElse (i >= Length - &H4000 AndAlso i < Length - &H3F00), CByte((i * 7 + 3) And &HFF), CByte(&HFF))
        Next
        ' The file in the temp folder is overwritten on each call. The returned path is what the
        ' dialog hands back and what lblFile must show.
        Dim FileName As String = Path.Combine(Path.GetTempPath, Name)
        File.WriteAllBytes(FileName, Image)
        Return FileName
    End Function

    <Fact>
    Public Sub OldDeviceIsUpdatedFromAChosenPrgFile()
        Run(Sub()
                UseBinFiles("MN")
                Dim Update As String = MakeUpdateFile("relax_test.prg", &H20000)
                Using PlugIn("MN", "2.20", 1)
                    Dim Form As frmReflectometer = FindDevice()
                    ' The choice is queued before the click, so the dialog opened by cmdOpenUpdate
                    ' returns this path.
                    ChooseInFileDialog(Update)
                    Form.cmdOpenUpdate.PerformClick()
                    Assert.Equal("Reflectometer update from file!", Form.lblInfo.Text)
                    Assert.Equal(Update, Form.lblFile.Text)
                    Form.cmdWriteUpdate.PerformClick()
                    Assert.Equal("Update complete!", Form.lblInfo.Text)
                    Assert.Equal(File.ReadAllBytes(Update), File.ReadAllBytes(FlashFile))
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub NewDeviceIsUpdatedFromTheCompiledFirmware()
        Run(Sub()
                UseBinFiles("QFX")
                Using PlugIn("QFX", "2.23", 2)
                    Dim Form As frmReflectometer = FindDevice()
                    ' No file is chosen, so writing uses the compiled firmware. It is saved as
                    ' qrelax_mn2.prg in the temp relax_update folder and is 262144 (&H40000) bytes
                    ' long.
                    Assert.Equal("Source : Local file or compiled resource", Form.lblFile.Text)
                    Form.cmdWriteUpdate.PerformClick()
                    Assert.Equal("Update complete!", Form.lblInfo.Text)
                    Assert.Equal("qrelax_mn2.prg", Form.lblFile.Text)
                    Dim Written As Byte() = File.ReadAllBytes(Path.Combine(Path.GetTempPath, "relax_update", "qrelax_mn2.prg"))
                    Assert.Equal(262144, Written.Length)
                    Assert.Equal(Written, File.ReadAllBytes(FlashFile))
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub UpdateFileOfTheWrongLengthIsRefused()
        Run(Sub()
                For Each Generation As Integer In {2, 1}
                    Dim Code As String = If(Generation = 2, "QFX", "MN")
                    UseBinFiles(Code)
                    Dim Update As String = MakeUpdateFile(If(Generation = 2, "qrelax_short2.prg", "relax_long.prg"), If(Generation = 2, &H20000, &H40000))
                    Using PlugIn(Code, "2.23", Generation)
                        Dim Form As frmReflectometer = FindDevice()
                        ChooseInFileDialog(Update)
                        Form.cmdOpenUpdate.PerformClick()
                        Assert.Equal(Update, Form.lblFile.Text)
                        Form.cmdWriteUpdate.PerformClick()
                        Assert.Equal("Error in CheckUpdateBytes, file length incorrect!", Form.lblInfo.Text)
                        ' The refusal must come without the read-success entry, and no flash file
                        ' may be created.
                        Assert.DoesNotContain(" - read file was successful", Form._Report.ToString)
                        Assert.False(File.Exists(FlashFile))
                        Form.Close()
                    End Using
                Next
            End Sub)
    End Sub

    <Fact>
    Public Sub DeviceOfAnotherTypeIsNotUpdated()
        Run(Sub()
                UseBinFiles("QFX")
                ' The bin file says QFX but the device reports MN, so the write is refused before
                ' any flash file exists.
                Using PlugIn("MN", "2.23", 2)
                    Dim Form As frmReflectometer = FindDevice()
                    Form.cmdWriteUpdate.PerformClick()
                    Assert.Equal("Device is not suited for the selected update file!", Form.lblInfo.Text)
                    Assert.False(File.Exists(FlashFile))
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub OldDeviceWithoutSecondFirmwareIsUpdatedFromTheCompiledFirmware()
        Run(Sub()
                ' A generation-1 device with no file chosen falls back to the compiled
                ' qrelax_ms.prg.
                UseBinFiles("MSC")
                Using PlugIn("MSC", "1.32", 1)
                    Dim Form As frmReflectometer = FindDevice()
                    Form.cmdWriteUpdate.PerformClick()
                    Assert.Equal("Update complete!", Form.lblInfo.Text)
                    Assert.Equal("qrelax_ms.prg", Form.lblFile.Text)
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub CancelledFileDialogKeepsTheNewDevice()
        Run(Sub()
                UseBinFiles("QFX")
                Using PlugIn("QFX", "2.23", 2)
                    Dim Form As frmReflectometer = FindDevice()
                    ' The dialog is cancelled. The connected device must still count as new
                    ' afterwards, so cancelling leaves the device state as it was.
                    WhenWindowOpens(Sub(Dialog) Dialog.CancelButton.PerformClick())
                    Form.cmdOpenUpdate.PerformClick()
                    Assert.True(Form._ConnectedDevice.IsNewDevice)
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub FilesHeldOpenByAWriterAreRead()
        Run(Sub()
                UseBinFiles("MN")
                File.WriteAllText(Exclusions, "Infrared" & vbCrLf)
                Dim Update As String = MakeUpdateFile("relax_held.prg", &H20000)
                Try
                    ' Both files stay open for writing by another handle that shares read access
                    ' only, while the form reads them.
                    Using Device = PlugIn("MN", "2.20", 1), ExclusionsWriter As New FileStream(Exclusions, FileMode.Open, FileAccess.Write, FileShare.Read), _
                          UpdateWriter As New FileStream(Update, FileMode.Open, FileAccess.Write, FileShare.Read)
                        Dim Form As frmReflectometer = FindDevice()
                        Assert.Equal("Infrared" & vbCrLf, File.ReadAllText(Exclusions))
                        ChooseInFileDialog(Update)
                        Form.cmdOpenUpdate.PerformClick()
                        Form.cmdWriteUpdate.PerformClick()
                        Assert.Equal("Update complete!", Form.lblInfo.Text)
                        Assert.Equal(File.ReadAllBytes(Update), File.ReadAllBytes(FlashFile))
                        Form.Close()
                    End Using
                Finally
                    ' The seeded exclusions file is removed in Finally so its content does not
                    ' reach other tests.
                    File.Delete(Exclusions)
                End Try
            End Sub)
    End Sub

End Class
