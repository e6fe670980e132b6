' Test helper: runs each test inside a program folder. The test host runs from the SDK's folder,
' which Application.StartupPath (the folder of the .bin, the exclusions and the logs) would name;
' so a test starts this assembly as an exe beside ElviRen.exe, which runs the test's body there.
Imports System.IO
Imports System.Reflection
Imports System.Runtime.CompilerServices

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Module Program

    Friend InProgram As Boolean

    <STAThread>
    Public Function Main(ByVal Args As String()) As Integer
        InProgram = True
        Dim Test As Type = GetType(Program).Assembly.GetType(Args(0))
        Try
            Test.GetMethod(Args(1)).Invoke(Activator.CreateInstance(Test), Nothing)
            Return 0
        Catch ex As TargetInvocationException
            Console.Error.WriteLine(ex.InnerException.ToString)
        End Try
        Return 1
    End Function

End Module

Public MustInherit Class ProgramTest

    ''' <summary>
    ''' This assembly where it was built (the test host runs a shadow copy), beside ElviRen.exe.
    ''' </summary>
    Private Shared ReadOnly Exe As String = New Uri(GetType(ProgramTest).Assembly.CodeBase).LocalPath
    Protected Shared ReadOnly Folder As String = Path.GetDirectoryName(Exe)

    ''' <summary>
    ''' Runs Body in a process of its own, started from the program's folder.
    ''' </summary>
    Protected Sub Run(ByVal Body As Action, <CallerMemberName> Optional ByVal Name As String = "")
        If InProgram Then
            Body()
            Exit Sub
        End If
        Dim Start As New ProcessStartInfo("mono", """" & Exe & """ " & Me.GetType.FullName & " " & Name) With {
            .UseShellExecute = False, .RedirectStandardError = True, .WorkingDirectory = Folder}
        Using Child As Process = Process.Start(Start)
            Dim Output As String = Child.StandardError.ReadToEnd
            Child.WaitForExit()
            Assert.True(Child.ExitCode = 0, Output)
        End Using
    End Sub

    ''' <summary>
    ''' Leaves exactly the given device definitions (return codes) beside the program.
    ''' </summary>
    Protected Shared Sub UseBinFiles(ByVal ParamArray Codes As String())
        For Each Old As String In Directory.GetFiles(Folder, "*.bin")
            File.Delete(Old)
        Next
        For Each Code As String In Codes
            File.WriteAllBytes(Path.Combine(Folder, Code.ToLowerInvariant & ".bin"), New Byte() {})
        Next
    End Sub

    ''' <summary>
    ''' Creates and shows the main form as the program does; its Load runs.
    ''' </summary>
    Protected Shared Function StartForm() As frmReflectometer
        Dim Form As New frmReflectometer
        Form.Show()
        Application.DoEvents()
        Return Form
    End Function

    Protected Shared ReadOnly Exclusions As String = Path.Combine(Folder, "exclusions.txt")
    Protected Shared ReadOnly FlashFile As String = Path.Combine(Path.GetTempPath, "reflectometer_flash.img")

    ''' <summary>
    ''' Plugs in the reflectometer's stand-in as /dev/ttyUSB0.
    ''' </summary>
    Protected Shared Function PlugIn(ByVal Code As String, ByVal Version As String, ByVal Generation As Integer) As Reflectometer.Device
        File.Delete(FlashFile)
        Dim Device As New Reflectometer.Device(Code, Version, Generation, "/dev/ttyUSB0", FlashFile)
        Device.Start()
        Return Device
    End Function

    ''' <summary>
    ''' Starts the program and searches with the binoculars button; the device must be found.
    ''' </summary>
    Protected Shared Function FindDevice() As frmReflectometer
        Dim Form As frmReflectometer = StartForm()
        Form.cmdSuchen.PerformClick()
        Assert.True(Form._COM.Is_Connected)
        Return Form
    End Function

    ''' <summary>
    ''' The text of Mono's message box.
    ''' </summary>
    Protected Shared Function MessageText(ByVal Box As Form) As String
        Return CStr(Box.GetType.GetField("msgbox_text", BindingFlags.NonPublic Or BindingFlags.Instance).GetValue(Box))
    End Function

    ''' <summary>
    ''' Picks FileName in the next file dialog as a user does: enters it as the file name, then Open.
    ''' </summary>
    Protected Shared Sub ChooseInFileDialog(ByVal FileName As String)
        WhenWindowOpens(Sub(Dialog)
                            Dim Controls As List(Of Control) = AllControls(Dialog)
                            Controls.OfType(Of ComboBox).First(Function(Box) Box.DropDownStyle = ComboBoxStyle.DropDown).Text = FileName
                            Controls.OfType(Of Button).First(Function(Button) Button.Text.Replace("&", "") = "Open").PerformClick()
                        End Sub)
    End Sub

    Private Shared Function AllControls(ByVal Parent As Control) As List(Of Control)
        Dim Found As New List(Of Control)
        For Each Child As Control In Parent.Controls
            Found.Add(Child)
            Found.AddRange(AllControls(Child))
        Next
        Return Found
    End Function

    ''' <summary>
    ''' Answers the next modal window (a message box or a dialog) by Answer.
    ''' </summary>
    Protected Shared Sub WhenWindowOpens(ByVal Answer As Action(Of Form))
        Dim Poll As New Timer With {.Interval = 200}
        AddHandler Poll.Tick, Sub()
                                  Dim Opened As Form = Application.OpenForms.Cast(Of Form).LastOrDefault(Function(F) F.Modal)
                                  If Opened Is Nothing Then Exit Sub
                                  Poll.Stop()
                                  Answer(Opened)
                              End Sub
        Poll.Start()
    End Sub

End Class
