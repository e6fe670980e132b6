Imports System.IO

Public Class SearchTests
    Inherits ProgramTest

    <Fact>
    Public Sub NewDeviceIsFoundAfterTheExclusionsAreReadBack()
        Run(Sub()
                UseBinFiles("QFX")
                File.Delete(Exclusions)
                ' The form is started and closed once with no exclusions.txt, so the search below
                ' runs after a program run that began without that file.
                StartForm().Close()
                ' Generation 2 answers the search at 38400 baud.
                Using PlugIn("QFX", "2.23", 2)
                    Dim Form As frmReflectometer = StartForm()
                    Form.cmdSuchen.PerformClick()
                    Assert.Equal("Reflectometer found on /dev/ttyUSB0, Software Version = 2.23 !", Form.lblInfo.Text)
                    Assert.True(Form._ConnectedDevice.IsNewDevice)
                    Assert.Equal(frmReflectometer.DeviceType.MN_QRelax, CType(Form._ConnectedDevice.ConnectedDevice, frmReflectometer.DeviceType))
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub OldDeviceIsFoundBySecondSearch()
        Run(Sub()
                UseBinFiles("MN")
                ' Generation 1 stays silent to a search unless the line is at 19200 baud, so it is
                ' found only by a search run at that rate.
                Using PlugIn("MN", "2.20", 1)
                    Dim Form As frmReflectometer = StartForm()
                    Form.cmdSuchen.PerformClick()
                    Assert.Equal("Reflectometer found on /dev/ttyUSB0, Software Version = 2.20 !", Form.lblInfo.Text)
                    Assert.False(Form._ConnectedDevice.IsNewDevice)
                    Assert.Equal(1, Form._ConnectedDevice.DeviceVersion)
                    Form.Close()
                End Using
            End Sub)
    End Sub

    <Fact>
    Public Sub WithoutDeviceNoneIsFound()
        Run(Sub()
                UseBinFiles("MN")
                Dim Form As frmReflectometer = StartForm()
                Form.cmdSuchen.PerformClick()
                Assert.Equal("No Reflectometer found!", Form.lblInfo.Text)
                ' After a failed search the button must be usable again.
                Assert.True(Form.cmdSuchen.Enabled)
                Form.Close()
            End Sub)
    End Sub

    <Fact>
    Public Sub PortWhoseNameHoldsAnExclusionIsSkipped()
        Run(Sub()
                UseBinFiles("QFX")
                File.WriteAllText(Exclusions, "USB Serial" & vbCrLf & "Communications Port" & vbCrLf)
                Try
                    Using PlugIn("QFX", "2.23", 2)
                        Dim Form As frmReflectometer = StartForm()
                        Form.cmdSuchen.PerformClick()
                        Assert.Equal("No Reflectometer found!", Form.lblInfo.Text)
                        Form.Close()
                    End Using
                Finally
                    File.Delete(Exclusions)
                End Try
            End Sub)
    End Sub

    <Fact>
    Public Sub WithoutFriendlyNamesTheOsPortNamesAreSearched()
        Run(Sub()
                ' The cases are one generation 1 and one generation 2 device, each with only its
                ' own .bin beside the program.
                For Each Case_ As String() In {New String() {"MN", "2.20", "1"}, New String() {"QFX", "2.23", "2"}}
                    UseBinFiles(Case_(0))
                    Using PlugIn(Case_(0), Case_(1), CInt(Case_(2)))
                        Dim Form As frmReflectometer = StartForm()
                        ' With no exclusions set, the search is expected to take ports from
                        ' SerialPort.GetPortNames, as the report check below requires.
                        Form._COM.Set_Exclusions = Nothing
                        Form.cmdSuchen.PerformClick()
                        Assert.Equal("Reflectometer found on /dev/ttyUSB0, Software Version = " & Case_(1) & " !", Form.lblInfo.Text)
                        Assert.Contains(" - connected to /dev/ttyUSB0 from SerialPort.GetPortNames", Form._Report.ToString)
                        Form.Close()
                    End Using
                Next
            End Sub)
    End Sub

End Class
