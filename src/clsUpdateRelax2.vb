' Writes a 256 KiB update image into a connected device over the parent form's serial port and
' then starts it. WriteToRelax runs four steps in order (length check, erase of four 64 KiB
' sectors, block-by-block write, go command) and stops at the first one that fails. Every device
' command goes through SendRec, which frames a command byte, a length and a payload staged in
' SendData, escapes special bytes via SendPByte, and reads the reply into RecSt, DevSt, RecLen and
' RecData. Every step reports through MyParent, so Set_My_Parent must be called before anything
' else.
Imports System.Globalization
Imports System.Threading
<Serializable()> Friend Class clsUpdateRelax2
   Implements IMN_Class
   Private disposed As Boolean = False
   Friend ReadOnly Property Is_Disposed() As Boolean Implements IMN_ALL.IS_Disposed
      Get
         Return Me.disposed
      End Get
   End Property
   ''' <summary>
   ''' Owning form; every method uses its _Report, labels, progress bar and _COM port, so it must be
   ''' set before any other member is used.
   ''' </summary>
   Private MyParent As frmReflectometer = Nothing
   Friend WriteOnly Property Set_My_Parent() As frmReflectometer Implements IMN_Class.Set_My_Parent
      Set(ByVal value As frmReflectometer)
         MyParent = value
         MyParent._Report.Append(vbCrLf & " - clsUpdateRelax started" & vbCrLf)
      End Set
   End Property
   ''' <summary>
   ''' Culture captured at construction and used only to format numbers in messages.
   ''' </summary>
   Private CI As CultureInfo = Thread.CurrentThread.CurrentCulture
   Private ClassName As String = "clsUpdateRelax2"
   Friend ReadOnly Property Class_Name() As String Implements IMN_ALL.Class_Name
      Get
         Return ClassName
      End Get
   End Property

   ''' <summary>
   ''' Drops buffers and references and runs only from Dispose(True); exceptions are swallowed so
   ''' disposal always finishes.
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
         MyParent = Nothing
         CI = Nothing
      Catch ex As Exception

      End Try
   End Sub
   ' Dispose(ByVal disposing As Boolean) executes in two distinct scenarios.
   ' If disposing equals true, the method has been called directly
   ' or indirectly by a user's code. Managed and unmanaged resources
   ' can be disposed.
   ' If disposing equals false, the method has been called by the 
   ' runtime from inside the finalizer and you should not reference 
   ' other objects. Only unmanaged resources can be disposed.
   Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
      Try
         ' Check to see if Dispose has already been called.
         If Not Me.disposed Then
            ' If disposing equals true, dispose all managed 
            ' and unmanaged resources.
            If disposing Then
               ' Dispose managed resources.
               CleanUp()
               ' Release unmanaged resources. If disposing is false,
               ' only the following code is executed.
            End If
         End If
         disposed = True
      Catch ex As Exception
         MyParent._Report.Append(" - error in clsUpdateRelax2, Overridable Overloads Sub Dispose : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
   End Sub
   Friend Overloads Sub Dispose() Implements IMN_ALL.Dispose
      Try
         ' Call the overloaded Dispose method with 
         ' disposing set to true.
         Dispose(True) ' Dispose method and reclaiming memory.
         GC.SuppressFinalize(Me)
      Catch ex As Exception
         MyParent._Report.Append(" - error in clsUpdateRelax2, Overloads Sub Dispose : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
   End Sub
   ''' <summary>
   ''' Prefixes the class name and caller to the exception text and hands it to the parent's
   ''' WriteErrorM; a failure while reporting is swallowed, so error handling never throws.
   ''' </summary>
   Private Overloads Sub WriteError(ByVal Caller As String, ByVal e As Exception) Implements IMN_ALL.WriteError
      Try
         Dim Message As String = String.Concat("Class ", ClassName, ", ", Caller, vbCrLf, e.ToString)
         MyParent.WriteErrorM(Message, e)
      Catch ex As Exception
      End Try
   End Sub
   ''' <summary>
   ''' SendData holds 256 bytes, enough for the 68-byte write payload; RecData is larger than any
   ''' reply, whose length is one byte (at most 255); XXB's first element is reused as the one-byte
   ''' buffer for every serial write. secTbl lists four sector start addresses 64 KiB apart,
   ''' together spanning &amp;HFC0000 to &amp;HFFFFFF.
   ''' </summary>
   Friend Sub New()
      SendData = New Byte(255) {}
      RecData = New Byte(10000) {}
      RecLen = 0
      RecSt = 0
      DevSt = 0
      XXB = New Byte(10) {}
      secTbl = New Integer() {&HFC0000, &HFD0000, &HFE0000, &HFF0000}
      disposed = False
   End Sub

   ''' <summary>
   ''' Each step runs only if the one before it succeeded: length check, erase, write, start.
   ''' Returns True only when every step succeeded; which step failed shows in lblInfo and the
   ''' report.
   ''' </summary>
   Friend Function WriteToRelax(ByRef UpdateFileBytes As Byte()) As Boolean
      MyParent._Report.Append(" -start WriteToRelax" & vbCrLf)
      ' CheckUpdateBytes returns 0 on success, 1 on a wrong length and -99 on an exception, so
      ' only 0 lets the later steps run.
      Try
         'проверим длину результата декомпрессии
         If CheckUpdateBytes(UpdateFileBytes) = 0 Then
            'очистим секторы (удалим секторы и заполним единицами)
            If ClearSectors() Then
               'запишем данные в память
               If WriteUpdateBytes(UpdateFileBytes) = True Then
                  If GoRelax() Then
                     MyParent.lblInfo.Text = "Update complete!"
                     MyParent._Report.Append(" - Update complete" & vbCrLf)
                     Return True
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
         WriteError(String.Concat("Function ShowBox, UpdateFileBytes.Length = ", UpdateFileBytes.Length.ToString(CI)), ex)
         MyParent._Report.Append(" - error in clsUpdateRelax2, Function WriteToRelax : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
      Return False
   End Function

#Region " SendDataLoad "
   Private SendData As Byte()
   ''' <summary>
   ''' Copies the first num bytes of p into the front of SendData for the next SendRec. The body
   ''' runs before the test, so num must be at least 1 and within the lengths of both p and
   ''' SendData.
   ''' </summary>
   Private Sub SendDataLoad(ByRef p As Byte(), ByVal num As Integer)
      Dim i As Integer = 0
      Try
         Do
            SendData(i) = p(i)
            i += 1
            num -= 1
         Loop While num <> 0
      Catch ex As Exception
         WriteError(String.Concat("Sub SendDataLoad, p.Length = ", p.Length.ToString(CI), ", num = ", num.ToString(CI)), ex)
         MyParent._Report.Append(" - error in clsUpdateRelax2, Sub SendDataLoad : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
   End Sub
#End Region
   Private Function CheckUpdateBytes(ByRef UpdateBytes As Byte()) As Integer
      Try
         MyParent._Report.Append(" - start CheckUpdateBytes" & vbCrLf)
         ' 262144 bytes (&H40000) is exactly the span WriteUpdateBytes covers, &HFC0000 through
         ' &HFFFFFF.
         If UpdateBytes.Length <> 262144 Then
            MyParent._Report.Append(" - CheckUpdateBytes failed" & vbCrLf)
            Return 1
         End If
         MyParent._Report.Append(" - CheckUpdateBytes succeeded" & vbCrLf)
         Return 0
      Catch ex As Exception
         WriteError("Function CheckUpdateBytes", ex)
         MyParent.lblInfo.Text = " | Check Update Bytes Error |"
         MyParent._Report.Append(" - error in clsUpdateRelax2, Function CheckUpdateBytes : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
      Return -99
   End Function
   Private secTbl As Integer()
   ''' <summary>
   ''' Erases the four sectors in secTbl one after another, each with a 'C' command whose three
   ''' payload bytes are the sector address, low byte first; returns False at the first command
   ''' without a valid reply.
   ''' </summary>
   Private Function ClearSectors() As Boolean
      Try
         MyParent.Break = False
         MyParent._Report.Append(" - start ClearSectors" & vbCrLf)
         Dim data As Byte() = New Byte(2) {}
         Dim start As Integer = 0
         With MyParent.ProgressBar1
            .Minimum = 0
            .Maximum = 3
            .Value = 0
            .Visible = True
         End With
         For i As Integer = 0 To 3
            MyParent.Break = False
            start = secTbl(i)
            MyParent.lblInfo.Text = String.Concat("Clear Sector ", start.ToString("X", CI))
            MyParent._Report.Append(String.Concat(" - Clear Sector ", start.ToString("X", CI), vbCrLf))
            MyParent.lblInfo.Refresh()
            ' Lets the form repaint the label and handle input before the erase command is sent.
            System.Windows.Forms.Application.DoEvents()
            ' Example: start = &HFD0000 gives data = 00, 00, FD.
            data(0) = CByte(start And &HFF)
            data(1) = CByte(start >> 8 And &HFF)
            data(2) = CByte(start >> 16 And &HFF)
            SendDataLoad(data, 3)
            MyParent.ProgressBar1.Value = i
            MyParent.ProgressBar1.Refresh()
            If Not SendRec("C", 3) Then
               Return False
            End If
            ' Pauses 4000 ms after each erase before the next command.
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
         MyParent._Report.Append(" - error in clsUpdateRelax2, Function ClearSectors : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
      Return False
   End Function
   ''' <summary>
   ''' Writes the image in 64-byte blocks from the top address down, each with a 'W' command whose
   ''' 68-byte payload is the 3-byte address (low byte first), the count 64, and the block's bytes.
   ''' </summary>
   Private Function WriteUpdateBytes(ByRef UpdateBytes As Byte()) As Boolean
      Try
         MyParent.Break = False
         MyParent._Report.Append(" - start WriteUpdateBytes" & vbCrLf)
         Dim DataArr As Byte() = New Byte(67) {}
         Dim address2 As Integer = &HFFFFC0
         Dim address1 As Integer = &HFC0000
         ' (&HFFFFC0 - &HFC0000) / 64 = 4095, used as the progress maximum; the loop itself runs
         ' 4096 times because both ends are included.
         Dim MX As Integer = CInt((address2 - address1) / 64)
         With MyParent.ProgressBar1
            .Minimum = 0
            .Maximum = MX
            .Value = 0
            .Visible = True
         End With
         For adr As Integer = address2 To address1 Step -64
            Dim i As Integer
            MyParent.Break = False
            MyParent.lblInfo.Text = String.Concat("Address = ", adr.ToString("X", CI))
            MyParent.lblInfo.Refresh()
            For i = 0 To 63
               ' And &H3FFFF maps a device address to an index in the image: &HFC0000 gives 0 and
               ' &HFFFFC0 gives &H3FFC0, whose block ends at 262143, the last byte.
               Dim ipd As Integer = adr And &H3FFFF
               ipd += i
               ' A block is sent only if at least one of its bytes differs from &HFF; an all-&HFF
               ' block is skipped and left as the erase left it.
               If UpdateBytes(ipd) <> &HFF Then
                  DataArr(0) = CByte(adr And &HFF)
                  DataArr(1) = CByte(adr >> 8 And &HFF)
                  DataArr(2) = CByte(adr >> 16 And &HFF)
                  DataArr(3) = 64
                  Dim j As Integer = 0
                  Do
                     ' The whole block is copied from its start, not from the byte i that
                     ' triggered the send.
                     DataArr(4 + j) = UpdateBytes((adr And &H3FFFF) + j)
                     j += 1
                  Loop While j <= 63
                  SendDataLoad(DataArr, 68)
                  If Not SendRec("W", 68) Then
                     MyParent.lblInfo.Text = String.Concat("Write Error at addr2 = ", adr.ToString("X", CI), ", i = ", i.ToString(CI))
                     Return False
                  End If
                  ' Leaves the scan once the block is sent, so each block is written at most once.
                  Exit For
               End If
            Next
            ' Keeps Value within Maximum, since there is one more iteration (4096) than the
            ' Maximum of 4095.
            If MyParent.ProgressBar1.Value < MyParent.ProgressBar1.Maximum Then
               MyParent.ProgressBar1.Value += 1
               MyParent.ProgressBar1.Refresh()
            End If
            MyParent._COM.Wait(2)
         Next
         MyParent.lblInfo.Text = "Ready"
         MyParent.ProgressBar1.Visible = False
         MyParent.cmdWriteUpdate.Enabled = False
         Return True
      Catch ex As Exception
         WriteError("Function WriteUpdateBytes", ex)
         MyParent.lblInfo.Text = " | Write Update Bytes Error |"
      End Try
      Return False
   End Function
   ''' <summary>
   ''' Sends 'G' with address &amp;HFC0000, low byte first (00, 00, FC), which is the start of the
   ''' first erased sector; the result is SendRec's.
   ''' </summary>
   Private Function GoRelax() As Boolean
      Try
         Dim Data As Byte() = New Byte(2) {}
         Data(0) = &H0
         Data(1) = &H0
         Data(2) = &HFC
         SendDataLoad(Data, 3)
         Return SendRec("G", 3)
      Catch ex As Exception
         WriteError("Function GoRelax", ex)
         MyParent.lblInfo.Text = " | Go Relax Error | "
      End Try
      Return False
   End Function
   ''' <summary>
   ''' The letter's character code becomes the command byte: 'C' is &amp;H43, 'W' &amp;H57, 'G'
   ''' &amp;H47. All are at most &amp;H7F, so each waits for a reply.
   ''' </summary>
   Private Function SendRec(ByVal cmd As String, ByVal len As Byte) As Boolean
      Return SendRec(CByte(Asc(cmd.Substring(0, 1))), len)
   End Function

   Private RecData As Byte()
   Private RecLen As Byte
   Private RecSt As Byte
   Private DevSt As Byte
   ''' <summary>
   ''' Sends Sync1, Prot and Sync2 raw, then through escaping three zero bytes, cmd, len, len
   ''' payload bytes from SendData, and two zero bytes. The reply is read after Sync3 as status,
   ''' device status, length, that many bytes into RecData, and two trailing bytes. The reply fields
   ''' are reset first, so a failed call leaves no stale values.
   ''' </summary>
   Private Function SendRec(ByVal cmd As Byte, ByVal len As Byte) As Boolean
      Dim i As Integer = 0
      Dim CSR As Byte = 0
      Dim CSC As Byte = 0
      RecLen = 0
      RecSt = 0
      DevSt = 0
      Try
         ' Header bytes go out unescaped; every later byte passes through SendPByte, so in the
         ' sent frame these are the only raw &HAC..&HAF values.
         If Not SendByte(Sync1_Ch) Then Return False
         If Not SendByte(Prot_Ch) Then Return False
         If Not SendByte(Sync2_Ch) Then Return False
         If Not SendPByte(0) Then Return False
         If Not SendPByte(0) Then Return False
         If Not SendPByte(0) Then Return False
         If Not SendPByte(cmd) Then Return False
         If Not SendPByte(len) Then Return False

         For i = 0 To len - 1
            If Not SendPByte(SendData(i)) Then Return False
         Next
         If Not SendPByte(0) Then Return False
         If Not SendPByte(0) Then Return False

         ' Commands above &H7F are sent without waiting for any reply.
         If cmd > &H7F Then Return True

         ' Bytes before Sync3 are discarded; a timeout in RecByte ends the wait with False.
         Do
            If Not RecByte(CSR) Then Return False
         Loop While CSR <> Sync3_Ch
         If Not RecPByte(RecSt) Then Return False
         If Not RecPByte(DevSt) Then Return False
         If Not RecPByte(RecLen) Then Return False
         For i = 0 To RecLen - 1
            If Not RecPByte(RecData(i)) Then Return False
         Next
         If Not RecPByte(CSR) Then Return False
         If Not RecPByte(CSC) Then Return False
         ' Не проверять контрольную сумму для новых расширителей
         If Not MyParent._ConnectedDevice.IsNewDevice Then
            ' For other devices both trailing bytes must be zero, else the reply is rejected.
            If (CSR Or CSC) <> 0 Then Return False
         End If
         Return True
      Catch ex As Exception
         WriteError(String.Concat("Function SendRec, cmd = ", cmd.ToString(CI), ", len = ", len.ToString(CI)), ex)
         MyParent._Report.Append(" - error in clsUpdateRelax2, Function SendRec : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Escapes any byte in &amp;HAC..&amp;HAF (those matching ProtMask) by sending DataP_Ch and then
   ''' the byte with bit 7 cleared. Example: &amp;HAD goes out as &amp;HAF, &amp;H2D.
   ''' </summary>
   Private Function SendPByte(ByVal X As Byte) As Boolean
      Try
         If (X And ProtMask) = Prot_Ch Then
            If Not SendByte(DataP_Ch) Then Return False
            X = CByte(X And &H7F)
         End If
         If Not SendByte(X) Then Return False
         Return True
      Catch ex As Exception
         WriteError(String.Concat("Function SendPByte, X = ", X.ToString(CI)), ex)
         MyParent.lblInfo.Text = " |SendPByte Error| "
         MyParent._Report.Append(" - error in clsUpdateRelax2, Function SendPByte : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
      Return False
   End Function
   Private XXB As Byte()
   ''' <summary>
   ''' Writes one byte to the parent's serial port through the shared XXB buffer; an exception turns
   ''' into a False result.
   ''' </summary>
   Private Function SendByte(ByVal xb As Byte) As Boolean
      Try
         XXB(0) = xb
         MyParent._COM.Com1.Write(XXB, 0, 1)
         Return True
      Catch ex As Exception
         WriteError(String.Concat("Function SendByte, xb = ", xb.ToString(CI)), ex)
         MyParent.lblInfo.Text = " |SendByte Error| "
         MyParent._Report.Append(" - error in clsUpdateRelax2, Function SendByte : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
      Return False
   End Function

   Private Function SendByte(ByVal xb As String) As Boolean
      Return SendByte(CByte(Asc(xb.Substring(0, 1))))
   End Function

   ''' <summary>
   ''' Reverses SendPByte: a byte in &amp;HAC..&amp;HAF marks an escape, and the next byte with bit
   ''' 7 set is the value. Example: &amp;HAF, &amp;H2D yields &amp;HAD.
   ''' </summary>
   Private Function RecPByte(ByRef X As Byte) As Boolean
      Try
         If Not RecByte(X) Then Return False
         If (X And ProtMask) = Prot_Ch Then
            If Not RecByte(X) Then Return False
            X = CByte(X Or &H80)
         End If
         Return True
      Catch ex As Exception
         WriteError(String.Concat("Function RecPByte, X = ", X.ToString(CI)), ex)
         MyParent.lblInfo.Text = " |RecPByte Error| "
         MyParent._Report.Append(" - error in clsUpdateRelax2, Function RecPByte : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Polls the port up to 200 times, calling Wait(5) between polls, and returns the first
   ''' available byte. MyParent.Break is cleared on entry and set on success; if something else sets
   ''' it during the wait, the loop ends early and the result is False.
   ''' </summary>
   Private Function RecByte(ByRef var As Byte) As Boolean
      Dim time As Integer = 200
      MyParent.Break = False
      Try
         Do
            Dim cnt As Integer = MyParent._COM.Com1.BytesToRead
            If cnt > 0 Then
               var = CByte(MyParent._COM.Com1.ReadByte)
               MyParent.Break = True
               Return True
            End If
            MyParent._COM.Wait(5)
            time -= 1
         Loop Until time = 0 Or MyParent.Break
      Catch ex As Exception
         WriteError(String.Concat("Function RecByte, var = ", var.ToString(CI)), ex)
         MyParent.lblInfo.Text = " |RecPByte Error| "
         MyParent._Report.Append(" - error in clsUpdateRelax2, Function RecByte : " & vbCrLf)
         MyParent._Report.Append(ex.ToString() & vbCrLf)
      End Try
      Return False
   End Function
   ''' <summary>
   ''' Low and high bytes of a value, e.g. &amp;H1234 gives &amp;H34 and &amp;H12; for an Integer,
   ''' high takes only bits 8 to 15.
   ''' </summary>
   Private Shared Function low(ByVal X As Short) As Byte
      Return CByte(X And &HFF)
   End Function
   Private Shared Function low(ByVal X As Integer) As Byte
      Return CByte(X And &HFF)
   End Function
   Private Shared Function high(ByVal X As Short) As Byte
      Return CByte((X >> 8) And &HFF)
   End Function
   Private Shared Function high(ByVal X As Integer) As Byte
      Return CByte((X >> 8) And &HFF)
   End Function
   ''' <summary>
   ''' Prot_Ch equals Sync1_Ch, and ProtMask makes &amp;HAC..&amp;HAF the escaped range, which
   ''' covers all three sync bytes and DataP_Ch. byteC, byteW and byteG equal the letter commands'
   ''' codes.
   ''' </summary>
   Private Const Sync1_Ch As Byte = &HAC
   Private Const Sync2_Ch As Byte = &HAD
   Private Const Sync3_Ch As Byte = &HAE
   Private Const ProtMask As Byte = &HFC
   Private Const Prot_Ch As Byte = &HAC
   Private Const DataP_Ch As Byte = &HAF
   Private Const byteC As Byte = &H43   'C
   Private Const byteW As Byte = &H57   'W
   Private Const byteG As Byte = &H47   'G
End Class
