Imports System.IO
Imports System.Text
Imports System.Globalization
Imports System.Media
Imports System.Runtime.InteropServices

''' <summary>
''' Windows form that drives a firmware update of a reflectometer. The constructor fixes the target
''' device type from a marker .bin file next to the executable. Load sizes and brands the window and
''' prepares the serial-port helper. The search button then finds the device. The update file comes
''' from a download, a user-chosen .prg file or an embedded resource, and LoadFile hands its bytes
''' to an updater object. Nearly every step appends a line to _Report, which is copied to the
''' clipboard and saved when the form closes.
''' </summary>
<Serializable()>
Public Class frmReflectometer
    Implements IMN_ParentForm

    ''' <summary>
    ''' Load source modes; the constant _Debug_Mode below holds -1, the value of LoadReal.
    ''' </summary>
    Friend Enum DebugMode
        LoadFailed = -99
        LoadReal = -1
        LoadFromInternet = 0
        LoadFromResources = 1
        LoadFromFile = 2
    End Enum
    ''' <summary>
    ''' Device types use even values only. SetDownLoadPathes stores the first-generation download at
    ''' the even value and the second-generation ("2") download at value + 1, so NOV_QRelax = 26
    ''' occupies slots 26 and 27 of the 28-slot array. Keep any new member even, with a free odd
    ''' slot after it.
    ''' </summary>
    Friend Enum DeviceType
        MN_URelax = 0
        MN_QRelax = 2
        MS_QRelax = 4
        PHX_QRelax = 6
        RPC_QRelax = 8
        NOV_QRelax = 26
        Selmetor_URelax = 10
        RALNEDOR_Europe_URelax = 12
        RALNEDOR_Kuba_URelax = 14
        Henry_Cyterio_URelax = 16
        Pelletro_URelax = 18
        Calnedor_URelax = 20
        Talsadex_URelax = 22
        OSP_Europe_URelax = 24
    End Enum
    ''' <summary>
    ''' Each value equals the position of the matching entry in _DeviceInfos as filled by SetNames
    ''' (URA is entry 13, the last), so the result of GetCompanyIndex can index that array directly.
    ''' </summary>
    Private Enum CompanyIndex
        MN = 0
        QFX = 1
        MSC = 2
        PHX = 3
        RPC = 4
        URA = 13
        ACX = 5
        CPE = 6
        RALNEDOR = 7
        HSI = 8
        JAS = 9
        LAP = 10
        M24 = 11
        OSP = 12
    End Enum
    ''' <summary>
    ''' Connection-state values compared against MyInternet.Get_Internet_Status. GetUpdateFile tests
    ''' the status for equality with NO_CONNECTION, OFFLINE and MODEM_BUSY rather than masking
    ''' single bits.
    ''' </summary>
    Friend Enum InternetStatus
        INTERNET_CONNECTION_MODEM = &H1
        INTERNET_CONNECTION_LAN = &H2
        INTERNET_CONNECTION_PROXY = &H4
        INTERNET_CONNECTION_MODEM_BUSY = &H8
        INTERNET_CONNECTION_OFFLINE = &H20
        INTERNET_CONNECTION_CONFIGURED = &H40
        INTERNET_RAS_INSTALLED = &H10
        NO_CONNECTION = -99
    End Enum

    ''' <summary>
    ''' Equals DebugMode.LoadReal.
    ''' </summary>
    Friend Const _Debug_Mode As Integer = -1
    ''' <summary>
    ''' Serial-port helper; CreateNewCom replaces it, and it must exist before cmdSuchen_Click,
    ''' cmdOpenUpdate_Click or LoadFile use it.
    ''' </summary>
    Friend _COM As clsRemoteControl
    Friend _Writer As clsMessageWriter
    ''' <summary>
    ''' Running step log. Methods append to it, and FormClosing copies it to the clipboard and
    ''' passes it to _Writer.SaveMessage.
    ''' </summary>
    Friend _Report As StringBuilder
    Friend _WartenFenster As frmWarten
    ''' <summary>
    ''' Download URLs indexed by DeviceType value, with + 1 for the second-generation file; filled
    ''' at the start of Load.
    ''' </summary>
    Friend _DownloadPathes As String()
    ''' <summary>
    ''' Fourteen entries, one per device, filled by SetNames and addressed by the values of
    ''' CompanyIndex.
    ''' </summary>
    Friend _DeviceInfos As clsDatenDeviceInfo()
    ''' <summary>
    ''' Holds BinFileDevice (type from the marker file), ConnectedDevice, IsNewDevice and
    ''' IsNeutralVersion, which together select file slots, resources, logos and layout.
    ''' </summary>
    Friend _ConnectedDevice As clsDatenConnectedDevice
    Friend _InternVersions As clsDatenSoftwareVersions
    Private CI As CultureInfo
    Private MyInternet As clsInternet
    Private Log_Writer As clsLogWriter
    Private Updater1 As clsUpdateRelax
    Private Updater2 As clsUpdateRelax2
    Private Protocol As StringBuilder
    ''' <summary>
    ''' Two slots. Slot 0 holds the first-generation .prg path and slot 1 the second-generation one
    ''' (name ending in 2.prg); IsNewDevice picks the slot in use. Nothing means no file has been
    ''' chosen yet, while an empty string means the slot was cleared after a cancelled dialog or a
    ''' failed extraction.
    ''' </summary>
    Private UpdateFileName As String()
    Private Abbrechen As Boolean
    ''' <summary>
    ''' Port-name fragments handed to _COM by CreateNewCom: either the 13 defaults from
    ''' CreateExclusionPath or the lines of exclusions.txt.
    ''' </summary>
    Private Exclusions As String()
    Private ExclusionsPath As String
    Friend _VersionPath As String
    Private ClassName As String
    ''' <summary>
    ''' Raw text of the downloaded versions file; GetDownloadVersion splits it into lines.
    ''' </summary>
    Friend _Versions As String

    ''' <summary>
    ''' Lets classes holding this form as parent add text to Protocol.
    ''' </summary>
    Friend WriteOnly Property WriteToProtocol() As String
        Set(ByVal value As String)
            Protocol.Append(value)
        End Set
    End Property
    ''' <summary>
    ''' Flag stored in Abbrechen for classes that hold this form as parent; CleanUp resets it to
    ''' False.
    ''' </summary>
    Friend Property Break() As Boolean
        Set(ByVal value As Boolean)
            Me.Abbrechen = value
        End Set
        Get
            Return Me.Abbrechen
        End Get
    End Property
    Friend ReadOnly Property Class_Name() As String Implements IMN_ALL.Class_Name
        Get
            Return ClassName
        End Get
    End Property
    Friend ReadOnly Property Is_Disposed() As Boolean Implements IMN_ALL.Is_Disposed
        Get
            Return IsDisposed
        End Get
    End Property

    ''' <summary>
    ''' SetNames must run before GetDeviceType, because the latter builds file names from each
    ''' entry's ReturnCode. Both run here, so BinFileDevice is already decided when Load checks it.
    ''' An exception is logged through WriteError and leaves the remaining fields unset.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Try
            ClassName = "frmReflectometer"
            CI = Threading.Thread.CurrentThread.CurrentCulture
            _Report = New StringBuilder(100000)
            Protocol = New StringBuilder(10000)
            _Writer = New clsMessageWriter
            _Writer.Set_My_Parent = Me
            Log_Writer = New clsLogWriter
            Log_Writer.Set_My_Parent = Me
            MyInternet = New clsInternet
            MyInternet.Set_My_Parent = Me
            _InternVersions = New clsDatenSoftwareVersions
            _ConnectedDevice = New clsDatenConnectedDevice
            ' Upper bound 13 gives the 14 slots that SetNames fills; each object must exist before
            ' SetNames writes to it through With.
            ReDim _DeviceInfos(13)
            For i As Integer = 0 To _DeviceInfos.GetUpperBound(0)
                _DeviceInfos(i) = New clsDatenDeviceInfo
            Next
            ' Both slots start as Nothing. cmdWriteUpdate_Click reads that as "no file chosen" and
            ' answers by extracting the embedded resource.
            ReDim UpdateFileName(1)
            ' Thirteen empty slots, so CreateExclusionPath can assign indexes 0 to 12 directly.
            ReDim Exclusions(12)
            ExclusionsPath = Application.StartupPath & "\exclusions.txt"
            SetNames()
            GetDeviceType()
        Catch ex As Exception
            WriteError("Sub New", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The log is put on the clipboard and saved through _Writer while both objects still exist;
    ''' CleanUp later clears them.
    ''' </summary>
    Private Sub frmReflectometer_FormClosing(sender As Object, e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        Try
            _Report.Append(" - close application" & vbCrLf)
            If _Report.Length > 10 Then
                Clipboard.SetText(_Report.ToString)
                _Writer.SaveMessage = _Report.ToString
            End If
        Catch ex As Exception
            WriteError("Sub frmReflectometer_FormClosing", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Releases every owned helper, checking Is_Disposed first so nothing is disposed twice, then
    ''' clears all fields. Errors here are swallowed; once _Writer and Log_Writer are cleared, the
    ''' normal error path could not report them anyway.
    ''' </summary>
    Private Sub CleanUp() Implements IMN_ALL.CleanUp
        Try
            If _ConnectedDevice IsNot Nothing Then
                _ConnectedDevice.Dispose()
                _ConnectedDevice = Nothing
            End If
            If MyInternet IsNot Nothing Then
                If Not MyInternet.Is_Disposed Then MyInternet.Dispose()
                MyInternet = Nothing
            End If
            If _COM IsNot Nothing Then
                If Not _COM.Is_Disposed Then _COM.Dispose()
                _COM = Nothing
            End If
            If _Writer IsNot Nothing Then
                If Not _Writer.Is_Disposed Then _Writer.Dispose()
                _Writer = Nothing
            End If
            If Log_Writer IsNot Nothing Then
                If Not Log_Writer.Is_Disposed Then Log_Writer.Dispose()
                Log_Writer = Nothing
            End If
            If Updater1 IsNot Nothing Then
                If Not Updater1.Is_Disposed Then Updater1.Dispose()
                Updater1 = Nothing
            End If
            If Updater2 IsNot Nothing Then
                If Not Updater2.Is_Disposed Then Updater2.Dispose()
                Updater2 = Nothing
            End If
            If Protocol IsNot Nothing Then
                Protocol.Clear()
                Protocol = Nothing
            End If
            If _Report IsNot Nothing Then
                _Report.Clear()
                _Report = Nothing
            End If
            If _InternVersions IsNot Nothing Then
                _InternVersions.Dispose()
                _InternVersions = Nothing
            End If
            _DownloadPathes = Nothing
            UpdateFileName = Nothing
            ExclusionsPath = String.Empty
            ExclusionsPath = Nothing
            Abbrechen = False
            Exclusions = Nothing
            CI = Nothing
            ClassName = String.Empty
            ClassName = Nothing
            _VersionPath = String.Empty
            _VersionPath = Nothing
            ' _DeviceInfos entries are disposed from the last to the first before the array itself
            ' is dropped.
            For i As Integer = _DeviceInfos.GetUpperBound(0) To 0 Step -1
                If _DeviceInfos(i) IsNot Nothing Then
                    _DeviceInfos(i).Dispose()
                    _DeviceInfos(i) = Nothing
                End If
            Next
            _DeviceInfos = Nothing
        Catch ex As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Builds the error text by appending the inner exception, the base exception and the base
    ''' exception's inner exception. It then adds an HRESULT line when Marshal.GetHRForException
    ''' gives a non-zero code. Delivery falls through three levels: _Writer.Write_Error, then the
    ''' log file via WriteLogError, then a message box. A failure inside this method plays the
    ''' exclamation sound and goes to the log level.
    ''' </summary>
    Friend Sub WriteErrorM(ByVal Message As String, ByRef e As Exception) Implements IMN_ParentForm.WriteErrorM
        Try
            Dim HRESULT As Integer = 0
            If e IsNot Nothing Then
                HRESULT = Marshal.GetHRForException(e)
                If e.InnerException IsNot Nothing Then
                    Message &= vbCrLf & "Inner Exception:" & vbCrLf &
                                e.InnerException.ToString
                    If e.GetBaseException IsNot Nothing Then
                        Message &= vbCrLf & "Base Exception:" & vbCrLf &
                                    e.GetBaseException.ToString
                        If e.GetBaseException.InnerException IsNot Nothing Then
                            Message &= vbCrLf & "Base Inner Exception:" & vbCrLf &
                                        e.GetBaseException.InnerException.ToString
                        End If
                    End If
                End If
            End If
            Message &= vbCrLf
            ' HRESULT stays 0 when e is Nothing, so no HResult line is written then.
            If HRESULT <> 0 Then
                Message &= "HResult : " & HRESULT.ToString(Me.CI) & vbCrLf
            End If
            If _Writer IsNot Nothing Then
                If Not _Writer.Is_Disposed Then
                    ' A False from Write_Error counts as a failure and drops to the log-file
                    ' level.
                    If Not _Writer.Write_Error(Message) Then
                        WriteLogError(Message)
                    End If
                Else
                    WriteLogError(Message)
                End If
            Else
                WriteLogError(Message)
            End If
        Catch ex As Exception
            SystemSounds.Exclamation.Play()
            Dim tmpErrMsg As String = "frmUVIS, Sub WriteError, " &
                                    "Message = " & Message & vbCrLf & vbCrLf
            tmpErrMsg &= ex.ToString
            WriteLogError(tmpErrMsg)
        End Try
    End Sub
    ''' <summary>
    ''' Prefixes the class name and caller to the full exception text. It passes the exception on so
    ''' WriteErrorM can add inner details and the HRESULT.
    ''' </summary>
    Private Sub WriteError(ByVal Caller As String, ByVal e As Exception) Implements IMN_ALL.WriteError
        Try
            Dim ErrMessage As String = "Class frmReflectometer, " & Caller & vbCrLf &
                                        e.ToString
            WriteErrorM(ErrMessage, e)
        Catch E2 As Exception
        End Try
    End Sub
    ''' <summary>
    ''' Second level of error delivery: writes to the log with the fixed arguments 1 and 9999. When
    ''' the log writer is missing or disposed, or writing throws, the text goes to a top-most
    ''' message box instead.
    ''' </summary>
    Private Sub WriteLogError(ByVal Message As String)
        Try
            If Log_Writer IsNot Nothing Then
                If Not Log_Writer.Is_Disposed Then
                    Log_Writer.WriteLog(Message, 1, 9999)
                Else
                    DisplayError(Message)
                End If
            Else
                DisplayError(Message)
            End If
        Catch ex As Exception
            SystemSounds.Exclamation.Play()
            Dim tmpErrMsg As String = "frmUVIS, Sub WriteLogError, " &
                                        "Message = " & Message & vbCrLf & vbCrLf
            tmpErrMsg &= ex.ToString
            DisplayError(tmpErrMsg)
        End Try
    End Sub
    Private Sub DisplayError(ByVal Message As String)
        ShowMessage(Message, MessageBoxIcon.Error)
    End Sub
    Friend Sub My_Error(ByVal Message As String)
        DisplayError(Message)
    End Sub
    Friend Sub My_Stop(ByVal Message As String)
        ShowMessage(Message, MessageBoxIcon.Stop)
    End Sub
    ''' <summary>
    ''' The form's title becomes the caption; the Using block disposes the box after the user closes
    ''' it.
    ''' </summary>
    Private Sub ShowMessage(ByVal Message As String, ByVal Icon As MessageBoxIcon)
        Using Box As New clsTopMostMessageBox
            Box.Show(Message, Text, MessageBoxButtons.OK, Icon)
        End Using
    End Sub

    ''' <summary>
    ''' Order matters. Download paths come first, because GetFileNameFromPath and GetUpdateFile
    ''' index them later. The window closes early when the constructor found no device
    ''' (BinFileDevice below 0). Exclusions must be loaded or created before CreateNewCom hands them
    ''' to the port helper. The wait cursor is reset after the Try, so it is cleared on failure too.
    ''' </summary>
    Private Sub frmReflectometer_Load(sender As Object, e As System.EventArgs) Handles Me.Load
        Try
            SetDownLoadPathes()
            lblCOM.Text = String.Empty
            ProgressBar2.Visible = False
            ' Setting UseWaitCursor and then calling DoEvents and Refresh makes the cursor change
            ' appear before the slower setup work runs.
            Application.UseWaitCursor = True
            Application.DoEvents()
            Refresh()
            ' Both update buttons start hidden; they appear only after a device search and a
            ' decision about the update source.
            cmdOpenUpdate.Enabled = False
            cmdOpenUpdate.Visible = False
            cmdWriteUpdate.Enabled = False
            cmdWriteUpdate.Visible = False
            Text = "Reflectometer - Update Software"
            If _ConnectedDevice.IsNeutralVersion Then
                PictureBox1.Visible = False
            Else
                PictureBox1.Visible = True
            End If
            ' A negative BinFileDevice means GetDeviceType matched no device. NotUnique separates
            ' the case of several .bin files from the case of a missing one, and Exit Sub keeps
            ' the rest of setup from running on a closing form.
            If _ConnectedDevice.BinFileDevice < 0 Then
                If _ConnectedDevice.NotUnique Then
                    My_Stop("Device definition not clear, see 'updatelog\relax_update.log'")
                    Me.Close()
                    Exit Sub
                Else
                    My_Stop("Important system file missing, application is shutting down ...")
                    Me.Close()
                    Exit Sub
                End If
            End If
            SetSize()
            SetLogo()
            _Report.Append(" - start Sub Update_Load" & vbCrLf)
            SetText()
            _Report.Append(" - looking for file " & ExclusionsPath & vbCrLf)
            ' A missing file gets the defaults written. An existing file that yields no entries is
            ' deleted by LoadExclusionPath, which returns False, so the defaults replace it as
            ' well.
            If Not File.Exists(ExclusionsPath) Then
                _Report.Append(" - file " & ExclusionsPath & " not found" & vbCrLf)
                CreateExclusionPath(ExclusionsPath)
                _Report.Append(" - file " & ExclusionsPath & " new exclusionpath created" & vbCrLf)
            Else
                _Report.Append(" - file " & ExclusionsPath & " found" & vbCrLf)
                If Not LoadExclusionPath(ExclusionsPath) Then
                    CreateExclusionPath(ExclusionsPath)
                End If
            End If
            _Report.Append(vbCrLf)
            CreateNewCom()
            CheckWriteRight()
        Catch ex As Exception
            WriteError("Sub frmUpdate_Load", ex)
            _Report.Append(" - frmUpdate_Load failed" & vbCrLf)
        End Try
        Application.UseWaitCursor = False
        Application.DoEvents()
        _Report.Append(vbCrLf)
    End Sub

    ''' <summary>
    ''' Called after a device is found. With a usable connection it fetches the versions text and
    ''' the zipped update for BinFileDevice. A successful download shows only the write button and
    ''' labels the source with the connection kind; a failed download, or no connection, exposes the
    ''' open-file button as well. Every branch that does not throw returns True, so True does not
    ''' mean a download happened.
    ''' </summary>
    Private Function GetUpdateFile() As Boolean
        _Report.Append(vbCrLf & " - start GetUpdateFile (INTERNET)" & vbCrLf)
        Try
            Dim tmpStatus As Integer = MyInternet.Get_Internet_Status
            ' Only NO_CONNECTION and a status exactly equal to OFFLINE or MODEM_BUSY lead to the
            ' local-file branch.
            If tmpStatus <> InternetStatus.NO_CONNECTION And (Not tmpStatus = InternetStatus.INTERNET_CONNECTION_OFFLINE) And (Not tmpStatus = InternetStatus.INTERNET_CONNECTION_MODEM_BUSY) Then
                _Report.Append(" - internet connection ok" & vbCrLf)
                _Report.Append(" - connection type = " & MyInternet.Get_Internet_Status & vbCrLf)
                ' Arguments passed as they stand: the versions URL, the content type "text/plain",
                ' 10 and True; an empty result is only logged and does not stop the zip download.
                _Versions = MyInternet.GetHTMLText(_VersionPath, "text/plain", 10, True)
                If Not _Versions.Length > 0 Then
                    _Report.Append(" - versions file not found" & vbCrLf)
                Else
                    _Report.Append(" - found versions file, size = " & _Versions.Length.ToString(Me.CI).Trim & vbCrLf)
                End If

                ' The two-slot UpdateFileName array goes along with BinFileDevice; a False result
                ' falls back to a local file or the compiled resource.
                If Not MyInternet.GetHTTPZip(UpdateFileName, Me._ConnectedDevice.BinFileDevice) Then
                    cmdOpenUpdate.Enabled = True
                    cmdOpenUpdate.Visible = True
                    cmdWriteUpdate.Enabled = True
                    cmdWriteUpdate.Visible = True
                    lblFile.Text = "Source : Local file or compiled resource"
                Else
                    If _ConnectedDevice.IsNewDevice Then
                        ' Slot choice example: for PHX_QRelax (6), an older device logs and copies
                        ' download slot 6, and a new one slot 7.
                        _Report.Append(" - " & _DownloadPathes(_ConnectedDevice.BinFileDevice + 1) & " downloaded" & vbCrLf)
                        Clipboard.SetText(_DownloadPathes(_ConnectedDevice.BinFileDevice + 1))
                    Else
                        _Report.Append(" - " & _DownloadPathes(_ConnectedDevice.BinFileDevice) & " downloaded" & vbCrLf)
                        Clipboard.SetText(_DownloadPathes(_ConnectedDevice.BinFileDevice))
                    End If
                    ' Version text comes from the line of the versions file that matches
                    ' ConnectedDevice; "ERR" appears when that lookup fails.
                    Dim tmpVers As String() = GetDownloadVersion()
                    If _ConnectedDevice.IsNewDevice Then
                        _Report.Append(" - version of internet updtate file is : " & tmpVers(1) & vbCrLf)
                    Else
                        _Report.Append(" - version of internet updtate file is : " & tmpVers(0) & vbCrLf)
                    End If

                    lblFile.Text = "Source : Internet"
                    ' Labels accumulate, so more than one connection kind can be appended.
                    If MyInternet.Is_Internet_Connnected_Via_RAS() Then lblFile.Text &= " (RAS)"
                    If MyInternet.Is_Internet_Connnected_Via_Modem() Then lblFile.Text &= " (Modem)"
                    If MyInternet.Is_Internet_Connnected_Via_LAN() Then lblFile.Text &= " (LAN)"
                    cmdWriteUpdate.Enabled = True
                    cmdWriteUpdate.Visible = True
                End If
            Else
                _Report.Append(" - no internet connection present" & vbCrLf)
                _Report.Append(" - set update source to local file or resource" & vbCrLf)
                cmdOpenUpdate.Enabled = True
                cmdOpenUpdate.Visible = True
                cmdWriteUpdate.Enabled = True
                cmdWriteUpdate.Visible = True
                lblFile.Text = "Source : Local file or compiled resource"
            End If
            Return True
        Catch ex As Exception
            WriteError("Function GetUpdateFile", ex)
            _Report.Append(" - GetUpdateFile failed" & vbCrLf)
        End Try
        Return False
    End Function
    ''' <summary>
    ''' Decides the device type from marker files in the startup folder. More than one *.bin file is
    ''' rejected unless the build is neutral; this sets NotUnique, so Load can report it. Otherwise
    ''' entries are tried in _DeviceInfos order, and the first whose lowercased ReturnCode plus
    ''' ".bin" exists wins; for example, a file qfx.bin selects MN_QRelax (2). Returning Nothing
    ''' yields False, and when no file matches, BinFileDevice keeps its previous value.
    ''' </summary>
    Private Function GetDeviceType() As Boolean
        _Report.Append(vbCrLf & " - start GetDeviceType" & vbCrLf)
        Try
            Dim tmpDir As New DirectoryInfo(Application.StartupPath)
            Dim tmpFiles As FileInfo() = tmpDir.GetFiles("*.bin")
            If tmpFiles.Length > 1 Then
                If Not _ConnectedDevice.IsNeutralVersion Then
                    _ConnectedDevice.NotUnique = True
                    _Report.Append(" - ERROR : bin file not unique, " &
                                   "count = " & tmpFiles.Length & vbCrLf)
                    Return Nothing
                End If
            End If
            For i As Integer = 0 To _DeviceInfos.GetUpperBound(0)
                Dim tmpPath As String = LCase(_DeviceInfos(i).ReturnCode) & ".bin"
                ' A ReturnCode containing "neutral" is never taken as a device marker file.
                If tmpPath.IndexOf("neutral", StringComparison.CurrentCulture) < 0 Then
                    If File.Exists(Application.StartupPath & "\" & tmpPath.Trim) Then
                        _Report.Append(" - selected bin file : " &
                                           tmpPath.Trim & vbCrLf)
                        Me._ConnectedDevice.BinFileDevice = _DeviceInfos(i).DeviceType
                        Return True
                    End If
                End If
            Next
        Catch ex As Exception
            WriteError("Sub GetDeviceType", ex)
            _Report.Append(" - Sub GetDeviceType" & vbCrLf)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Fills the fixed device table. Index must match the CompanyIndex value for the entry,
    ''' DeviceType must match the DeviceType value, and the lowercased ReturnCode must match the
    ''' .bin marker name that GetDeviceType looks for.
    ''' </summary>
    Private Sub SetNames()
        _Report.Append(vbCrLf & " - start SetNames" & vbCrLf)
        Try
            With _DeviceInfos(0)
                .Index = 0
                .CompanyName = "SYVOLOR_ZENTEDOR"
                .DeviceName = "RALMELIO® Relax"
                .DeviceType = DeviceType.MN_URelax
                .ReturnCode = "MN"
            End With
            With _DeviceInfos(1)
                .Index = 1
                .CompanyName = "SYVOLOR_ZENTEDOR"
                .DeviceName = "QUANTOFIX® Relax"
                .DeviceType = DeviceType.MN_QRelax
                .ReturnCode = "QFX"
            End With
            With _DeviceInfos(2)
                .Index = 2
                .CompanyName = "Northwind Optics Ltd."
                .DeviceName = "Reflection photometer"
                .DeviceType = DeviceType.MS_QRelax
                .ReturnCode = "MSC"
            End With
            With _DeviceInfos(3)
                .Index = 3
                .CompanyName = "Contoso Devices Co."
                .DeviceName = "QUANTOFIX® Relax"
                .DeviceType = DeviceType.PHX_QRelax
                .ReturnCode = "PHX"
            End With
            With _DeviceInfos(4)
                .Index = 4
                .CompanyName = "Fabrikam Supplies Ltd."
                .DeviceName = "E-Z Check® Reader"
                .DeviceType = DeviceType.RPC_QRelax
                .ReturnCode = "RPC"
            End With
            With _DeviceInfos(5)
                .Index = 5
                .CompanyName = "Selmetor Biomedical Pvt. Ltd."
                .DeviceName = "Xpress mini UA"
                .DeviceType = DeviceType.Selmetor_URelax
                .ReturnCode = "ACX"
            End With
            With _DeviceInfos(6)
                .Index = 6
                .CompanyName = "Tailspin Medical GmbH"
                .DeviceName = "reader Easy"
                .DeviceType = DeviceType.RALNEDOR_Europe_URelax
                .ReturnCode = "CPE"
            End With
            With _DeviceInfos(7)
                .Index = 7
                .CompanyName = "Tailspin Medical GmbH"
                .DeviceName = "RALMELIO"
                .DeviceType = DeviceType.RALNEDOR_Kuba_URelax
                .ReturnCode = "RALNEDOR"
            End With
            With _DeviceInfos(8)
                .Index = 8
                .CompanyName = "Henry Cyterio Inc."
                .DeviceName = "Urispec® Plus"
                .DeviceType = DeviceType.Henry_Cyterio_URelax
                .ReturnCode = "HSI"
            End With
            With _DeviceInfos(9)
                .Index = 9
                .CompanyName = "PELLETRO Pharmacal Corporation"
                .DeviceName = "URS Reader"
                .DeviceType = DeviceType.Pelletro_URelax
                .ReturnCode = "JAS"
            End With
            With _DeviceInfos(10)
                .Index = 10
                .CompanyName = "Calnedor Scientific"
                .DeviceName = "URI-DIEZ-READER"
                .DeviceType = DeviceType.Calnedor_URelax
                .ReturnCode = "LAP"
            End With
            With _DeviceInfos(11)
                .Index = 11
                .CompanyName = "Talsadex AB"
                .DeviceName = "RALMELIO® Relax"
                .DeviceType = DeviceType.Talsadex_URelax
                .ReturnCode = "M24"

            End With
            With _DeviceInfos(12)
                .Index = 12
                .CompanyName = "Henry Cyterio Inc."
                .DeviceName = "OneStepPlus"
                .DeviceType = DeviceType.OSP_Europe_URelax
                .ReturnCode = "OSP"
            End With
            With _DeviceInfos(13)
                .Index = 13
                .CompanyName = "welvavex"
                .DeviceName = "Uranalyzer"
                .DeviceType = DeviceType.NOV_QRelax
                .ReturnCode = "URA"
            End With

        Catch ex As Exception
            WriteError("Sub SetNames", ex)
            _Report.Append(" - SetNames failed" & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' Translates BinFileDevice into the position of its _DeviceInfos entry. Any value not listed,
    ''' including negatives, falls through to MN (0), so callers always get an index inside the
    ''' array.
    ''' </summary>
    Friend Function GetCompanyIndex() As Integer
        _Report.Append(vbCrLf & " - start GetCompanyIndex" & vbCrLf)
        Try
            Select Case _ConnectedDevice.BinFileDevice
                Case DeviceType.MN_URelax
                    Return CompanyIndex.MN
                Case DeviceType.MN_QRelax
                    Return CompanyIndex.QFX
                Case DeviceType.MS_QRelax
                    Return CompanyIndex.MSC
                Case DeviceType.PHX_QRelax
                    Return CompanyIndex.PHX
                Case DeviceType.RPC_QRelax
                    Return CompanyIndex.RPC
                Case DeviceType.NOV_QRelax
                    Return CompanyIndex.URA
                Case DeviceType.Selmetor_URelax
                    Return CompanyIndex.ACX
                Case DeviceType.RALNEDOR_Europe_URelax
                    Return CompanyIndex.CPE
                Case DeviceType.RALNEDOR_Kuba_URelax
                    Return CompanyIndex.RALNEDOR
                Case DeviceType.Henry_Cyterio_URelax
                    Return CompanyIndex.HSI
                Case DeviceType.Pelletro_URelax
                    Return CompanyIndex.JAS
                Case DeviceType.Calnedor_URelax
                    Return CompanyIndex.LAP
                Case DeviceType.Talsadex_URelax
                    Return CompanyIndex.M24
                Case DeviceType.OSP_Europe_URelax
                    Return CompanyIndex.OSP
            End Select
        Catch ex As Exception
            WriteError("Function GetCompanyIndex", ex)
            _Report.Append(" - GetCompanyIndex failed" & vbCrLf)
        End Try
        Return CompanyIndex.MN
    End Function

    ''' <summary>
    ''' Neutral builds get a generic title. Other builds combine the company and device name of the
    ''' entry picked by GetCompanyIndex; for example, BinFileDevice 2 selects entry 1. Labels are
    ''' cleared and tooltips set for the three buttons.
    ''' </summary>
    Private Sub SetText()
        Try
            Dim tmpInt As Integer = GetCompanyIndex()
            With _DeviceInfos(tmpInt)
                If _ConnectedDevice.IsNeutralVersion Then
                    Text = "Reflectometer - Update Software"
                Else
                    Text = .CompanyName & " " &
                            .DeviceName & " : Update Software"
                End If
            End With
            lblFile.Text = ""
            lblInfo.Text = ""
            ToolTip1.SetToolTip(cmdSuchen, "Connect to Reflectometer")
            ToolTip1.SetToolTip(cmdOpenUpdate, "Select update file")
            ToolTip1.SetToolTip(cmdWriteUpdate, "Write update to Reflectometer")
            lblVersion.Text = "V" & " " & Application.ProductVersion
        Catch ex As Exception
            WriteError("Sub Set_Text", ex)
            _Report.Append(" - Set_Text failed" & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Twenty-eight slots (upper bound 27) hold all pairs up to NOV_QRelax at 26 and 27. Each pair
    ''' puts the first-generation file at the even DeviceType value and the "2" file right after it.
    ''' GetFileNameFromPath cuts the last four characters from these entries, so each must end in a
    ''' four-character extension such as ".zip".
    ''' </summary>
    Private Sub SetDownLoadPathes()
        _Report.Append(vbCrLf & " - start SetDownLoadPathes" & vbCrLf)
        Try
            ReDim _DownloadPathes(27)
            _VersionPath = "http://downloads.example/Portals/0/Firmware/Relax/server_versions.txt"

            _DownloadPathes(DeviceType.MN_URelax) = "http://downloads.example/Portals/0/Firmware/Relax/MN/1/relax_mn.zip"
            _DownloadPathes(DeviceType.MN_URelax + 1) = "http://downloads.example/Portals/0/Firmware/Relax/MN/2/relax_mn2.zip"

            _DownloadPathes(DeviceType.MN_QRelax) = "http://downloads.example/portals/0/Firmware/QRelax/MN/1/qrelax_mn.zip"
            _DownloadPathes(DeviceType.MN_QRelax + 1) = "http://downloads.example/portals/0/Firmware/QRelax/MN/2/qrelax_mn2.zip"

            _DownloadPathes(DeviceType.MS_QRelax) = "http://downloads.example/portals/0/Firmware/QRelax/MS/1/qrelax_ms.zip"
            _DownloadPathes(DeviceType.MS_QRelax + 1) = "http://downloads.example/portals/0/Firmware/QRelax/MS/2/qrelax_ms2.zip"

            _DownloadPathes(DeviceType.PHX_QRelax) = "http://downloads.example/portals/0/Firmware/QRelax/PHX/1/qrelax_phx.zip"
            _DownloadPathes(DeviceType.PHX_QRelax + 1) = "http://downloads.example/portals/0/Firmware/QRelax/PHX/2/qrelax_phx2.zip"

            _DownloadPathes(DeviceType.RPC_QRelax) = "http://downloads.example/portals/0/Firmware/QRelax/RPC/1/qrelax_rpc.zip"
            _DownloadPathes(DeviceType.RPC_QRelax + 1) = "http://downloads.example/portals/0/Firmware/QRelax/RPC/2/qrelax_rpc2.zip"

            _DownloadPathes(DeviceType.NOV_QRelax) = "http://downloads.example/portals/0/Firmware/QRelax/NOV/1/qrelax_ura.zip"
            _DownloadPathes(DeviceType.NOV_QRelax + 1) = "http://downloads.example/portals/0/Firmware/QRelax/NOV/2/qrelax_ura2.zip"

            _DownloadPathes(DeviceType.Selmetor_URelax) = "http://downloads.example/portals/0/Firmware/Relax/Selmetor/1/relax_acc.zip"
            _DownloadPathes(DeviceType.Selmetor_URelax + 1) = "http://downloads.example/portals/0/Firmware/Relax/Selmetor/2/relax_acc2.zip"

            _DownloadPathes(DeviceType.RALNEDOR_Europe_URelax) = "http://downloads.example/portals/0/Firmware/Relax/RALNEDOR_Europe/1/relax_cpme.zip"
            _DownloadPathes(DeviceType.RALNEDOR_Europe_URelax + 1) = "http://downloads.example/portals/0/Firmware/Relax/RALNEDOR_Europe/2/relax_cpme2.zip"

            _DownloadPathes(DeviceType.RALNEDOR_Kuba_URelax) = "http://downloads.example/portals/0/Firmware/Relax/RALNEDOR_Kuba/1/relax_cpmk.zip"
            _DownloadPathes(DeviceType.RALNEDOR_Kuba_URelax + 1) = "http://downloads.example/portals/0/Firmware/Relax/RALNEDOR_Kuba/2/relax_cpmk2.zip"

            _DownloadPathes(DeviceType.Henry_Cyterio_URelax) = "http://downloads.example/portals/0/Firmware/Relax/Henry_Cyterio/1/relax_hs.zip"
            _DownloadPathes(DeviceType.Henry_Cyterio_URelax + 1) = "http://downloads.example/portals/0/Firmware/Relax/Henry_Cyterio/2/relax_hs2.zip"

            _DownloadPathes(DeviceType.Pelletro_URelax) = "http://downloads.example/portals/0/Firmware/Relax/Pelletro/1/relax_pelletro.zip"
            _DownloadPathes(DeviceType.Pelletro_URelax + 1) = "http://downloads.example/portals/0/Firmware/Relax/Pelletro/2/relax_pelletro2.zip"

            _DownloadPathes(DeviceType.Calnedor_URelax) = "http://downloads.example/portals/0/Firmware/Relax/Calnedor/1/relax_lap.zip"
            _DownloadPathes(DeviceType.Calnedor_URelax + 1) = "http://downloads.example/portals/0/Firmware/Relax/Calnedor/2/relax_lap2.zip"

            _DownloadPathes(DeviceType.Talsadex_URelax) = "http://downloads.example/portals/0/Firmware/Relax/Talsadex/1/relax_med.zip"
            _DownloadPathes(DeviceType.Talsadex_URelax + 1) = "http://downloads.example/portals/0/Firmware/Relax/Talsadex/2/relax_med2.zip"


            _DownloadPathes(DeviceType.OSP_Europe_URelax) = "http://downloads.example/portals/0/Firmware/Relax/OSP_Europe/1/relax_ospe.zip"
            _DownloadPathes(DeviceType.OSP_Europe_URelax + 1) = "http://downloads.example/portals/0/Firmware/Relax/OSP_Europe/2/relax_ospe2.zip"
        Catch ex As Exception
            WriteError("Sub SetDownLoadPathes", ex)
            _Report.Append(" - SetDownLoadPathes failed" & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' Chooses the logo per device type; several types share one image. An unlisted value leaves
    ''' the current image in place.
    ''' </summary>
    Private Sub SetLogo()
        _Report.Append(vbCrLf & " - start SetLogo" & vbCrLf)
        Try
            Select Case _ConnectedDevice.BinFileDevice
                Case DeviceType.MN_URelax
                    PictureBox1.Image = My.Resources.mn2
                Case DeviceType.MN_QRelax
                    PictureBox1.Image = My.Resources.mn2
                Case DeviceType.MS_QRelax
                    PictureBox1.Image = My.Resources.pelnedor
                Case DeviceType.PHX_QRelax
                    PictureBox1.Image = My.Resources.phoenix
                Case DeviceType.RPC_QRelax
                    PictureBox1.Image = My.Resources.rpc
                Case DeviceType.NOV_QRelax
                    PictureBox1.Image = My.Resources.welvavex
                Case DeviceType.Selmetor_URelax
                    PictureBox1.Image = My.Resources.selmetor_logo1
                Case DeviceType.RALNEDOR_Europe_URelax
                    PictureBox1.Image = My.Resources.ralnedor
                Case DeviceType.RALNEDOR_Kuba_URelax
                    PictureBox1.Image = My.Resources.ralnedor
                Case DeviceType.Henry_Cyterio_URelax
                    PictureBox1.Image = My.Resources.hs
                Case DeviceType.Pelletro_URelax
                    PictureBox1.Image = My.Resources.pelletro
                Case DeviceType.Calnedor_URelax
                    PictureBox1.Image = My.Resources.elbelia
                Case DeviceType.Talsadex_URelax
                    PictureBox1.Image = My.Resources.talsadex
                Case DeviceType.OSP_Europe_URelax
                    PictureBox1.Image = My.Resources.hs
            End Select
        Catch ex As Exception
            WriteError("Sub SetLogo", ex)
        End Try
    End Sub

    ''' <summary>
    ''' Per-device layout table of six values: form height, logo width, logo height, group box top,
    ''' the top of lblCOM and ProgressBar2, and the top of lblVersion. Example for MN_URelax: a form
    ''' 320 high, a 430 by 44 logo, the group box at y 62, the status row at 236 and the version at
    ''' 258. An unlisted device leaves the array Nothing, so the overload's first index throws
    ''' inside its own Try and is logged.
    ''' </summary>
    Private Sub SetSize()
        _Report.Append(vbCrLf & " - start SetSize" & vbCrLf)
        Try
            Dim tmpSize As Integer() = Nothing
            Select Case _ConnectedDevice.BinFileDevice
                Case DeviceType.MN_URelax
                    tmpSize = {320, 430, 44, 62, 236, 258}
                Case DeviceType.MN_QRelax
                    tmpSize = {320, 430, 44, 62, 236, 258}
                Case DeviceType.MS_QRelax
                    tmpSize = {320, 232, 33, 51, 225, 247}
                Case DeviceType.PHX_QRelax
                    tmpSize = {352, 127, 80, 98, 272, 294}
                Case DeviceType.RPC_QRelax
                    tmpSize = {320, 164, 33, 51, 225, 247}
                Case DeviceType.NOV_QRelax
                    tmpSize = {352, 180, 73, 98, 272, 294}
                Case DeviceType.Selmetor_URelax
                    tmpSize = {320, 132, 33, 51, 225, 247}
                Case DeviceType.RALNEDOR_Europe_URelax
                    tmpSize = {372, 133, 100, 118, 292, 314}
                Case DeviceType.RALNEDOR_Kuba_URelax
                    tmpSize = {372, 133, 100, 118, 292, 314}
                Case DeviceType.Henry_Cyterio_URelax
                    tmpSize = {305, 165, 33, 51, 225, 247}
                Case DeviceType.Pelletro_URelax
                    tmpSize = {352, 180, 80, 98, 272, 294}
                Case DeviceType.Calnedor_URelax
                    tmpSize = {320, 118, 33, 51, 225, 247}
                Case DeviceType.Talsadex_URelax
                    tmpSize = {320, 132, 33, 51, 225, 247}
                Case DeviceType.OSP_Europe_URelax
                    tmpSize = {320, 165, 33, 51, 225, 247}
            End Select
            SetSize(tmpSize)
            Refresh()
        Catch ex As Exception
            WriteError("Sub SetSize", ex)
        End Try
    End Sub
    ''' <summary>
    ''' The width is fixed at 470 and every control's left edge at 15, except ProgressBar2, which
    ''' sits at x 175 on the same row as lblCOM. Size must have at least six elements.
    ''' </summary>
    Private Sub SetSize(ByRef Size As Integer())
        _Report.Append(vbCrLf & " - start SetSize II" & vbCrLf)
        Try
            Width = 470
            Height = Size(0)
            Dim Pos As New System.Drawing.Point(15, 12)
            PictureBox1.Location = Pos
            PictureBox1.Width = Size(1)
            PictureBox1.Height = Size(2)

            Pos = New System.Drawing.Point(15, Size(3))
            GroupBox1.Location = Pos

            Pos = New System.Drawing.Point(15, Size(4))
            lblCOM.Location = Pos

            Pos = New System.Drawing.Point(15, Size(5))
            lblVersion.Location = Pos

            Pos = New System.Drawing.Point(175, Size(4))
            ProgressBar2.Location = Pos

        Catch ex As Exception
            WriteError("Sub SetSize (II)", ex)
        End Try
    End Sub

    ''' <summary>
    ''' The button stays disabled after a successful search and is re-enabled only when no device
    ''' was found. Success leads straight into GetUpdateFile. lblCOM is cleared after the Try
    ''' whatever the outcome.
    ''' </summary>
    Private Sub cmdSuchen_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdSuchen.Click
        Try
            cmdSuchen.Enabled = False
            lblFile.Text = String.Empty
            lblInfo.Text = "Looking for Reflectometer device..."
            _Report.Append(" - start Sub cmdSuchen_Click, " &
                               "looking for Reflectometer device" & vbCrLf)
            If Not SucheReflectometer() Then
                cmdSuchen.Enabled = True
                lblInfo.Text = "No Reflectometer found!"
                _Report.Append(" - No Reflectometer found!" & vbCrLf)
            Else
                cmdSuchen.Enabled = False
                lblInfo.Text = "Reflectometer found on " & _COM.Com1.PortName _
                              & ", Software Version = " & _COM.Relax_Version & " !"
                _Report.Append(" - Reflectometer found on " & _COM.Com1.PortName & _
                              ", Software Version = " & _COM.Relax_Version & " !" & vbCrLf)
                GetUpdateFile()
            End If
        Catch ex As Exception
            WriteError("Sub cmdSuchen_Click", ex)
            _Report.Append(" - cmdSuchen_Click failed" & vbCrLf)
        End Try
        lblCOM.Text = String.Empty
    End Sub

    ''' <summary>
    ''' After a file is chosen, the write button is enabled only when _COM reports a connection. The
    ''' label shows whichever slot LoadUpdateFile filled, and LoadUpdateFile has already set
    ''' IsNewDevice from the file name.
    ''' </summary>
    Private Sub cmdOpenUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdOpenUpdate.Click
        Try
            lblFile.Text = String.Empty
            lblInfo.Text = "Looking for Reflectometer update file..."
            _Report.Append(" - looking for Reflectometer update file" & vbCrLf)
            If LoadUpdateFile() Then
                If _COM.Is_Connected Then
                    cmdOpenUpdate.Enabled = False
                    cmdWriteUpdate.Enabled = True
                    cmdWriteUpdate.Visible = True
                End If
                lblInfo.Text = "Reflectometer update from file!"
                _Report.Append(" - Found Reflectometer update file!" & vbCrLf)
                If _ConnectedDevice.IsNewDevice Then
                    lblFile.Text = UpdateFileName(1)
                Else
                    lblFile.Text = UpdateFileName(0)
                End If
            End If
        Catch ex As Exception
            WriteError("Sub cmdOpenUpdate_Click", ex)
            _Report.Append(" - cmdOpenUpdate_Click failed" & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Runs three checks before writing. A slot still Nothing means no file was chosen, so the
    ''' embedded resource is extracted. An empty string, left by a cancelled dialog or a failed
    ''' extraction, sends the user to pick a file. For non-neutral builds, a ConnectedDevice above
    ''' -99 must equal BinFileDevice. Only a file that exists on disk reaches LoadFile.
    ''' </summary>
    Private Sub cmdWriteUpdate_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles cmdWriteUpdate.Click
        Try
            Dim Index As Integer = 0
            If _ConnectedDevice.IsNewDevice Then Index = 1
            If UpdateFileName(Index) Is Nothing Then
                If GetFileFromResource() Then
                    cmdWriteUpdate.Enabled = True
                    cmdWriteUpdate.Visible = True
                    cmdOpenUpdate.Enabled = False
                    lblInfo.Text = "Reflectometer update from resource!"
                    _Report.Append(" - Found Reflectometer update file!" & vbCrLf)
                    If _ConnectedDevice.IsNewDevice Then
                        lblFile.Text = UpdateFileName(1)
                    Else
                        lblFile.Text = UpdateFileName(0)
                    End If
                Else
                    cmdWriteUpdate.Enabled = False
                    cmdOpenUpdate.Enabled = True
                    cmdOpenUpdate.Visible = True
                    lblInfo.Text = "No update file!"
                    _Report.Append(" - Found no Reflectometer update file!" & vbCrLf)
                    lblFile.Text = "ERROR"
                    Exit Sub
                End If
            End If
            ' An empty slot that remains after extraction, or after a cancelled dialog, ends here
            ' without touching the device.
            If UpdateFileName(Index).Trim = String.Empty Then
                cmdWriteUpdate.Enabled = False
                cmdOpenUpdate.Visible = True
                cmdOpenUpdate.Enabled = True
                lblInfo.Text = "No update file found!"
                _Report.Append(" - No update file found!" & vbCrLf)
                Exit Sub
            End If
            If Not _ConnectedDevice.IsNeutralVersion Then
                If _ConnectedDevice.ConnectedDevice > -99 Then
                    If Not _ConnectedDevice.ConnectedDevice =
                                    _ConnectedDevice.BinFileDevice Then
                        lblInfo.Text = "Device is not suited for the selected update file!"
                        _Report.Append(" - Device is not suited " &
                                       "for the selected update file!" & vbCrLf)
                        cmdWriteUpdate.Enabled = False
                        cmdOpenUpdate.Enabled = True
                        cmdOpenUpdate.Visible = True
                        Exit Sub
                    End If
                End If
            End If
            lblInfo.Text = "Write update file to Reflectometer..."
            If File.Exists(UpdateFileName(Index)) Then
                _Report.Append(" - start loading file" & vbCrLf)
                LoadFile()
            Else
                lblInfo.Text = "No update file found!"
                _Report.Append(" - No update file found!" & vbCrLf)
            End If
        Catch ex As Exception
            WriteError("Sub cmdWriteUpdate_Click", ex)
            _Report.Append(" - cmdWriteUpdate_Click failed" & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' The filter offers only *2.prg files for a second-generation device and any .prg otherwise. A
    ''' name containing "2.prg" after its first character goes to slot 1 and sets IsNewDevice;
    ''' otherwise an OK result fills slot 0 and clears IsNewDevice. Example: "relax_mn2.prg" fills
    ''' slot 1.
    ''' </summary>
    Private Function LoadUpdateFile() As Boolean
        _Report.Append(" - start Function LoadUpdateFile" & vbCrLf)
        Try
            Dim R As DialogResult = DialogResult.None
            Dim F As String = String.Empty
            If _ConnectedDevice.IsNewDevice Then
                F = "Program file (*2.prg)|*2.prg"
            Else
                F = "Program file (*.prg)|*.prg"
            End If
            Using O As OpenFileDialog = New OpenFileDialog()
                O.Title = "Open update prg file"
                O.Multiselect = False
                O.InitialDirectory = Application.StartupPath
                O.Filter = F
                O.FilterIndex = 0
                O.CheckFileExists = True
                R = O.ShowDialog()
                If O.SafeFileName.IndexOf("2.prg", StringComparison.CurrentCulture) > 0 Then
                    UpdateFileName(1) = O.FileName
                    _ConnectedDevice.IsNewDevice = True
                    _Report.Append(" - selected update file name is " & UpdateFileName(1) & vbCrLf)
                ElseIf R = Windows.Forms.DialogResult.OK Then
                    UpdateFileName(0) = O.FileName
                    _ConnectedDevice.IsNewDevice = False
                    _Report.Append(" - selected update file name is " & UpdateFileName(0) & vbCrLf)
                End If
            End Using
            ' Any result other than OK clears both slots, even one set just above, and returns
            ' False.
            If Not R = Windows.Forms.DialogResult.OK Then
                UpdateFileName(0) = String.Empty
                UpdateFileName(1) = String.Empty
                _Report.Append(" - dialogresult not OK" & vbCrLf)
                Return Nothing
            Else
                Return True
            End If
        Catch ex As Exception
            WriteError("Function LoadUpdateFile", ex)
            _Report.Append(" - LoadUpdateFile failed" & vbCrLf)
            UpdateFileName(0) = String.Empty
            UpdateFileName(1) = String.Empty
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' Reads the chosen file into memory and switches the device into update mode for its
    ''' DeviceVersion. It then writes through a fresh updater: clsUpdateRelax2 for second-generation
    ''' devices, clsUpdateRelax otherwise. Any previous updater of the same kind is disposed first.
    ''' A False from WriteToRelax returns without adding the success lines to the report.
    ''' </summary>
    Private Sub LoadFile()
        ' Declared outside the Try, so the Catch can name the file.
        Dim Index As Integer = 0
        Try
            _Report.Append(vbCrLf & " - start Sub LoadFile" & vbCrLf)
            If _ConnectedDevice.IsNewDevice Then Index = 1
            Dim Info As New FileInfo(UpdateFileName(Index))
            lblFile.Text = Info.Name
            lblFile.Refresh()
            Dim Datei As Byte() = _Writer.ReadBinaryFile(UpdateFileName(Index))
            _Report.Append(" - read file " & UpdateFileName(Index) & vbCrLf)
            _COM.SetRelaxToUpdateMode(_ConnectedDevice.DeviceVersion)
            If _ConnectedDevice.IsNewDevice Then
                If Updater2 IsNot Nothing Then Updater2.Dispose()
                Updater2 = New clsUpdateRelax2
                Updater2.Set_My_Parent = Me
                If Not Updater2.WriteToRelax(Datei) Then Exit Sub
            Else

                If Updater1 IsNot Nothing Then Updater1.Dispose()
                Updater1 = New clsUpdateRelax()
                Updater1.Set_My_Parent = Me
                If Not Updater1.WriteToRelax(Datei) Then Exit Sub
            End If
            _Report.Append(" - read file was successful" & vbCrLf)
            _Report.Append(vbCrLf)
        Catch ex As Exception
            WriteError("Sub LoadFile, FileName = " & UpdateFileName(Index), ex)
            _Report.Append(" - LoadFile, FileName = " & UpdateFileName(Index) & " failed" & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Extracts both embedded update files for BinFileDevice into the subfolder relax_update of the
    ''' temp path. Each file is named after its download file without the extension, plus ".prg",
    ''' and any older copy is deleted first. A missing resource empties its slot, but only a missing
    ''' file for the slot the device uses makes the result False. Example: an older MS_QRelax device
    ''' has no second-generation resource, so slot 1 becomes empty while the result is True.
    ''' </summary>
    Private Function GetFileFromResource() As Boolean
        _Report.Append(vbCrLf & " - start GetFileFromResource" & vbCrLf)
        Try
            Dim tmpFileName As String() = GetFileNameFromPath()


            UpdateFileName(0) = Path.GetTempPath
            UpdateFileName(1) = Path.GetTempPath
            For i As Integer = 0 To 1
                ' Both cases, with and without a trailing backslash, produce exactly one separator
                ' before relax_update.
                If UpdateFileName(i).Substring(UpdateFileName(i).Length - 1) = "\" Then
                    UpdateFileName(i) &= "relax_update\"
                Else
                    UpdateFileName(i) &= "\relax_update\"
                End If
                If Not Directory.Exists(UpdateFileName(i)) Then
                    Directory.CreateDirectory(UpdateFileName(i))
                    _Report.Append(" - temporary folder created" & vbCrLf)
                End If
                UpdateFileName(i) &= tmpFileName(i) & ".prg"
                If File.Exists(UpdateFileName(i)) Then
                    File.Delete(UpdateFileName(i))
                    _Report.Append(" - found old prg file, file deleted" & vbCrLf)
                End If

                ' Runs once per slot, so the resource version line appears twice in the report.
                Dim tmpVers As String() = GetResourceVersion()
                If _ConnectedDevice.IsNewDevice Then
                    _Report.Append(" - version of compiled resource updtate file is : " & tmpVers(1) & vbCrLf)
                Else
                    _Report.Append(" - version of compiled resource updtate file is : " & tmpVers(0) & vbCrLf)
                End If

                ' FileMode.Create creates or overwrites the file; the bytes are flushed before the
                ' Using block closes the stream.
                Using Stream As New FileStream(UpdateFileName(i), FileMode.Create)
                    Dim writer As New BinaryWriter(Stream)
                    Dim MyResource As Byte() = GetResource(i)
                    If MyResource IsNot Nothing Then
                        writer.Write(MyResource)
                        writer.Flush()
                        Application.DoEvents()
                        _Report.Append(" - GetFileFromResource succeded" & vbCrLf)
                        _Report.Append(" - set update file to : " & UpdateFileName(i) & vbCrLf)
                    Else
                        UpdateFileName(i) = String.Empty
                        _Report.Append(" - GetFileFromResource failed" & vbCrLf)
                        ' (i = 1) = IsNewDevice is True exactly for the slot in use: i = 0 for an
                        ' older device, or i = 1 for a new one.
                        If (i = 1) = _ConnectedDevice.IsNewDevice Then Return Nothing
                    End If
                End Using
            Next
            Return True
        Catch ex As Exception
            WriteError("Function GetFileFromResource", ex)
            _Report.Append(" - GetFileFromResource failed" & vbCrLf)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Index 0 returns the first-generation resource and 1 the second-generation one. Combinations
    ''' without a case return Nothing; for example, NOV_QRelax has only a second-generation resource
    ''' and MS_QRelax only a first-generation one.
    ''' </summary>
    Private Function GetResource(ByVal Index As Integer) As Byte()
        _Report.Append(vbCrLf & " - start GetResource" & vbCrLf)
        Try
            If Index = 0 Then
                Select Case _ConnectedDevice.BinFileDevice
                    Case DeviceType.MN_QRelax
                        Return My.Resources.qrelax_mn
                    Case DeviceType.MS_QRelax
                        Return My.Resources.qrelax_ms
                    Case DeviceType.PHX_QRelax
                        Return My.Resources.qrelax_phx
                    Case DeviceType.RPC_QRelax
                        Return My.Resources.qrelax_rpc
                    Case DeviceType.MN_URelax
                        Return My.Resources.relax_mn
                    Case DeviceType.Selmetor_URelax
                        Return My.Resources.relax_acc
                    Case DeviceType.RALNEDOR_Europe_URelax
                        Return My.Resources.relax_cpme
                    Case DeviceType.RALNEDOR_Kuba_URelax
                        Return My.Resources.relax_cpmk
                    Case DeviceType.Henry_Cyterio_URelax
                        Return My.Resources.relax_hs
                    Case DeviceType.Pelletro_URelax
                        Return My.Resources.relax_pelletro
                    Case DeviceType.Calnedor_URelax
                        Return My.Resources.relax_lap
                    Case DeviceType.Talsadex_URelax
                        Return My.Resources.relax_med
                    Case DeviceType.OSP_Europe_URelax
                        Return My.Resources.relax_ospe
                End Select
            Else
                Select Case _ConnectedDevice.BinFileDevice
                    Case DeviceType.MN_QRelax
                        Return My.Resources.qrelax_mn2
                    Case DeviceType.NOV_QRelax
                        Return My.Resources.qrelax_ura2
                    Case DeviceType.MN_URelax
                        Return My.Resources.relax_mn2
                    Case DeviceType.Henry_Cyterio_URelax
                        Return My.Resources.relax_hs2
                    Case DeviceType.Pelletro_URelax
                        Return My.Resources.relax_pelletro2
                    Case DeviceType.Talsadex_URelax
                        Return My.Resources.relax_med2
                    Case DeviceType.OSP_Europe_URelax
                        Return My.Resources.relax_ospe2
                End Select
            End If
        Catch ex As Exception
            WriteError("Function GetResource", ex)
            _Report.Append(" - Function GetResource failed" & vbCrLf)
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Derives the base file names from the pair of download URLs for BinFileDevice. It cuts the
    ''' last four characters and keeps the text after the last "/". Example: "…/MN/1/relax_mn.zip"
    ''' gives "relax_mn", and its partner gives "relax_mn2". A slot whose separator is not found
    ''' past position 0 stays Nothing.
    ''' </summary>
    Friend Function GetFileNameFromPath() As String()
        _Report.Append(vbCrLf & " - start GetFileNameFromPath" & vbCrLf)
        Dim Output(1) As String
        Output.Initialize()
        Try
            Dim tmpPath As String =
                _DownloadPathes(_ConnectedDevice.BinFileDevice).
                                Substring(0, _DownloadPathes(_ConnectedDevice.BinFileDevice).Length - 4)
            Dim Index As Integer = tmpPath.LastIndexOf("/", StringComparison.CurrentCulture)
            If Index = 0 Then
                Index = tmpPath.LastIndexOf("\", StringComparison.CurrentCulture)
            End If
            If Index > 0 Then
                Output(0) = tmpPath.Substring(Index + 1)
            End If

            tmpPath = _DownloadPathes(_ConnectedDevice.BinFileDevice + 1).
                                Substring(0, _DownloadPathes(_ConnectedDevice.BinFileDevice + 1).Length - 4)
            Index = tmpPath.LastIndexOf("/", StringComparison.CurrentCulture)
            If Index = 0 Then
                Index = tmpPath.LastIndexOf("\", StringComparison.CurrentCulture)
            End If
            If Index > 0 Then
                Output(1) = tmpPath.Substring(Index + 1)
            End If

        Catch ex As Exception
            WriteError("Function GetFileNameFromPath", ex)
        End Try
        Return Output
    End Function
    ''' <summary>
    ''' Probes for a second-generation device first. IsNewDevice follows whichever probe succeeded
    ''' and is left unchanged when neither did. The result is _COM.Is_Connected, not the probe
    ''' results themselves.
    ''' </summary>
    Private Function SucheReflectometer() As Boolean
        _Report.Append(vbCrLf & " - start Function SucheReflectometer" & vbCrLf)
        Try
            If _COM.FindRelax2 Then
                _ConnectedDevice.IsNewDevice = True
            ElseIf _COM.FindRelax1 Then
                _ConnectedDevice.IsNewDevice = False
            End If
            Return _COM.Is_Connected
        Catch ex As Exception
            WriteError("Function SucheReflectometer", ex)
            _Report.Append(" - SucheReflectometer failed" & vbCrLf)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Runs two collect-and-wait passes; the second pass collects objects that became unreachable
    ''' only after their finalizers ran in the first.
    ''' </summary>
    Friend Sub CollectGarbage()
        _Report.Append(vbCrLf & " - start Sub CollectGarbage" & vbCrLf)
        Try
            GC.Collect()
            GC.WaitForPendingFinalizers()
            GC.Collect()
            GC.WaitForPendingFinalizers()
            _Report.Append(vbCrLf)
        Catch ex As Exception
            WriteError("Sub CreateNewCom", ex)
            _Report.Append(" - CollectGarbage failed" & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' Disposes the old port helper and collects garbage before creating the new one. The new
    ''' helper gets this form as parent and the current Exclusions, so Exclusions must be final
    ''' before this runs.
    ''' </summary>
    Friend Sub CreateNewCom()
        _Report.Append(vbCrLf & " - start Sub CreateNewCom" & vbCrLf)
        Try
            If _COM IsNot Nothing Then
                If Not _COM.Is_Disposed Then _COM.Dispose()
                _COM = Nothing
            End If
            CollectGarbage()
            _COM = New clsRemoteControl
            _COM.Set_My_Parent = Me
            _COM.Set_Exclusions = Exclusions
            _Report.Append(vbCrLf)
        Catch ex As Exception
            WriteError("Sub CreateNewCom", ex)
            _Report.Append(" - CreateNewCom failed" & vbCrLf)
        End Try
    End Sub
    ''' <summary>
    ''' Keeps each non-empty line of the file as one entry. Splitting on both CR and LF with empty
    ''' entries removed turns "ECP", CRLF, "LPT", CRLF, CRLF into {"ECP", "LPT"}. A file without
    ''' entries is deleted and False is returned, so Load writes the defaults. The new array
    ''' replaces the 13-slot one and may have any length.
    ''' </summary>
    Private Function LoadExclusionPath(ByVal Pfad As String) As Boolean
        _Report.Append(vbCrLf & " - start Sub LoadExclusionPath" & vbCrLf)
        Try
            Dim tmplen As String = _Writer.ReadTextFile(Pfad)
            _Report.Append(" - file size of is " & Pfad & " " & tmplen.Length & " bytes" & vbCrLf)
            Exclusions = tmplen.Split(New [Char]() {Chr(13), Chr(10)}, StringSplitOptions.RemoveEmptyEntries)   ' durch CR und LF "trennen"
            _Report.Append(" - found " & Exclusions.Length & " exclusions entries" & vbCrLf)
            For ii As Integer = 0 To Exclusions.GetUpperBound(0)
                Exclusions(ii) = Exclusions(ii).Replace(Chr(10), String.Empty)  ' LF entfernen
                _Report.Append(" - found exclusion " & Exclusions(ii) & vbCrLf)
            Next
            If Exclusions.Length < 1 Then
                If File.Exists(Pfad) Then
                    File.Delete(Pfad)
                End If
                Return Nothing
            End If
            _Report.Append(vbCrLf)

            Return True
        Catch ex As Exception
            WriteError("Sub LoadExclusionPath, Pfad = " & Pfad, ex)
            _Report.Append(" - LoadExclusionPath, Pfad = " & Pfad & " failed" & vbCrLf)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Writes the 13 default exclusions to Pfad, one per CRLF-terminated line, overwriting any
    ''' existing file. Slots 0 to 12 are assigned directly, so Exclusions must already hold at least
    ''' 13 entries; ReDim Preserve then fixes the length at exactly 13.
    ''' </summary>
    Private Function CreateExclusionPath(ByVal Pfad As String) As Boolean
        _Report.Append(vbCrLf & " - start Sub CreateExclusionPath" & vbCrLf)
        Try
            Dim tmpStr As New StringBuilder(500)

            Exclusions(0) = "Mobile Broadband Module"
            Exclusions(1) = "Active Management"
            Exclusions(2) = "ECP"
            Exclusions(3) = "LPT"
            Exclusions(4) = "UMTS"
            Exclusions(5) = "ISDN"
            Exclusions(6) = "Tooth"
            Exclusions(7) = "tooth"
            Exclusions(8) = "Bluetooth"
            Exclusions(9) = "IR"
            Exclusions(10) = "Blue"
            Exclusions(11) = "GPS"
            Exclusions(12) = "Intel(R)"

            tmpStr.Append(Exclusions(0) & vbCrLf)
            tmpStr.Append(Exclusions(1) & vbCrLf)
            tmpStr.Append(Exclusions(2) & vbCrLf)
            tmpStr.Append(Exclusions(3) & vbCrLf)
            tmpStr.Append(Exclusions(4) & vbCrLf)
            tmpStr.Append(Exclusions(5) & vbCrLf)
            tmpStr.Append(Exclusions(6) & vbCrLf)
            tmpStr.Append(Exclusions(7) & vbCrLf)
            tmpStr.Append(Exclusions(8) & vbCrLf)
            tmpStr.Append(Exclusions(9) & vbCrLf)
            tmpStr.Append(Exclusions(10) & vbCrLf)
            tmpStr.Append(Exclusions(11) & vbCrLf)
            tmpStr.Append(Exclusions(12) & vbCrLf)
            _Writer.SaveTextFile(tmpStr.ToString, Pfad, FileMode.Create)
            ReDim Preserve Exclusions(12)
            For ii As Integer = 0 To Exclusions.GetUpperBound(0)
                _Report.Append(" - new exclusion " & Exclusions(ii) & " created" & vbCrLf)
            Next
            _Report.Append(vbCrLf)
            Return True
        Catch ex As Exception
            WriteError("Function CreateExclusionPath, " &
                        "Pfad = " & Pfad, ex)
            _Report.Append(" - CreateExclusionPath failed" & vbCrLf)
        End Try
        Return Nothing
    End Function

    ''' <summary>
    ''' Probes write access to the startup folder by creating a test directory and a test file, then
    ''' removing both. The outcome only goes into _Report and never stops the application. The file
    ''' is deleted before the directory, because Directory.Delete without recursion needs an empty
    ''' directory.
    ''' </summary>
    Private Sub CheckWriteRight()
        Try
            _Report.Append(vbCrLf & " - start checking rights" & vbCrLf)
            Dim tmpPath As String = Application.StartupPath & "\test"
            If Directory.Exists(tmpPath) Then
                _Report.Append(" - found old test directory" & vbCrLf)
                Directory.Delete(tmpPath)
                _Report.Append(" - old test directory deleted" & vbCrLf)
            End If
            Directory.CreateDirectory(tmpPath)
            If Directory.Exists(tmpPath) Then
                _Report.Append(" - test directory created OK" & vbCrLf)
                Dim tmpDat As String = tmpPath & "\test.txt"
                _Writer.SaveTextFile("test", tmpDat, FileMode.Create)
                If File.Exists(tmpDat) Then
                    _Report.Append(" - test file created OK" & vbCrLf)
                    File.Delete(tmpDat)
                    _Report.Append(" - test file deleted OK" & vbCrLf)
                Else
                    _Report.Append(" - no test file found, test failed" & vbCrLf)
                    _Report.Append(" - USER HAS NOT REQUIRED WRITE-RIGHTS!" & vbCrLf)
                End If
            Else
                _Report.Append(" - no test directory found, test failed" & vbCrLf)
                _Report.Append(" - USER HAS NOT REQUIRED WRITE-RIGHTS!" & vbCrLf)
            End If
            If Directory.Exists(tmpPath) Then
                Directory.Delete(tmpPath)
                _Report.Append(" - test directory deleted, OK" & vbCrLf)
            End If
            _Report.Append(vbCrLf)
        Catch ex As Exception
            WriteError("Sub CheckWriteRight, test failed", ex)
            _Report.Append(" - USER HAS NOT REQUIRED WRITE-RIGHTS!" & vbCrLf)
        End Try
    End Sub

    Private Function GetDownloadVersion() As String()
        Try
            Dim tmpVersAll As String() = Me._Versions.Split(New [Char]() {Chr(13)})
            For i As Integer = 0 To tmpVersAll.GetUpperBound(0)
                tmpVersAll(i) = tmpVersAll(i).Replace(Chr(10), String.Empty)
            Next
            Dim Versions1 As String() = tmpVersAll(_ConnectedDevice.ConnectedDevice).Split(";"c)
            Dim Versions2 As String() = tmpVersAll(_ConnectedDevice.ConnectedDevice + 1).Split(";"c)
            Dim tmpOut As String() = New String(1) {}
            tmpOut(0) = Versions1(0)
            tmpOut(1) = Versions2(0)
            Return tmpOut
        Catch ex As Exception
            WriteError("Function GetDownloadVersion", ex)
        End Try
        Dim tmpok As String() = {"ERR", "ERR"}
        Return tmpok
    End Function
    ''' <summary>
    ''' Looks up the same pair in _InternVersions.RelaxVersions, at ConnectedDevice and
    ''' ConnectedDevice + 1. Slot 0 holds the first-generation version and slot 1 the second; any
    ''' exception returns {"ERR", "ERR"}.
    ''' </summary>
    Private Function GetResourceVersion() As String()
        Try
            Dim tmpVers As String() = New String(1) {}
            tmpVers(0) = _InternVersions.RelaxVersions(_ConnectedDevice.ConnectedDevice)
            tmpVers(1) = _InternVersions.RelaxVersions(_ConnectedDevice.ConnectedDevice +
                                                       1)
            Return tmpVers
        Catch ex As Exception
            WriteError("Function GetDownloadVersion", ex)
        End Try
        Dim tmpok As String() = {"ERR", "ERR"}
        Return tmpok
    End Function

End Class
