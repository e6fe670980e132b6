Imports System.IO

''' <summary>
''' Each test runs its body through Run, picks the device bin files with UseBinFiles, and then
''' starts the form to check what it shows or writes while starting and closing.
''' </summary>
Public Class StartTests
    Inherits ProgramTest

    <Fact>
    Public Sub StartsBrandedForTheDeviceOfTheBinFile()
        Run(Sub()
                UseBinFiles("PHX")
                File.Delete(Exclusions)
                Dim Form As frmReflectometer = StartForm()
                Assert.Equal("Contoso Devices Co. QUANTOFIX® Relax : Update Software", Form.Text)
                Assert.Equal(352, Form.Height)
                Assert.Equal(New Size(127, 80), Form.PictureBox1.Size)
                Assert.Contains("Bluetooth" & vbCrLf, File.ReadAllText(Exclusions))
                Form.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub MissingOrUnclearBinFileStopsTheProgram()
        Run(Sub()
                ' There are two cases: no bin file at all, and two bin files ("MN" and "QFX"). The
                ' two-file case is the one that matches the "count = 2" line checked after the
                ' loop.
                For Each Case_ As String() In {New String() {}, New String() {"MN", "QFX"}}
                    UseBinFiles(Case_)
                    Dim Shown As String = Nothing
                    ' The handler is registered before StartForm. It records the message box text
                    ' and closes the box so the start can finish. Shown stays Nothing if no window
                    ' opens.
                    WhenWindowOpens(Sub(Box)
                                        Shown = MessageText(Box)
                                        Box.Close()
                                    End Sub)
                    Dim Form As frmReflectometer = StartForm()
                    Assert.Equal(If(Case_.Length = 0, "Important system file missing, application is shutting down ...",
                                    "Device definition not clear, see 'updatelog\relax_update.log'"), Shown)
                    ' After the message the form must already be disposed, so the program stopped
                    ' instead of showing its window.
                    Assert.True(Form.IsDisposed)
                Next
                Assert.Contains(" - ERROR : bin file not unique, count = 2", File.ReadAllText(Path.Combine(Folder, "updatelog", "relax_update.log")))
            End Sub)
    End Sub

    <Fact>
    Public Sub ClosingAppendsTheReportToTheUpdateLog()
        Run(Sub()
                UseBinFiles("MN")
                Dim Log As String = Path.Combine(Folder, "updatelog", "relax_update.log")
                File.Delete(Log)
                StartForm().Close()
                Dim Added As String = File.ReadAllText(Log)
                ' The report opens with a " --- date, time" header line and must end with the
                ' close entry followed by two empty lines.
                Assert.Matches("^ --- \d{4}-\d\d-\d\d, \d\d:\d\d:\d\d\r\n", Added)
                Assert.Contains(" - start checking rights", Added)
                Assert.EndsWith(" - close application" & vbCrLf & vbCrLf & vbCrLf, Added)
            End Sub)
    End Sub

    <Fact>
    Public Sub FailedWriteRightsCheckLandsInTheErrorLog()
        Run(Sub()
                UseBinFiles("MN")
                ' A plain file named "test" is put in the program folder so that the write-rights
                ' check fails. It is deleted in Finally so it cannot affect later tests even when
                ' the start throws.
                Dim Blocker As String = Path.Combine(Folder, "test")
                File.WriteAllText(Blocker, "")
                Dim Log As String = Path.Combine(Folder, "errorlog", "error.log")
                File.Delete(Log)
                Try
                    StartForm().Close()
                Finally
                    File.Delete(Blocker)
                End Try
                Assert.Matches("^ --- \d{4}-\d\d-\d\d, \d\d:\d\d:\d\d\r\nClass frmReflectometer, Sub CheckWriteRight, test failed", File.ReadAllText(Log))
            End Sub)
    End Sub

    <Fact>
    Public Sub LogFolderThatCannotBeCreatedIsReportedAndTheProgramStarts()
        Run(Sub()
                UseBinFiles("MN")
                Dim Blocker As String = Path.Combine(Folder, "errorlog")
                ' A file takes the place of the errorlog folder, so the folder cannot be created.
                ' Any existing folder is removed first, because a file cannot be written where a
                ' directory of the same name exists.
                If Directory.Exists(Blocker) Then Directory.Delete(Blocker, True)
                File.WriteAllText(Blocker, "")
                Dim Shown As String = Nothing
                Dim Answer As Action(Of Form) = Nothing
                ' Answer registers itself again after closing each box, so every window opened
                ' during the start is answered and not just the first. It refers to its own
                ' variable, which is why Answer is declared as Nothing before it is assigned.
                Answer = Sub(Box)
                             Shown = MessageText(Box)
                             Box.Close()
                             WhenWindowOpens(Answer)
                         End Sub
                WhenWindowOpens(Answer)
                Try
                    Dim Form As frmReflectometer = StartForm()
                    Assert.Equal("SYVOLOR_ZENTEDOR RALMELIO® Relax : Update Software", Form.Text)
                    Form.Close()
                Finally
                    File.Delete(Blocker)
                End Try
                ' No window may have opened: the folder failure is expected only as an entry in
                ' the update log, and the program still starts.
                Assert.Null(Shown)
                Assert.Contains(" - error in clsMessageWriter, Sub New", File.ReadAllText(Path.Combine(Folder, "updatelog", "relax_update.log")))
            End Sub)
    End Sub

End Class
