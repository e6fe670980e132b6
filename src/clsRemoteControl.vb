' Finds a Relax device on a serial port and talks to it. It lists COM ports through a WMI query
' and SerialPort.GetPortNames, opens each candidate in turn, sends a query and then an '@' probe,
' and accepts the first port whose reply contains '@' and a version number above 0.5. All methods
' share one SerialPort in Com1, which ClearCom, CreateNewSerialPort and ResetCom repeatedly close,
' dispose and rebuild at a new baud rate. They also share one receive buffer, ComEingang, which
' ReadPort fills and StartRemote and CheckComEingang read. Set_My_Parent must be called first,
' because it creates the port and nearly every method writes to the parent form's report;
' Set_Exclusions must be called before GetFriendlyNames. Progress, labels and results go straight
' into the parent form, and waits pump the message loop with Application.DoEvents.
#Region "Imports"

Imports System.Globalization
Imports System.IO
Imports System.IO.Ports
Imports System.Text
Imports System.Threading
Imports System.Management

#End Region ' Imports

#Region "Class Declaration"

''' <summary>
''' Summary description for clsRemoteControl
''' </summary>
<Serializable()> Friend Class clsRemoteControl
    Implements IMN_Class

#End Region ' Class Declaration

#Region "Private Declarations"

    ''' <summary>
    ''' The single port used for all probing. Each baud-rate change replaces it with a new instance,
    ''' so a reference taken earlier points to a disposed port once ClearCom has run.
    ''' </summary>
    Friend WithEvents Com1 As SerialPort

    ''' <summary>
    ''' BaseStream of the open port. Every close path closes it before calling Com1.Close, and
    ''' ClearCom disposes and clears it.
    ''' </summary>
    Friend Com1Stream As Stream = Nothing

    Private disposed As Boolean = False

    Private MyParent As frmReflectometer = Nothing

    ''' <summary>
    ''' Culture taken from the creating thread at construction. It is used only to format numbers in
    ''' report and error texts.
    ''' </summary>
    Private CI As CultureInfo = Thread.CurrentThread.CurrentCulture

    Private IsConnected As Boolean = False

    Private WithEvents Uhr As System.Windows.Forms.Timer = Nothing

    ''' <summary>
    ''' Substrings to reject. A port whose friendly name contains any of them is left out by
    ''' GetFriendlyNames and recorded in RestrictedPorts.
    ''' </summary>
    Private Exclusions() As String

    ''' <summary>
    ''' VB Collection keyed by port name, with the constant "ComPortName" as item. GetFriendlyNames
    ''' rebuilds it on every call, and the GetPortNames pass of FindRelax checks it, so excluded
    ''' ports are not probed.
    ''' </summary>
    Private RestrictedPorts As New Collection

    ''' <summary>
    ''' True while a FindRelax scan runs; exposed through IsBusy.
    ''' </summary>
    Private Beschäftigt As Boolean = False
    ''' <summary>
    ''' Text that ReadPort gathers from the port. ReadPort empties it when it starts, and
    ''' StartRemote and CheckComEingang inspect it afterwards.
    ''' </summary>
    Private ComEingang As String = String.Empty
    ''' <summary>
    ''' Version text that StartRemote cuts out of the '@' reply. Each FindRelax call resets it to
    ''' empty.
    ''' </summary>
    Private RelaxVersion As String = String.Empty
    ''' <summary>
    ''' ReadPort sets this once '@' has arrived so its loop ends early, and resets it before and
    ''' after the loop.
    ''' </summary>
    Private Abbrechen As Boolean = False


#End Region ' Private Declarations

#Region "Properties"

    ''' <summary>
    ''' Assigning the parent also builds the serial port at 38400 baud, so this must be the first
    ''' call on a new instance; almost every other member dereferences MyParent.
    ''' </summary>
    Friend WriteOnly Property Set_My_Parent() As frmReflectometer Implements IMN_Class.Set_My_Parent
        Set(ByVal value As frmReflectometer)

            MyParent = value

            MyParent._Report.Append(" - start clsRemoteControle, Sub New" & vbNewLine)

            CreateNewSerialPort(38400)

        End Set
    End Property

    ''' <summary>
    ''' Must be set before GetFriendlyNames runs. Otherwise its exclusion loop throws, the exception
    ''' is logged and GetFriendlyNames returns Nothing.
    ''' </summary>
    Friend WriteOnly Property Set_Exclusions() As String()
        Set(ByVal value() As String)
            Exclusions = value
        End Set
    End Property

    Friend ReadOnly Property Is_Disposed() As Boolean Implements IMN_ALL.Is_Disposed
        Get
            Return disposed
        End Get
    End Property

    Friend ReadOnly Property IsBusy() As Boolean
        Get
            Return Beschäftigt
        End Get
    End Property

    ''' <summary>
    ''' FindRelax clears the flag when it starts and sets it when it finds a device; the setter also
    ''' lets callers change it.
    ''' </summary>
    Friend Property Is_Connected() As Boolean
        Get
            Return IsConnected
        End Get
        Set(ByVal value As Boolean)
            IsConnected = value
        End Set
    End Property


    Friend ReadOnly Property Relax_Version() As String
        Get
            Return RelaxVersion
        End Get
    End Property

    ''' <summary>
    ''' Used as the prefix of WriteError messages. CleanUP sets it to Nothing, and VB concatenation
    ''' treats Nothing as empty text, so errors logged after cleanup carry an empty class name.
    ''' </summary>
    Private ClassName As String = "clsRemoteControl"
    Friend ReadOnly Property Class_Name() As String Implements IMN_ALL.Class_Name
        Get
            Return ClassName
        End Get
    End Property
#End Region ' Properties

#Region "IMN_ALL Methods"

#Region "Dispose Methods"

    ''' <summary>
    ''' Mutual implementation of Dispose.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Releases the port only when disposing is True and the object has not been disposed yet.
        ' The flag is set in both cases, so a second call does nothing and StartRemote then
        ' answers "DISPOSED".
        Try
            If Not disposed Then
                If disposing Then
                    CleanUP()
                End If
            End If
            disposed = True
        Catch ex As Exception
            WriteError("Overridable Overloads Sub Dispose", ex)
        End Try
    End Sub 'Dispose(ByVal disposing As Boolean)

    Friend Overloads Sub Dispose()
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            WriteError("Overloads Sub Dispose", ex)
        End Try
    End Sub 'Dispose()

    ''' <summary>
    ''' Routes IDisposable.Dispose to the Friend Dispose so that explicit calls and Using blocks
    ''' share one path.
    ''' </summary>
    Private Sub Dispose2() Implements IDisposable.Dispose
        Dispose()
    End Sub


#End Region ' Dispose Methods

    ''' <summary>
    ''' Reached through Dispose(True). It stops the timer and releases the port through ClearCom.
    ''' The first line dereferences MyParent outside the Try, so the parent must still be assigned.
    ''' </summary>
    Private Sub CleanUP() Implements IMN_ALL.CleanUP
        MyParent._Report.Append(" - start clsRemoteControle, Sub CleanUP" & vbNewLine)

        Try
            ClassName = String.Empty
            ClassName = Nothing

            If Uhr IsNot Nothing Then
                Uhr.Enabled = False
                Uhr = Nothing
            End If

            If Com1 IsNot Nothing Then
                ClearCom(False)
            End If

        Catch ex As Exception
            WriteError("Sub CleanUPe", ex)
        End Try
    End Sub 'CleanUP

    ''' <summary>
    ''' Builds the message from the class name, the caller label and the exception text, and passes
    ''' it to the parent's WriteErrorM. Any failure here, including a missing parent, is swallowed,
    ''' so logging never throws back into the caller's Catch block.
    ''' </summary>
    Private Overloads Sub WriteError(ByVal Caller As String, ByVal e As Exception) Implements IMN_ALL.WriteError
        Try
            Dim myText As String = "Class " & ClassName & ", " & Caller & vbNewLine & e.ToString

            MyParent.WriteErrorM(myText, e)
        Catch ex As Exception
        End Try
    End Sub

#End Region ' IMN_ALL Methods


#Region "Constructor"

    ''' <summary>
    ''' The port is not built here; Set_My_Parent builds it.
    ''' </summary>
    Friend Sub New()
        disposed = False

    End Sub

#End Region ' Constructor

#Region "Private Methods"

    ''' <summary>
    ''' Builds a new, unopened port with 1 KB buffers, the given baud rate, 8 data bits, no parity,
    ''' one stop bit and no handshake. The port name stays at its default until SetRelax or ResetCom
    ''' sets it. Com1 is overwritten without closing the previous instance, so callers that may
    ''' already hold a port run ClearCom first, as FindRelax1, FindRelax2 and ResetCom do.
    ''' </summary>
    Private Sub CreateNewSerialPort(ByVal BaudRate As Integer)

        MyParent._Report.Append(" - start clsRemoteControle, Sub CreateNewSerialPort, BaudRate = " & BaudRate.ToString(CI) & vbNewLine)

        Try
            Com1 = New SerialPort

            If Com1.IsOpen Then
                ' schließen
                Com1Stream = Com1.BaseStream
                Try
                    Com1Stream.Close()
                Catch ex As Exception
                End Try
                Com1.Close()
            End If

            '# Pre-store the packet size, READ and WRITE buffers
            Com1.ReadBufferSize = 1024
            Com1.WriteBufferSize = 1024

            '# Handshake with the serial port
            Com1.BaudRate = BaudRate
            Com1.Encoding = Encoding.GetEncoding(1252) ' ANSI Western European
            Com1.Parity = Parity.None
            Com1.DataBits = 8
            Com1.StopBits = StopBits.One
            Com1.Handshake = Handshake.None

            MyParent._Report.Append(" - new serial port created with BaudRate = " & BaudRate.ToString(CI) & vbNewLine)
        Catch ex As Exception
            WriteError("Sub CreateNewSerialPort, BaudRate = " & BaudRate.ToString(CI), ex)
        End Try

    End Sub ' CreateNewSerialPort

    ''' <summary>
    ''' Reopens the same port name at a new baud rate: it saves the name, tears down the old port
    ''' with ClearCom, builds a new one and opens it. When there is no port it does nothing. If
    ''' opening fails, the error is logged and Com1 is left as a new, closed port carrying that
    ''' name.
    ''' </summary>
    Friend Sub ResetCom(ByVal BaudRate As Integer)
        Try
            MyParent._Report.Append(" - start clsRemoteControle, Sub ResetCom, BaudRate = " & BaudRate.ToString(CI) & vbNewLine)

            If Com1 IsNot Nothing Then
                ' The name is saved here because ClearCom sets Com1 to Nothing.
                Dim PortName As String = Com1.PortName

                ClearCom(True)

                CreateNewSerialPort(BaudRate)

                If Com1.IsOpen Then
                    ' schließen
                    Com1Stream = Com1.BaseStream
                    Try
                        Com1Stream.Close()
                    Catch ex As Exception
                    End Try
                    Com1.Close()
                End If

                ' Puts the saved name on the new instance before it is opened.
                Com1.PortName = PortName

                If Not Com1.IsOpen Then
                    Com1.Open()
                    Com1Stream = Com1.BaseStream
                End If

                MyParent._Report.Append(" - ResetCom to " & BaudRate.ToString(CI) & " and name = " & PortName & vbNewLine)
            End If
        Catch ex As Exception
            WriteError("Sub ResetCom, BaudRate = " & BaudRate.ToString(CI), ex)
        End Try
    End Sub ' ResetCom

    ''' <summary>
    ''' Closes the stream and the port, disposes the port, sets Com1 to Nothing, disposes the stream
    ''' and asks the parent to collect garbage. Closing and disposing each sit in their own Try that
    ''' discards errors, so a port that is already gone still ends up released and cleared. The
    ''' caller must make sure Com1 is not Nothing; otherwise reading PortName fails, the outer
    ''' handler logs it and nothing is released. WriteInfo only appears in the error text.
    ''' </summary>
    Private Sub ClearCom(ByVal WriteInfo As Boolean)
        Try
            MyParent._Report.Append(" - start clsRemoteControle, Sub ClearCom" & vbNewLine)

            Dim PortName As String = Com1.PortName
            MyParent._Report.Append(" - clsRemoteControl ResetCom old name : " & PortName & vbNewLine)

            Try
                If Com1.IsOpen Then
                    ' schließen
                    Com1Stream = Com1.BaseStream
                    Try
                        Com1Stream.Close()
                        MyParent._Report.Append(" - serial port base stream closed" & vbNewLine)
                    Catch ex As Exception
                    End Try
                    Com1.Close()
                End If

                ' Lets the form process pending messages between the close, dispose and clear
                ' steps.
                Application.DoEvents()

                MyParent._Report.Append(" - serial port " & PortName & " closed" & vbNewLine)
            Catch ex As Exception
            End Try

            Try
                Com1.Dispose()
                Application.DoEvents()
                MyParent._Report.Append(" - serial port " & PortName & " disposed" & vbNewLine)
            Catch ex As Exception
            End Try

            Com1 = Nothing
            Application.DoEvents()
            MyParent._Report.Append(" - serial port " & PortName & " set to nothing" & vbNewLine)

            If Com1Stream IsNot Nothing Then
                Com1Stream.Dispose()
                Com1Stream = Nothing
            End If

            MyParent.CollectGarbage()

        Catch ex As Exception
            WriteError("Sub ClearCom, WriteInfo = " & WriteInfo.ToString, ex)
        End Try
    End Sub ' ClearCom

    ''' <summary>
    ''' Compares Name exactly and case-sensitively with the current GetPortNames list, scanned from
    ''' last to first. Returns False when the name is not found or the list cannot be read.
    ''' </summary>
    Private Function IsPortAvailable2(ByVal Name As String) As Boolean
        MyParent._Report.Append(" - start clsRemoteControle, Function IsPortAvailable2, Name = " & Name & vbNewLine)

        Try
            Dim oPorts() As String = SerialPort.GetPortNames

            Dim oPort As String = String.Empty
            Dim cnt As Integer = oPorts.GetUpperBound(0)
            For i As Integer = cnt To 0 Step -1
                oPort = oPorts(i)
                MyParent._Report.Append(" - Function IsPortAvailable2 for COM " & Name & ", GetPortNames(" & i.ToString(CI) & ") is " & oPort & vbNewLine)
                If oPort = Name Then
                    Return True
                End If
            Next

        Catch ex As Exception
            WriteError("Function IsPortAvailable2, Name = " & Name.ToString, ex)
        End Try
        Return False
    End Function

#End Region ' Private Methods


#Region "Methods for Relax"

    ''' <summary>
    ''' Searches at 19200 baud and records device version 1 on success. The first pass probes the
    ''' ports from GetFriendlyNames, last to first. The second pass probes ports from GetPortNames
    ''' that were neither in the first list nor restricted. The first port for which SetRelax
    ''' returns "@" wins: IsConnected becomes True, that port stays open in Com1 and the function
    ''' returns True. Otherwise it returns False, and Com1 stays on the last port tried.
    ''' </summary>
    Friend Function FindRelax1() As Boolean
        Dim oPort As String = String.Empty
        Dim HWAnswer As String = String.Empty
        IsConnected = False
        RelaxVersion = String.Empty

        Dim cPorts2() As String = Nothing

        MyParent._Report.Append(" - start clsRemoteControle, Sub FindRelax" & vbNewLine)
        Try
            If Com1 IsNot Nothing Then
                ClearCom(False)
            End If

            ' Builds a fresh port at the search baud rate, so SetRelax only has to set the name
            ' and open it.
            CreateNewSerialPort(19200)

            If MyParent.IsDisposed Or disposed Then Return False

            Beschäftigt = True

            HWAnswer = String.Empty

            If MyParent.IsDisposed Or disposed Then Return False

            ' GetFriendlyNames returns Nothing after an error. The empty array put in its place
            ' keeps Length and the Array.IndexOf check in the second pass working.
            cPorts2 = If(GetFriendlyNames(), New String() {})

            If cPorts2.Length > 0 Then
                For i As Integer = 0 To cPorts2.GetUpperBound(0)
                    MyParent._Report.Append(" - found port " & cPorts2(i) & " in " & " GetFriendlyNames" & vbNewLine)
                Next
            End If

            If cPorts2.Length = 0 Then
                IsConnected = False
                Beschäftigt = False
                MyParent._Report.Append(" - GetFriendlyNames return nothing" & vbNewLine)
            Else
                MyParent.ProgressBar2.Minimum = 0
                MyParent.ProgressBar2.Value = 0
                ' Maximum is the upper bound. With three ports it is 2, and j takes the values 0,
                ' 1 and 2; the guard keeps Value from going past Maximum.
                MyParent.ProgressBar2.Maximum = cPorts2.GetUpperBound(0)
                MyParent.ProgressBar2.Visible = True

                Dim j As Integer = 0
                For i As Integer = cPorts2.GetUpperBound(0) To 0 Step -1
                    oPort = cPorts2(i)

                    MyParent.lblCOM.Text = "Testing " & oPort
                    MyParent.lblCOM.Refresh()

                    If MyParent.ProgressBar2.Maximum >= j Then
                        MyParent.ProgressBar2.Value = j
                    End If
                    j += 1
                    MyParent.ProgressBar2.Refresh()

                    MyParent.lblInfo.Text = "Looking for Relax device on " & oPort & " ..."
                    MyParent._Report.Append(" - FindRelax is looking at COM " & oPort & " from " & " GetFriendlyNames" & vbNewLine)

                    Try
                        ' With a silent device each port costs about 10.5 s: a 5 s read after '?',
                        ' a 0.5 s pause, then another 5 s read after '@'.
                        HWAnswer = SetRelax(oPort)
                        If HWAnswer = "@" Then
                            MyParent._Report.Append(" - connected to " & oPort & " from GetFriendlyNames" & vbNewLine)
                            IsConnected = True
                            MyParent.ProgressBar2.Visible = False
                            ' FindRelax2 records version 2 here. SetRelaxToUpdateMode maps version
                            ' 1 to 9600 baud and any other version to 38400.
                            MyParent._ConnectedDevice.DeviceVersion = 1
                            Beschäftigt = False
                            Return True
                        End If
                    Catch ex As Exception
                        WriteError("Sub FindRelax (1)", ex)
                    End Try
                Next
            End If

            If MyParent.IsDisposed Or disposed Then
                MyParent._Report.Append(" - frmRelax is Disposed" & vbNewLine)
                MyParent.ProgressBar2.Visible = False
                Return False
            End If

            ' HWAnswer still holds the reply from the last port of the first pass, or empty text
            ' if none was probed.
            MyParent._Report.Append(" - received answer = " & HWAnswer & vbNewLine)
            MyParent._Report.Append(" - port not found in GetFriendlyNames" & vbNewLine)
            Dim cPorts3() As String = SerialPort.GetPortNames
            If cPorts3.Length = 0 Then
                IsConnected = False
                Beschäftigt = False
                MyParent._Report.Append(" - cPorts2.Length = 0" & vbNewLine)
            Else
                MyParent.ProgressBar2.Minimum = 0
                MyParent.ProgressBar2.Value = 0
                MyParent.ProgressBar2.Maximum = cPorts3.GetUpperBound(0)

                Dim j As Integer = 0
                For i As Integer = cPorts3.GetUpperBound(0) To 0 Step -1
                    Try
                        oPort = cPorts3(i)

                        MyParent.lblCOM.Text = "Testing " & oPort
                        MyParent.lblCOM.Refresh()

                        If MyParent.ProgressBar2.Maximum >= j Then
                            MyParent.ProgressBar2.Value = j
                        End If
                        j += 1
                        MyParent.ProgressBar2.Refresh()

                        MyParent.lblInfo.Text = "Looking for Relax device on " & oPort & " ..."
                        MyParent._Report.Append(" - FindRelax is looking at COM " & oPort & " from " & " SerialPort.GetPortNames" & vbNewLine)

                        ' Skips ports already probed in the first pass and ports that
                        ' GetFriendlyNames marked as restricted.
                        If Array.IndexOf(cPorts2, oPort) = -1 Then
                            If Not RestrictedPorts.Contains(oPort) Then
                                HWAnswer = SetRelax(oPort)
                                If HWAnswer = "@" Then
                                    MyParent._Report.Append(" - connected to " & oPort & " from SerialPort.GetPortNames" & vbNewLine)
                                    IsConnected = True
                                    MyParent.ProgressBar2.Visible = False
                                    MyParent._ConnectedDevice.DeviceVersion = 1
                                    Beschäftigt = False
                                    Return True
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        WriteError("Sub FindRelax (2)", ex)
                    End Try
                Next
            End If
            Beschäftigt = False

        Catch ex As Exception
            WriteError("Sub FindRelax (3)", ex)
        End Try

        MyParent.ProgressBar2.Visible = False
        Return False
    End Function

    ''' <summary>
    ''' Same two-pass search as FindRelax1, but at 38400 baud and recording device version 2 on
    ''' success. Its error labels are the same as FindRelax1's.
    ''' </summary>
    Friend Function FindRelax2() As Boolean
        Dim oPort As String = String.Empty
        Dim HWAnswer As String = String.Empty
        IsConnected = False
        RelaxVersion = String.Empty

        Dim cPorts2() As String = Nothing

        MyParent._Report.Append(" - start clsRemoteControle, Sub FindRelax" & vbNewLine)
        Try
            If Com1 IsNot Nothing Then
                ClearCom(False)
            End If

            ' A Relax that answers at 38400 baud is counted as version 2 below.
            CreateNewSerialPort(38400)

            If MyParent.IsDisposed Or disposed Then Return False

            Beschäftigt = True

            HWAnswer = String.Empty

            If MyParent.IsDisposed Or disposed Then Return False

            cPorts2 = If(GetFriendlyNames(), New String() {})

            If cPorts2.Length > 0 Then
                For i As Integer = 0 To cPorts2.GetUpperBound(0)
                    MyParent._Report.Append(" - found port " & cPorts2(i) & " in " & " GetFriendlyNames" & vbNewLine)
                Next
            End If

            If cPorts2.Length = 0 Then
                IsConnected = False
                Beschäftigt = False
                MyParent._Report.Append(" - GetFriendlyNames return nothing" & vbNewLine)
            Else
                MyParent.ProgressBar2.Minimum = 0
                MyParent.ProgressBar2.Value = 0
                MyParent.ProgressBar2.Maximum = cPorts2.GetUpperBound(0)
                MyParent.ProgressBar2.Visible = True

                Dim j As Integer = 0
                For i As Integer = cPorts2.GetUpperBound(0) To 0 Step -1
                    oPort = cPorts2(i)

                    MyParent.lblCOM.Text = "Testing " & oPort
                    MyParent.lblCOM.Refresh()

                    If MyParent.ProgressBar2.Maximum >= j Then
                        MyParent.ProgressBar2.Value = j
                    End If
                    j += 1
                    MyParent.ProgressBar2.Refresh()

                    MyParent.lblInfo.Text = "Looking for Relax device on " & oPort & " ..."
                    MyParent._Report.Append(" - FindRelax is looking at COM " & oPort & " from " & " GetFriendlyNames" & vbNewLine)

                    Try
                        HWAnswer = SetRelax(oPort)
                        If HWAnswer = "@" Then
                            MyParent._Report.Append(" - connected to " & oPort & " from GetFriendlyNames" & vbNewLine)
                            IsConnected = True
                            MyParent.ProgressBar2.Visible = False
                            ' Version 2 tells the caller that this device was found at 38400 baud.
                            MyParent._ConnectedDevice.DeviceVersion = 2
                            Beschäftigt = False
                            Return True
                        End If
                    Catch ex As Exception
                        WriteError("Sub FindRelax (1)", ex)
                    End Try
                Next
            End If

            If MyParent.IsDisposed Or disposed Then
                MyParent._Report.Append(" - frmRelax is Disposed" & vbNewLine)
                MyParent.ProgressBar2.Visible = False
                Return False
            End If

            MyParent._Report.Append(" - received answer = " & HWAnswer & vbNewLine)
            MyParent._Report.Append(" - port not found in GetFriendlyNames" & vbNewLine)
            Dim cPorts3() As String = SerialPort.GetPortNames
            If cPorts3.Length = 0 Then
                IsConnected = False
                Beschäftigt = False
                MyParent._Report.Append(" - cPorts2.Length = 0" & vbNewLine)
            Else
                MyParent.ProgressBar2.Minimum = 0
                MyParent.ProgressBar2.Value = 0
                MyParent.ProgressBar2.Maximum = cPorts3.GetUpperBound(0)

                Dim j As Integer = 0
                For i As Integer = cPorts3.GetUpperBound(0) To 0 Step -1
                    Try
                        oPort = cPorts3(i)

                        MyParent.lblCOM.Text = "Testing " & oPort
                        MyParent.lblCOM.Refresh()

                        If MyParent.ProgressBar2.Maximum >= j Then
                            MyParent.ProgressBar2.Value = j
                        End If
                        j += 1
                        MyParent.ProgressBar2.Refresh()

                        MyParent.lblInfo.Text = "Looking for Relax device on " & oPort & " ..."
                        MyParent._Report.Append(" - FindRelax is looking at COM " & oPort & " from " & " SerialPort.GetPortNames" & vbNewLine)

                        ' As in FindRelax1, a port that GetFriendlyNames excluded appears only in
                        ' RestrictedPorts, not in cPorts2, so this second check is what keeps it
                        ' from being probed.
                        If Array.IndexOf(cPorts2, oPort) = -1 Then
                            If Not RestrictedPorts.Contains(oPort) Then
                                HWAnswer = SetRelax(oPort)
                                If HWAnswer = "@" Then
                                    MyParent._Report.Append(" - connected to " & oPort & " from SerialPort.GetPortNames" & vbNewLine)
                                    IsConnected = True
                                    MyParent.ProgressBar2.Visible = False
                                    MyParent._ConnectedDevice.DeviceVersion = 2
                                    Beschäftigt = False
                                    Return True
                                End If
                            End If
                        End If
                    Catch ex As Exception
                        WriteError("Sub FindRelax (2)", ex)
                    End Try
                Next
            End If
            Beschäftigt = False

        Catch ex As Exception
            WriteError("Sub FindRelax (3)", ex)
        End Try

        MyParent.ProgressBar2.Visible = False
        Return False
    End Function

    ''' <summary>
    ''' Points Com1 at PortName, opens it and returns StartRemote's answer: "@" for a recognised
    ''' Relax, empty text otherwise, "DISPOSED" after disposal or "ERROR" after a failure there. If
    ''' closing, renaming or opening the port fails, the error is logged and empty text is returned.
    ''' Com1 must already exist.
    ''' </summary>
    Friend Function SetRelax(ByVal PortName As String) As String
        Dim Antwort As String = String.Empty

        MyParent._Report.Append(" - start clsRemoteControle, Function SetRelax, PortName = " & PortName & vbNewLine)

        Try
            If Com1.IsOpen Then
                ' schließen
                Com1Stream = Com1.BaseStream
                Try
                    Com1Stream.Close()
                Catch ex As Exception
                End Try
                Com1.Close()
            End If

            ' SerialPort refuses a new PortName while the port is open, which is why the port is
            ' closed first.
            Com1.PortName = PortName
            Com1.Open()
            Com1Stream = Com1.BaseStream
            MyParent._Report.Append(" - set port name to " & Com1.PortName & ", BaseStream initialized" & vbNewLine)

            Antwort = StartRemote()

        Catch ex As Exception
            WriteError("Function SetRelax, PortName = " & PortName, ex)
        End Try

        Return Antwort
    End Function

#End Region ' Methods for Relax

#Region "Methods for PC"

    ''' <summary>
    ''' Runs a two-step handshake. It sends '?' framed by ASCII STX and ETX, reads any reply and
    ''' lets CheckComEingang identify the device type from it. It then sends '@', pauses 500 ms and
    ''' reads again; success needs '@' in the reply and a version above 0.5. Returns "@" on success,
    ''' empty text otherwise, "DISPOSED" once disposed and "ERROR" after an exception.
    ''' </summary>
    Friend Function StartRemote() As String
        Try
            MyParent._Report.Append(" - start clsRemoteControle, Function StartRemote" & vbNewLine)

            If disposed Then Return "DISPOSED"

            Com1.Write(Chr(2) & "?" & Chr(3))
            MyParent._Report.Append(" - write one ? to port " & Com1.PortName & vbNewLine)
            ' This read ends early only if the reply contains '@'; otherwise it runs for the full
            ' 5 s.
            ReadPort(True)
            If ComEingang.Trim.Length > 0 Then
                MyParent._Report.Append(" - received one ? at port " & Com1.PortName & vbNewLine)
                MyParent._Report.Append(" - Relax answer is " & ComEingang & vbNewLine)
                CheckComEingang()
                ComEingang = String.Empty
            End If

            Com1.Write("@")
            MyParent._Report.Append(" - write one @ to port " & Com1.PortName & vbNewLine)

            Wait(500)

            ReadPort(True)

            If ComEingang.Trim.Length > 0 Then
                If ComEingang.IndexOf("@", StringComparison.CurrentCulture) > -1 Then
                    MyParent._Report.Append(" - received one @ at port " & Com1.PortName & vbNewLine)
                    ' Example: the reply "@ Relax 1.3" becomes " Relax 1.3" without '@', then "
                    ' relax 1.3", then "  1.3", and after Trim "1.3". Val gives 1.3, which is
                    ' above 0.5, so the device is accepted. A bare "@" leaves empty text, Val
                    ' gives 0 and the device is rejected.
                    RelaxVersion = ComEingang.Replace("@", "")
                    RelaxVersion = LCase(RelaxVersion)
                    RelaxVersion = RelaxVersion.Replace("relax", "")
                    RelaxVersion = RelaxVersion.Trim
                    ' Val reads leading digits with '.' as the decimal separator whatever the
                    ' culture, and stops at the first character that is not numeric. So "1.3b"
                    ' gives 1.3 and "v1.3" gives 0.
                    If Val(RelaxVersion) > 0.5 Then
                        MyParent._Report.Append(" - found Relax version " & RelaxVersion & vbNewLine)
                        ComEingang = String.Empty
                        Return "@"
                    Else
                        MyParent._Report.Append(" - no Relax found" & vbNewLine)
                        ComEingang = String.Empty
                        Return String.Empty
                    End If
                Else
                    Return String.Empty
                End If
            Else
                Return String.Empty
            End If

        Catch ex As Exception
            WriteError("Function StartRemote", ex)
            ComEingang = "ERROR"
        End Try
        ' Reached only after an exception, because every normal path returns inside the Try.
        Return ComEingang
    End Function

    ''' <summary>
    ''' Empties ComEingang, then keeps appending whatever the port holds until '@' appears, the
    ''' parent's Break flag is set, or 5000 ms have passed since the start. With UseWait it pauses
    ''' 50 ms between polls through Wait, which pumps the message loop; without it the loop polls
    ''' continuously. Opens the port if it is closed.
    ''' </summary>
    Private Sub ReadPort(ByVal UseWait As Boolean)
        Try
            MyParent._Report.Append(" - start clsRemoteControle, Sub ReadPort" & vbNewLine)

            Abbrechen = False
            ComEingang = String.Empty

            If Not Com1.IsOpen Then Com1.Open()

            Dim StartTicks As Integer = Environment.TickCount

            Do
                ComEingang &= Com1.ReadExisting
                If ComEingang.Trim.Length > 0 Then
                    If ComEingang.IndexOf("@", StringComparison.CurrentCulture) > -1 Then Abbrechen = True
                End If
                If UseWait Then Wait(50)
            Loop Until MyParent.Break Or Environment.TickCount > StartTicks + 5000 Or Abbrechen

            Abbrechen = False

        Catch ex As Exception
            WriteError("Sub ReadPort, UseWait = " & UseWait.ToString, ex)
        End Try
    End Sub

    ''' <summary>
    ''' Blocks the calling thread for the given time, processing pending window messages just before
    ''' and just after the sleep. Messages that arrive during the sleep wait until it ends.
    ''' </summary>
    Friend Sub Wait(ByVal Milliseconds As Integer)
        Try
            Application.DoEvents()
            Thread.Sleep(Milliseconds)
            Application.DoEvents()
        Catch ex As Exception
            WriteError("Sub Wait2, Milliseconds = " & Milliseconds.ToString(CI), ex)
        End Try
    End Sub

#End Region ' Methods for PC

    ''' <summary>
    ''' The parameterless form returns port names, not full device names.
    ''' </summary>
    Friend Function GetFriendlyNames() As String()
        Return GetFriendlyNames(False)
    End Function

    ''' <summary>
    ''' Queries WMI Win32_PnPEntity for devices of one device class and matches each device Name to
    ''' a port from GetPortNames by the suffix "(COMx)": "USB Serial Port (COM5)" matches COM5.
    ''' Ports whose name contains an exclusion go into RestrictedPorts instead. Returns port names,
    ''' or full names when SendFullName is True, in the dictionary's enumeration order. The result
    ''' is empty if nothing matches and Nothing if anything throws.
    ''' </summary>
    Friend Function GetFriendlyNames(ByVal SendFullName As Boolean) As String()
        MyParent._Report.Append(" - start clsRemoteControle, Function GetFriendlyNames" & vbNewLine)

        Dim fnames As New Dictionary(Of String, String)

        Dim FriendlyNames() As String = Nothing

        Try
            ' The GUID contains no WQL LIKE wildcard characters, so the LIKE in the query compares
            ' for equality.
            Dim oReturn As ManagementObjectCollection = GetManagementObjectCollection("Win32_PnPEntity", "ClassGuid", "{4D36E978-E325-11CE-BFC1-08002BE10318}")
            Dim oPorts() As String = SerialPort.GetPortNames

            ' Cleared so that the restrictions reflect only this enumeration.
            If RestrictedPorts.Count > 0 Then RestrictedPorts.Clear()

            Dim cnt As Integer = 0
            For Each searchResult As ManagementObject In oReturn
                Dim eachFriendlyName As String = searchResult("Name").ToString()

                For Each oPort As String In oPorts
                    MyParent._Report.Append(" - oPort = " & oPort & vbNewLine)
                    ' The parentheses keep short names from matching longer ones: "(COM1)" does
                    ' not match a name ending in "(COM10)".
                    If eachFriendlyName.EndsWith(String.Format(CI, "({0})", oPort), StringComparison.CurrentCulture) Then
                        MyParent._Report.Append(" - GetFriendlyNames(" & cnt.ToString(CI) & ") = " & eachFriendlyName & vbNewLine)

                        Dim CheckOK As Boolean = True
                        For i As Integer = 0 To Exclusions.GetUpperBound(0)
                            If eachFriendlyName.IndexOf(Exclusions(i), StringComparison.CurrentCulture) > -1 Then
                                CheckOK = False
                                ' Collection.Add takes the item first and the key second, so the
                                ' port name is the key. Adding the same port twice throws, as does
                                ' a second fnames.Add for the same port; the outer handler logs it
                                ' and the function returns Nothing.
                                RestrictedPorts.Add("ComPortName", oPort)
                                MyParent._Report.Append(" - found restricted COM port " & oPort & ", restriction = " & Exclusions(i) & vbNewLine)
                                Exit For
                            End If
                        Next

                        If CheckOK Then fnames.Add(oPort, eachFriendlyName)
                        ' Counts matched devices, excluded ones included; the count appears only
                        ' in the report text.
                        cnt += 1
                    End If
                Next
            Next
            oReturn.Dispose()

            ' With no matches, ReDim to upper bound -1 gives an empty array.
            ReDim FriendlyNames(fnames.Count - 1)

            If SendFullName Then
                fnames.Values.CopyTo(FriendlyNames, 0)
            Else
                fnames.Keys.CopyTo(FriendlyNames, 0)
            End If

        Catch ex As Exception
            WriteError("Function GetFriendlyNames, SendFullName = " & SendFullName.ToString(CI), ex)
        End Try

        Return FriendlyNames

    End Function ' GetFriendlyNames

    ''' <summary>
    ''' Builds the WQL text "SELECT * FROM Table WHERE Field LIKE 'Value'" with backslashes and
    ''' single quotes escaped in Value only, runs it and returns the result collection. On an error
    ''' it logs and returns Nothing. The caller disposes the collection.
    ''' </summary>
    Private Function GetManagementObjectCollection(ByVal Table As String,
                                                   ByVal Field As String,
                                                   ByVal Value As String) As ManagementObjectCollection

        MyParent._Report.Append(" - start clsRemoteControle, Function GetManagementObjectCollection" & vbNewLine)

        Try
            ' Backslashes are doubled before quotes are escaped, so the added escape backslashes
            ' are not doubled again: a'b\c becomes a\'b\\c.
            Dim SafeValue As String = Value.Replace("\", "\\").Replace("'", "\'")
            Dim sql As String = "SELECT * FROM " & Table & " WHERE " & Field & " LIKE '" & SafeValue & "'"
            MyParent._Report.Append(" - sql string for GetManagementObjectCollection = " & sql & vbNewLine)
            Using query As New ManagementObjectSearcher(sql)
                Return query.Get
            End Using

        Catch ex As Exception
            WriteError("Function GetManagementObjectCollection, Table = " & Table & ", Field = " & Field & ", Value = " & Value, ex)
            Return Nothing
        End Try

    End Function ' GetManagementObjectCollection

    ''' <summary>
    ''' Waits 1 s, closes the port and reopens the same port name at 9600 baud for version 1 or
    ''' 38400 for any other version. Com1 must exist.
    ''' </summary>
    Friend Sub SetRelaxToUpdateMode(ByVal DeviceVersion As Integer)
        Try
            MyParent._Report.Append(" - start clsRemoteControle, Sub SetRelaxToUpdateMode" & vbNewLine)

            Wait(1000)

            If Com1.IsOpen Then Com1.Close()

            If DeviceVersion = 1 Then
                ResetCom(9600)
            Else
                ResetCom(38400)
            End If

        Catch ex As Exception
            WriteError("Sub SetRelaxToUpdateMode", ex)
        End Try
    End Sub ' SetRelaxToUpdateMode

    ''' <summary>
    ''' Sets the parent's connected device type from the first _DeviceInfos entry whose ReturnCode
    ''' occurs in the reply. The first match wins, so a code that is contained in a later entry's
    ''' code hides that entry. If nothing matches and the reply contains "|2.12", entry 11's type is
    ''' used.
    ''' </summary>
    Private Sub CheckComEingang()
        Try
            For i As Integer = 0 To MyParent._DeviceInfos.GetUpperBound(0)
                If ComEingang.IndexOf(MyParent._DeviceInfos(i).ReturnCode, StringComparison.CurrentCulture) > -1 Then
                    MyParent._ConnectedDevice.ConnectedDevice = MyParent._DeviceInfos(i).DeviceType

                    Exit Sub
                End If
            Next

            If ComEingang.IndexOf("|2.12", StringComparison.CurrentCulture) > -1 Then
                ' Needs at least twelve entries in _DeviceInfos; with fewer, the index fails and
                ' the error is logged.
                MyParent._ConnectedDevice.ConnectedDevice = MyParent._DeviceInfos(11).DeviceType
            End If
        Catch ex As Exception
            WriteError("Sub CheckComEingang", ex)
        End Try
    End Sub ' CheckComEingang

End Class ' clsRemoteControl
