' Sends an update image to a device over the parent form's serial port, showing progress on that
' form's label, progress bar and report. WriteToRelax runs four steps in a fixed order and stops
' at the first failure: a length check, clearing the addresses listed in secTbl, writing the image
' in 64-byte blocks, and a final 'G' command. Every device command passes through SendRec. SendRec
' frames a command byte with the payload staged in SendData, escapes bytes through SendPByte and
' SendByte, and reads the framed reply through RecPByte and RecByte. ClearSectors sets LastIndex,
' which WriteUpdateBytes reads to choose its top address, so the clearing must run before the
' writing. Set_My_Parent must be called first, since nearly every member writes to the parent's
' report, labels or port.
Option Strict On
Option Explicit On
Option Compare Binary

Imports System
Imports System.Windows.Forms
Imports System.GC

<Serializable()> Friend Class clsUpdateRelax
    Implements IMN_Class
    ''' <summary>
    ''' Set by Dispose(Boolean) whatever its argument is, so Is_Disposed reports True even when
    ''' CleanUp was skipped.
    ''' </summary>
    Private disposed As Boolean = False
    Private MyParent As frmReflectometer = Nothing
    ''' <summary>
    ''' Culture taken from the creating thread when the object is built; every number-to-text
    ''' conversion in reports and labels uses it.
    ''' </summary>
    Private CI As System.Globalization.CultureInfo = System.Threading.Thread.CurrentThread.CurrentCulture()
    '----------------------------------------------------
    Private ClassName As String = "clsUpdateRelax"
    '----------------------------------------------------
#Region "Parent"
    ''' <summary>
    ''' Must be assigned before any other call. The setter itself appends to the parent's report, so
    ''' assigning Nothing throws here.
    ''' </summary>
    Friend WriteOnly Property Set_My_Parent() As frmReflectometer Implements IMN_Class.Set_My_Parent
        Set(ByVal value As frmReflectometer)
            MyParent = value
            MyParent._Report.Append(vbCrLf & " - clsUpdateRelax started" & vbCrLf)
        End Set
    End Property
#End Region

#Region "Interface"
    Friend ReadOnly Property Is_Disposed() As Boolean Implements IMN_CLASS.Is_Disposed
        Get
            Return (disposed)
        End Get
    End Property

    Friend ReadOnly Property Class_Name() As String Implements IMN_CLASS.Class_Name
        Get
            Return (ClassName)
        End Get
    End Property

    ''' <summary>
    ''' Any exception raised while logging is swallowed, so a failing report never escapes from the
    ''' Catch blocks that call this.
    ''' </summary>
    Private Sub WriteError(ByVal Caller As String, ByVal e As Exception) Implements IMN_ALL.WriteError
        Try
            Dim ErrTxt As String = "Class " & ClassName & ", " & Caller & vbCrLf & e.ToString
            MyParent.WriteErrorM(ErrTxt, e)
        Catch ex As Exception
        End Try
    End Sub
#End Region

#Region "CleanUp"
    ''' <summary>
    ''' Clears buffers, counters and the parent link. Afterwards MyParent is Nothing, so members
    ''' that report through the parent can no longer do so.
    ''' </summary>
    Private Sub CleanUp() Implements IMN_ALL.CleanUp
        Try
            SendData = Nothing
            RecData = Nothing
            XXB = Nothing
            secTbl = Nothing
            ClassName = String.Empty
            ClassName = Nothing
            RecLen = 0
            RecSt = 0
            DevSt = 0
            LastIndex = 0
            MyParent = Nothing
            CI = Nothing
        Catch e As Exception

        End Try
    End Sub

    ''' <summary>
    ''' CleanUp runs at most once and only when disposing is True. The flag is set either way, so a
    ''' second call does nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not disposed Then
                If disposing Then
                    CleanUp()
                End If
            End If
            disposed = True
        Catch e As Exception
            MyParent._Report.Append(" - error in clsUpdateRelax, Overridable Overloads Sub Dispose : " & vbCrLf)
            MyParent._Report.Append(e.ToString & vbCrLf)
        End Try
    End Sub

    ' Implement IDisposable.
    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Do not change this code. Put cleanup code in Dispose(ByVal disposing As Boolean) above.
            Dispose(True)
            ' Tells the runtime that no finalization is needed once the explicit cleanup has run.
            GC.SuppressFinalize(Me)
        Catch e As Exception
            MyParent._Report.Append(" - error in clsUpdateRelax, Overloads Sub Dispose : " & vbCrLf)
            MyParent._Report.Append(e.ToString & vbCrLf)
        End Try
    End Sub
#End Region

    '=========================================================
    Friend Sub New()
        MyBase.New()
        disposed = False
    End Sub

    '=========================================================
    Friend Function WriteToRelax(ByVal UpdateFileBytes() As Byte) As Boolean
        ' Each step runs only if the one before it succeeded. The first failure puts a message on
        ' lblInfo and in the report, then falls through to Return False. True comes back only
        ' after GoRelax succeeds.
        MyParent._Report.Append(" -start WriteToRelax" & vbCrLf)
        Try
            ' CheckUpdateBytes returns 0 only for an image of exactly the expected length. Both 1
            ' and -99 land in the length-error branch.
            If CheckUpdateBytes(UpdateFileBytes) = 0 Then
                If ClearSectors(UpdateFileBytes) Then
                    If WriteUpdateBytes(UpdateFileBytes) Then
                        If GoRelax() Then
                            MyParent.lblInfo.Text = "Update complete!"
                            MyParent._Report.Append(" - Update complete" & vbCrLf)
                            Return (True)
                        Else
                            MyParent.lblInfo.Text = "Error in GoRelax!"
                            MyParent._Report.Append(" - Error in GoRelax" & vbCrLf)
                        End If
                    Else
                        MyParent.lblInfo.Text = "Error in WriteUpdateBytes, unable to write update file!"
                        MyParent._Report.Append(" - Error in WriteUpdateBytes, unable to write update file" & vbCrLf)
                    End If
                Else
                    MyParent.lblInfo.Text = "Error in ClearSectors, unable to delete sectors!"
                    MyParent._Report.Append(" - Error in ClearSectors, unable to delete sectors" & vbCrLf)
                End If
            Else
                MyParent.lblInfo.Text = "Error in CheckUpdateBytes, file length incorrect!"
                MyParent._Report.Append(" - Error in CheckUpdateBytes, file length incorrect" & vbCrLf)
            End If
        Catch ex As Exception
            WriteError("Function ShowBox, UpdateFileBytes.Length = " & UpdateFileBytes.Length.ToString(CI), ex)
            MyParent._Report.Append(" - error in clsUpdateRelax, Function WriteToRelax : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
        Return (False)
    End Function

    '====   Program  for Relax-24   ===========================================
    Private Const Sync1_Ch As Byte = &HAC ' Relax-24 synchrobyte
    Private Const Sync2_Ch As Byte = &HAD    ' Relax-24 synchrobyte
    Private Const Sync3_Ch As Byte = &HAE   ' Relax-24 synchrobyte
    ''' <summary>
    ''' (X And ProtMask) = Prot_Ch holds for exactly &amp;HAC to &amp;HAF. That range covers the
    ''' three sync bytes and DataP_Ch, so data bytes with these values must be escaped.
    ''' </summary>
    Private Const ProtMask As Byte = &HFC
    Private Const Prot_Ch As Byte = &HAC  ' Reserved byte
    Private Const DataP_Ch As Byte = &HAF ' Data prefix byte
    ''' <summary>
    ''' These are the character codes of 'C', 'W' and 'G', the command characters that the string
    ''' overload of SendRec converts.
    ''' </summary>
    Private Const byteC As Byte = &H43
    Private Const byteW As Byte = &H57
    Private Const byteG As Byte = &H47

    ''' <summary>
    ''' Payload staging buffer. SendDataLoad fills it and SendRec sends its first len bytes, so it
    ''' must be loaded just before each SendRec call.
    ''' </summary>
    Private SendData(0 To 255) As Byte
    ''' <summary>
    ''' Reply payload. RecLen is a Byte, so a single reply fills at most 255 entries.
    ''' </summary>
    Private RecData(0 To 10000) As Byte
    ''' <summary>
    ''' These three are reset at the start of each SendRec and then filled from the reply header:
    ''' status, device status and payload length.
    ''' </summary>
    Private RecLen As Byte = 0
    Private RecSt As Byte = 0
    Private DevSt As Byte = 0

    ' Working variables for COM-port
    Private XXB(0 To 10) As Byte
    ''' <summary>
    ''' Highest secTbl index to clear, either 3 or 4. ClearSectors sets it and WriteUpdateBytes
    ''' reads it to pick its top address.
    ''' </summary>
    Private LastIndex As Integer = 0
    ''' <summary>
    ''' Addresses sent to the device by ClearSectors, in this order. Entry 4 is used only when
    ''' LastIndex is 4.
    ''' </summary>
    Private secTbl() As Integer = New Integer() {&HFE0000, &HFF0000, &HFF8000, &HFFA000, &HFFC000}

    ''' <summary>
    ''' Copies the first num bytes of p into SendData, starting at index 0. The loop body runs
    ''' before the count is tested, so num must be at least 1.
    ''' </summary>
    Private Sub SendDataLoad(ByRef p() As Byte, ByVal num As Integer)
        Dim i As Integer = 0
        Try
            Do
                SendData(i) = p(i)
                i += 1
                num -= 1
            Loop Until num = 0
        Catch ex As Exception
            WriteError("Sub SendDataLoad, p.Length = " & p.Length.ToString(CI) & ", num = " & num.ToString(CI), ex)
            MyParent._Report.Append(" - error in clsUpdateRelax, Sub SendDataLoad : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
    End Sub

    Private Function CheckUpdateBytes(ByRef UpdateBytes() As Byte) As Integer
        Try
            MyParent._Report.Append(" - start CheckUpdateBytes" & vbCrLf)
            ' The image must be exactly &H20000 (131072) bytes. That matches the span &HFE0000 to
            ' &HFFFFFF, which WriteUpdateBytes maps to offsets 0 to &H1FFFF through adr And
            ' &H1FFFF.
            If UpdateBytes.Length <> &H20000 Then
                MyParent._Report.Append(" - CheckUpdateBytes failed" & vbCrLf)
                Return (1)
            Else
                MyParent._Report.Append(" - CheckUpdateBytes succeeded" & vbCrLf)
                Return (0)
            End If
        Catch ex As Exception
            WriteError("Function CheckUpdateBytes", ex)
            MyParent.lblInfo.Text = " | Check Update Bytes Error |"
            MyParent._Report.Append(" - error in clsUpdateRelax, Function CheckUpdateBytes : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
        Return (-99)
    End Function

    Private Function ClearSectors(ByRef UpdateBytes() As Byte) As Boolean
        Try
            MyParent.Break = False
            MyParent._Report.Append(" - start ClearSectors" & vbCrLf)
            Dim command(0 To 2) As Byte
            Dim code As Integer = 0
            ' By default indices 0 to 3 are cleared. If any of the 16 bytes at image offsets
            ' &H1C000 to &H1C00F is not &HFF, index 4 (&HFFC000, which is offset &H1C000) is
            ' cleared too.
            LastIndex = 3
            For i As Integer = 0 To &HF
                If UpdateBytes((&H1C000 Or i)) <> &HFF Then
                    LastIndex = 4
                End If
            Next
            With MyParent.ProgressBar1
                .Minimum = 0
                .Maximum = LastIndex
                .Value = 0
                .Visible = True
            End With

            For i As Integer = 0 To LastIndex
                MyParent.Break = False
                code = secTbl(i)
                MyParent.lblInfo.Text = "Clear Sector " & code.ToString("X", CI)
                MyParent._Report.Append(" - Clear Sector " & code.ToString("X", CI) & vbCrLf)
                MyParent.lblInfo.Refresh()
                Application.DoEvents()
                ' Each address goes out as three bytes, lowest first. For &HFF8000 that is &H00,
                ' &H80, &HFF, sent as a 'C' command with length 3.
                command(0) = CByte(code And &HFF)
                command(1) = CByte((code >> 8) And &HFF)
                command(2) = CByte((code >> 16) And &HFF)
                SendDataLoad(command, 3)
                MyParent.ProgressBar1.Value = i
                MyParent.ProgressBar1.Refresh()
                ' A missing or rejected reply ends the clearing at once and leaves the progress
                ' bar visible.
                If Not SendRec("C"c, &H3) Then
                    Return (False)
                End If
                ' After each acknowledged clear there is a fixed Wait(4000) before the next
                ' address is sent.
                MyParent._COM.Wait(4000)
            Next
            MyParent.lblInfo.Text = "Ready"
            MyParent.ProgressBar1.Visible = False
            MyParent.ProgressBar1.Refresh()
            MyParent._Report.Append(" - ClearSectors succeeded" & vbCrLf)
            System.Windows.Forms.Application.DoEvents()
            Return True
        Catch ex As Exception
            WriteError("Sub ClearSectors", ex)
            MyParent.lblInfo.Text = " | Clear Sectors Error |"
            MyParent.ProgressBar1.Visible = False
            MyParent.ProgressBar1.Refresh()
            MyParent._Report.Append(" - error in clsUpdateRelax, Function ClearSectors : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
        Return (False)
    End Function

    Private Function WriteUpdateBytes(ByRef UpdateBytes() As Byte) As Boolean
        Try
            MyParent.Break = False
            MyParent._Report.Append(" - start WriteUpdateBytes" & vbCrLf)
            Dim command(0 To 100) As Byte
            Dim address2 As Integer = 0

            ' The top address follows the clearing: &HFFFFC0 when index 4 was cleared, otherwise
            ' &HFFBFC0. Image bytes from offset &H1C000 upward are therefore written only when
            ' LastIndex is 4.
            Dim address1 As Integer = &HFE0000
            If LastIndex = 4 Then
                address2 = &HFFFFC0
            Else
                address2 = &HFFBFC0
            End If

            ' This is the block count minus one. (&HFFFFC0 - &HFE0000) / &H40 gives &H7FF (2047),
            ' and the lower top gives &H6FF (1791). The loop runs one block more than this, which
            ' is why the progress increment below is capped at Maximum.
            Dim Step_ As Integer = CInt((address2 - address1) / &H40)

            With MyParent.ProgressBar1
                .Minimum = 0
                .Maximum = Step_
                .Value = 0
                .Visible = True
            End With

            ' Blocks are written from the highest address down to &HFE0000. adr And &H1FFFF gives
            ' the image offset, for example &HFFFFC0 gives &H1FFC0.
            For adr As Integer = address2 To address1 Step -&H40
                MyParent.Break = False
                MyParent.lblInfo.Text = "Address = " & adr.ToString("X", CI)
                MyParent.lblInfo.Refresh()
                ' A block is sent only if one of its 64 bytes differs from &HFF. For &HFFFFC0 the
                ' 68-byte 'W' frame is &HC0, &HFF, &HFF, length &H40, then the block from offset
                ' &H1FFC0. Exit For then ends the scan.
                For j As Integer = 0 To 63
                    If UpdateBytes((adr And &H1FFFF) + j) <> &HFF Then
                        command(0) = CByte(adr And &HFF)
                        command(1) = CByte((adr >> 8) And &HFF)
                        command(2) = CByte((adr >> 16) And &HFF)
                        command(3) = &H40
                        For m As Integer = 0 To 63
                            command(4 + m) = UpdateBytes(((adr And &H1FFFF) + m))
                        Next
                        SendDataLoad(command, 68)
                        If Not SendRec("W"c, &H44) Then
                            MyParent.lblInfo.Text = "Write Error at addr2 = " & adr.ToString("X", CI) & ", i = " & j.ToString(CI)
                            Return (False)
                        End If
                        Exit For
                    End If
                Next
                If MyParent.ProgressBar1.Value < MyParent.ProgressBar1.Maximum Then
                    MyParent.ProgressBar1.Value += 1
                    MyParent.ProgressBar1.Refresh()
                End If
                ' Short pause after every block, whether it was sent or skipped.
                MyParent._COM.Wait(2)
            Next
            MyParent.lblInfo.Text = "Ready"
            MyParent.ProgressBar1.Visible = False
            ' The form's write button is disabled only after every block has been handled without
            ' error.
            MyParent.cmdWriteUpdate.Enabled = False
            Return (True)
        Catch ex As Exception
            WriteError("Function WriteUpdateBytes", ex)
            MyParent.lblInfo.Text = " | Write Update Bytes Error |"
        End Try
        Return (False)
    End Function

    Private Function GoRelax() As Boolean
        Try
            Dim command(0 To 2) As Byte
            ' Sends address &HFE0000, the lowest address written, in the same low-byte-first order
            ' as the other commands.
            command(0) = &H0
            command(1) = &H0
            command(2) = &HFE
            SendDataLoad(command, 3)
            Return SendRec("G"c, &H3)
        Catch ex As Exception
            WriteError("Function WriteUpdateBytes", ex)
            MyParent.lblInfo.Text = " | Go Relax Error | "
        End Try
        Return (False)
    End Function

    '======= PROCEDURES for ISP ===============================================
    Private Function SendRec(ByVal cmd As String, ByVal len As Byte) As Boolean
        ' Uses the code of the first character, so "C"c becomes &H43. An empty string throws from
        ' Substring.
        Return (SendRec(CByte(Asc(cmd.Substring(0, 1))), len))
    End Function

    ''' <summary>
    ''' Sends Sync1, Prot_Ch and Sync2 raw, then escapes three zero bytes, the command, the length,
    ''' len payload bytes and two zero bytes. A command above &amp;H7F gets no reply. Otherwise this
    ''' reads status, device status, length, the payload and two trailing bytes.
    ''' </summary>
    Private Function SendRec(ByVal cmd As Byte, ByVal len As Byte) As Boolean
        Dim i As Integer = 0
        Dim xb As Byte = 0
        Dim cs As Byte = 0
        RecLen = 0
        RecSt = 0
        DevSt = 0
        Try
            If Not SendByte(Sync1_Ch) Then
                Return (False)
            End If
            ' Sent through SendByte, not SendPByte, so this reserved value reaches the device
            ' unescaped as a frame marker.
            If Not SendByte(Prot_Ch) Then
                Return (False)
            End If
            If Not SendByte(Sync2_Ch) Then
                Return (False)
            End If
            If Not SendPByte(&H0) Then
                Return (False)
            End If
            If Not SendPByte(&H0) Then
                Return (False)
            End If
            If Not SendPByte(&H0) Then
                Return (False)
            End If
            If Not SendPByte(cmd) Then
                Return (False)
            End If
            If Not SendPByte(len) Then
                Return (False)
            End If
            For i = 0 To len - 1
                If Not SendPByte(SendData(i)) Then
                    Return (False)
                End If
            Next
            If Not SendPByte(&H0) Then
                Return (False)
            End If
            If Not SendPByte(&H0) Then
                Return (False)
            End If
            If cmd > &H7F Then
                Return (True)
            End If
            ' Bytes before the reply's Sync3 marker are discarded. A timeout in RecByte while
            ' scanning ends the call with False.
            Do
                If Not RecByte(xb) Then
                    Return (False)
                End If
            Loop Until xb = Sync3_Ch

            If Not RecPByte(RecSt) Then
                Return (False)
            End If
            If Not RecPByte(DevSt) Then
                Return (False)
            End If
            If Not RecPByte(RecLen) Then
                Return (False)
            End If
            For i = 0 To RecLen - 1
                If Not RecPByte(RecData(i)) Then
                    Return (False)
                End If
            Next
            If Not RecPByte(xb) Then
                Return (False)
            End If
            If Not RecPByte(cs) Then
                Return (False)
            End If
            ' Both trailing reply bytes must be zero. Any set bit in either one fails the exchange
            ' even when every earlier read succeeded.
            If (xb Or cs) <> 0 Then
                Return (False)
            End If
            Return (True)
        Catch ex As Exception
            WriteError("Function SendRec, cmd = " & cmd.ToString(CI) & ", len = " & len.ToString(CI), ex)
            MyParent._Report.Append(" - error in clsUpdateRelax, Function SendRec : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
        Return (False)
    End Function
#Region "SendPByte"
    ''' <summary>
    ''' Escapes reserved values. &amp;HAD goes out as &amp;HAF then &amp;H2D (&amp;HAD And
    ''' &amp;H7F), so on the wire only framing and the prefix fall in &amp;HAC to &amp;HAF.
    ''' </summary>
    Private Function SendPByte(ByVal X As Byte) As Boolean
        Try
            If (X And ProtMask) = Prot_Ch Then
                If Not SendByte(DataP_Ch) Then
                    Return (False)
                End If
                X = CByte(X And &H7F)
            End If
            If Not SendByte(X) Then
                Return (False)
            End If
            Return (True)
        Catch ex As Exception
            WriteError("Function SendPByte, X = " & X.ToString(CI), ex)
            MyParent.lblInfo.Text = " |SendPByte Error| "
            MyParent._Report.Append(" - error in clsUpdateRelax, Function SendPByte : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
        Return (False)
    End Function
#End Region

#Region "SendByte"
    Private Function SendByte(ByVal xb As Byte) As Boolean
        Try
            XXB(0) = xb
            ' Writes a single byte to the parent's Com1 through the shared one-byte slot XXB(0). A
            ' write exception is reported and turned into False.
            MyParent._COM.Com1.Write(XXB, 0, 1)
            Return (True)
        Catch ex As Exception
            WriteError("Function SendByte, xb = " & xb.ToString(CI), ex)
            MyParent.lblInfo.Text = " |SendByte Error| "
            MyParent._Report.Append(" - error in clsUpdateRelax, Function SendByte : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
        Return (False)
    End Function

    Private Function SendByte(ByVal xb As String) As Boolean
        ' Sends the code of the first character of xb.
        Return (SendByte(CByte(Asc(xb.Substring(0, 1)))))
    End Function
#End Region

#Region "RecPByte"
    ''' <summary>
    ''' Reverses SendPByte. A byte in &amp;HAC to &amp;HAF other than &amp;HAF fails the read. After
    ''' &amp;HAF, the next byte gets bit 7 set, so &amp;H2D becomes &amp;HAD again.
    ''' </summary>
    Private Function RecPByte(ByRef X As Byte) As Boolean
        Try
            If Not RecByte(X) Then
                Return (False)
            End If
            If (X And ProtMask) = Prot_Ch Then
                If X <> DataP_Ch Then
                    Return (False)
                End If
                If Not RecByte(X) Then
                    Return (False)
                End If
                X = CByte(X Or &H80)
            End If
            Return (True)
        Catch ex As Exception
            WriteError("Function RecPByte, X = " & X.ToString(CI), ex)
            MyParent.lblInfo.Text = " |RecPByte Error| "
            MyParent._Report.Append(" - error in clsUpdateRelax, Function RecPByte : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
        Return (False)
    End Function
#End Region

#Region "RecByte"
    Private Function RecByte(ByRef var As Byte) As Boolean
        Dim k As Integer = 200
        ' Polls up to 200 times, calling Wait(5) after each empty poll, and returns the first byte
        ' found. Break is cleared on entry and tested after each empty poll, so if it becomes True
        ' while waiting, polling stops and False is returned.
        MyParent.Break = False

        Try
            Do
                Dim count As Integer = MyParent._COM.Com1.BytesToRead
                If count > 0 Then
                    var = CByte(MyParent._COM.Com1.ReadByte)
                    MyParent.Break = True
                    Return (True)
                Else
                    MyParent._COM.Wait(5)
                End If
                k -= 1
            Loop Until k = 0 Or MyParent.Break
        Catch ex As Exception
            WriteError("Function RecByte, var = " & var.ToString(CI), ex)
            MyParent.lblInfo.Text = " |RecPByte Error| "
            MyParent._Report.Append(" - error in clsUpdateRelax, Function RecByte : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
        Return (False)
    End Function
#End Region

    ''' <summary>
    ''' Keeps bits 0 to 7, so &amp;H1234 gives &amp;H34.
    ''' </summary>
    Private Shared Function low(ByVal X As Short) As Byte
        Return CByte(X And &HFF)
    End Function

    Private Shared Function low(ByVal X As Integer) As Byte
        Return CByte(X And &HFF)
    End Function

    ''' <summary>
    ''' Keeps bits 8 to 15, so &amp;H1234 gives &amp;H12.
    ''' </summary>
    Private Shared Function high(ByVal X As Short) As Byte
        Return CByte((X >> 8) And &HFF)
    End Function

    Private Shared Function high(ByVal X As Integer) As Byte
        Return CByte((X >> 8) And &HFF)
    End Function

End Class
