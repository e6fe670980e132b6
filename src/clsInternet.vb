Imports System.Net
Imports System.Text

''' <summary>
''' Checks the machine's internet connection state and downloads update data over HTTP for the
''' parent form. The constructor runs CheckConnection, which calls the WinINet function
''' InternetGetConnectedState and reduces the result to NO_CONNECTION when the line is unconfigured,
''' offline or the modem is busy. The Is_ functions then test bits of that stored value. GetHTMLText
''' fetches a text page, and GetHTTPZip fetches and unzips a zip file; both share the wRequest,
''' wResponse and StopUhr fields and drive the parent's ProgressBar1. Set_My_Parent must be assigned
''' before Get_Internet_Status, GetHTMLText or GetHTTPZip, which dereference MyParent unchecked.
''' </summary>
<Serializable()>
Friend Class clsInternet
	Implements IMN_Class

#Region "Variables"

	Private disposed As Boolean
	Private MyParent As frmReflectometer
	''' <summary>
	''' Flag bits from the one CheckConnection call in the constructor, compared against
	''' frmReflectometer.InternetStatus members; nothing refreshes it later.
	''' </summary>
	Private InternetStatus As Integer
	Private wRequest As WebRequest
	Private wResponse As WebResponse
	Private Message As StringBuilder
	Private CI As Globalization.CultureInfo
	Private StopUhr As clsStopwatch
	Private MNMessage As frmMNMessage
	Private ClassName As String

#End Region

#Region "Properties"

	Friend WriteOnly Property Set_My_Parent As frmReflectometer Implements IMN_Class.set_My_Parent
		Set(value As frmReflectometer)
			MyParent = value
			' MNMessage already exists from the constructor, where it received Nothing as its
			' parent; this setter is what hands it the real form.
			MNMessage.Set_My_Parent = value
		End Set
	End Property

	''' <summary>
	''' Each read also appends a line to the parent's report. Select Case compares the whole value,
	''' so a status that holds several flag bits at once and equals no single member appends only
	''' the prefix and the newline.
	''' </summary>
	Friend ReadOnly Property Get_Internet_Status As Integer
		Get
			MyParent._Report.Append(vbNewLine & " - get internet status results in : ")
			Select Case InternetStatus
				Case frmReflectometer.InternetStatus.INTERNET_CONNECTION_MODEM
					MyParent._Report.Append("by modem")
				Case frmReflectometer.InternetStatus.INTERNET_CONNECTION_LAN
					MyParent._Report.Append("by lan")
				Case frmReflectometer.InternetStatus.INTERNET_CONNECTION_PROXY
					MyParent._Report.Append("throug proxy")
				Case frmReflectometer.InternetStatus.INTERNET_CONNECTION_MODEM_BUSY
					MyParent._Report.Append("modem is busy")
				Case frmReflectometer.InternetStatus.INTERNET_CONNECTION_OFFLINE
					MyParent._Report.Append("connection is offline")
				Case frmReflectometer.InternetStatus.INTERNET_CONNECTION_CONFIGURED
					MyParent._Report.Append("is configured")
				Case frmReflectometer.InternetStatus.INTERNET_RAS_INSTALLED
					MyParent._Report.Append("through ras")
				Case frmReflectometer.InternetStatus.NO_CONNECTION
					MyParent._Report.Append("not network detected")
			End Select
			MyParent._Report.Append(vbNewLine)
			Return InternetStatus
		End Get
	End Property

	Friend ReadOnly Property Is_Disposed As Boolean Implements IMN_ALL.Is_Disposed
		Get
			Return disposed
		End Get
	End Property

	Friend ReadOnly Property Class_Name As String Implements IMN_ALL.Class_Name
		Get
			Return ClassName
		End Get
	End Property

#End Region

#Region "Dispose"

	' The Dispose() method.
	Protected Overridable Overloads Sub Dispose(disposing As Boolean)
		' Add code here to release the unmanaged resource.
		Try
			' Check to see if Dispose has already been called.
			If Not Me.disposed Then
				' If you have managed resources, release them here.
				If disposing Then
					CleanUP()
				End If
				' Release the unmanaged resource.
				disposed = True
				' Note that this is not thread safe.
			End If
		Catch ex As Exception
			WriteError("Overridable Overloads Sub Dispose, disposing = " & disposing.ToString, ex)
		End Try
	End Sub

	'Implement IDisposable.
	Friend Overloads Sub Dispose() Implements IMN_ALL.Dispose
		Try
			Dispose(True)
			GC.SuppressFinalize(Me)
		Catch ex As Exception
			WriteError("Overloads Sub Dispose", ex)
		End Try
	End Sub

#End Region

#Region "New"

	Friend Sub New()
		disposed = False
		MyParent = Nothing
		InternetStatus = frmReflectometer.InternetStatus.NO_CONNECTION
		wRequest = Nothing
		wResponse = Nothing
		Message = New StringBuilder(50000)
		CI = Threading.Thread.CurrentThread.CurrentCulture
		StopUhr = Nothing
		MNMessage = Nothing
		ClassName = Me.GetType().Name
		MNMessage = New frmMNMessage
		MNMessage.Set_My_Parent = MyParent
		' Runs while MyParent is still Nothing, so an error in CheckConnection reaches WriteError,
		' whose call on MyParent fails and is swallowed; such an error is not reported anywhere.
		CheckConnection()
	End Sub

#End Region

#Region "MNALL"

	Private Sub CleanUP() Implements IMN_ALL.CleanUp
		Try
			CI = Nothing
			If MNMessage IsNot Nothing Then
				MNMessage.Dispose()
				MNMessage = Nothing
			End If
			If StopUhr IsNot Nothing Then
				StopUhr.Dispose()
				StopUhr = Nothing
			End If
			ClassName = String.Empty
			ClassName = Nothing
			If wRequest IsNot Nothing Then
				wRequest = Nothing
			End If
			If wResponse IsNot Nothing Then
				wResponse = Nothing
			End If
			If Message IsNot Nothing Then
				Message.Clear()
				Message = Nothing
			End If
			InternetStatus = frmReflectometer.InternetStatus.NO_CONNECTION
			' Assigning Nothing leaves InternetStatus at 0, overriding the NO_CONNECTION value set
			' on the line before.
			InternetStatus = Nothing
			MyParent = Nothing
		Catch ex As Exception
			WriteError("Sub CleanUP", ex)
		End Try
	End Sub

	''' <summary>
	''' Forwards the message to the parent form's WriteErrorM; if MyParent is Nothing or that call
	''' throws, the exception is discarded, so reporting an error never throws.
	''' </summary>
	Private Sub WriteError(Caller As String, e As Exception) Implements IMN_ALL.WriteError
		Try
			Dim Text As String = "Class clsInternet, " & Caller & vbNewLine & e.ToString
			MyParent.WriteErrorM(Text, e)
		Catch
		End Try
	End Sub

#End Region

#Region "Checks"

	Private Sub CheckConnection()
		' Starting from NO_CONNECTION gives the status a defined value if the native call throws.
		InternetStatus = frmReflectometer.InternetStatus.NO_CONNECTION
		Try
			' A False result forces NO_CONNECTION; on True, the bits now in InternetStatus decide
			' the outcome.
			If NativeMethods.InternetGetConnectedState(InternetStatus, 0) Then
				If Is_Internet_Configured() Then
					' Offline and modem-busy are checked independently, and either one forces
					' NO_CONNECTION; for example, configured plus offline ends as NO_CONNECTION.
					If Is_Internet_Offline() Then
						InternetStatus = frmReflectometer.InternetStatus.NO_CONNECTION
					End If
					If Is_Internet_Modem_Busy() Then
						InternetStatus = frmReflectometer.InternetStatus.NO_CONNECTION
					End If
				Else
					InternetStatus = frmReflectometer.InternetStatus.NO_CONNECTION
				End If
			Else
				InternetStatus = frmReflectometer.InternetStatus.NO_CONNECTION
			End If
		Catch ex As Exception
			WriteError("Function Is_Internet_Connected", ex)
		End Try
	End Sub

#End Region

#Region "Tasks"

	''' <summary>
	''' Downloads the resource at Pfad as UTF-8 text, bypassing the cache and using the default
	''' credentials and the system proxy. It saves a copy as relax.tmp in the temp folder, and
	''' Delete removes that file in the Finally block whether or not the download succeeded. On
	''' failure the error is logged, and the function returns the text read so far, which is empty
	''' if the failure came before reading.
	''' </summary>
	Friend Function GetHTMLText(Pfad As String, Mime As String, WaitTime As Integer, Delete As Boolean) As String
		Dim GesamtText As String = String.Empty
		Dim sr As IO.StreamReader = Nothing
		Dim Policy As Cache.RequestCachePolicy = Nothing
		Dim cValue As Char() = New Char(256) {}
		Dim iBytes As Integer = 0
		Application.UseWaitCursor = True
		Try
			Message.Append(" - start GetHTMLText" & vbNewLine)
			MyParent.ProgressBar1.Minimum = 0
			MyParent.ProgressBar1.Maximum = 100
			MyParent.ProgressBar1.Value = 0
			MyParent.ProgressBar1.Visible = True
			wRequest = WebRequest.Create(Pfad)
			MyParent.ProgressBar1.Value = 10
			Message.Append(" - webrequest " & Pfad & " opened" & vbNewLine)
			' WaitTime becomes the stopwatch's seconds argument; StopUhrBeenden stops and disposes
			' the stopwatch on both the success path and the error path.
			StopUhrStarten(1, WaitTime)
			Policy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)
			wRequest.CachePolicy = Policy
			Message.Append(" - set policy" & vbNewLine)
			wRequest.Credentials = CredentialCache.DefaultNetworkCredentials
			Message.Append(" - set credentials" & vbNewLine)
			MyParent.ProgressBar1.Value = 20
			wRequest.Proxy = WebRequest.GetSystemWebProxy
			Message.Append(" - set proxy" & vbNewLine)
			MyParent.ProgressBar1.Value = 30
			wRequest.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
			MyParent.ProgressBar1.Value = 40
			wRequest.UseDefaultCredentials = True
			wRequest.ContentType = Mime
			Message.Append(" - set mime" & vbNewLine)
			MyParent.ProgressBar1.Value = 50
			wResponse = wRequest.GetResponse()
			MyParent.ProgressBar1.Value = 60
			Application.DoEvents()
			Application.DoEvents()
			sr = New IO.StreamReader(wResponse.GetResponseStream, System.Text.Encoding.UTF8)
			Message.Append(" - read response" & vbNewLine)
			MyParent.ProgressBar1.Value = 70
			iBytes = sr.Read(cValue, 0, 256)
			MyParent.ProgressBar1.Value = 80
			GesamtText = String.Empty
			' Read returns 0 only at the end of the stream, which ends the loop; a 600-character
			' page, for example, arrives as 256, 256 and 88 characters.
			While iBytes > 0
				GesamtText &= New String(cValue, 0, iBytes)
				iBytes = sr.Read(cValue, 0, 256)
			End While
			MyParent.ProgressBar1.Value = 90
			MyParent._Writer.SaveTextFile(GesamtText, IO.Path.GetTempPath & "relax.tmp", IO.FileMode.Create)
			Message.Append(" - save text" & vbNewLine)
			StopUhrBeenden()
			If MyParent._WartenFenster IsNot Nothing Then
				If Not MyParent._WartenFenster.IsDisposed Then
					MyParent._WartenFenster.Close()
				End If
			End If
			wResponse.Close()
			wResponse = Nothing
			wRequest.Abort()
			wRequest = Nothing
		Catch ex As Exception
			Dim ErrorMessage As String = "Function GetHTMLText, Pfad = " & Pfad & ", Mime = " & Mime & ", WaitTime = " & WaitTime.ToString(CI) & ", Delete = " & Delete.ToString
			WriteError(ErrorMessage, ex)
			Message.Append(" - ends with error : " & vbNewLine & ErrorMessage & vbNewLine)
			StopUhrBeenden()
			If MyParent._WartenFenster IsNot Nothing Then
				If Not MyParent._WartenFenster.IsDisposed Then
					MyParent._WartenFenster.Close()
				End If
			End If
		Finally
			' Closing the reader also closes the response stream under it; this runs whether or
			' not an error occurred.
			If sr IsNot Nothing Then
				sr.Close()
				sr = Nothing
			End If
			Policy = Nothing
			cValue = Nothing
			MyParent.ProgressBar1.Visible = False
			Application.UseWaitCursor = False
			If Delete Then
				' File.Delete raises no error when the file is absent, so this also works after a
				' download that failed before saving.
				IO.File.Delete(IO.Path.GetTempPath & "relax.tmp")
			End If
		End Try
		Return GesamtText
	End Function

	''' <summary>
	''' Downloads one of two update zip files into a relax_update folder under the temp path and
	''' unzips it. On success it returns True, with the chosen FilePath entry rewritten to the .prg
	''' name. FilePath needs at least two elements; both start as the temp path, but only the entry
	''' picked by Counter is built out. Because FilePath is ByRef, the failure path replaces the
	''' caller's array.
	''' </summary>
	Friend Function GetHTTPZip(ByRef FilePath As String(), DeviceType As Integer) As Boolean
		Dim buffer(1024) As Byte
		Dim ByteCounter As Integer
		Dim PresentPath As String = String.Empty
		FilePath(0) = IO.Path.GetTempPath
		FilePath(1) = IO.Path.GetTempPath
		Dim Policy As Cache.RequestCachePolicy = Nothing
		Dim TempPath As String() = MyParent.GetFileNameFromPath()
		Dim WebPath As String() = New String(1) {}
		' DeviceType selects two adjacent entries in the parent's download list; DeviceType 4, for
		' example, uses entries 4 and 5.
		WebPath(0) = MyParent._DownloadPathes(DeviceType)
		WebPath(1) = MyParent._DownloadPathes(DeviceType + 1)
		Dim Counter As Integer = 0
		' When the connected device is new, Counter picks the second entry of the pair and the
		' second temp file name; otherwise it picks the first of each.
		If MyParent._ConnectedDevice.IsNewDevice Then
			Counter = 1
		End If
		Try
			Dim Dateiname As String
			' Adds the folder with or without a separator, so a temp path "C:\Temp\" becomes
			' "C:\Temp\relax_update\".
			If FilePath(Counter).Substring(FilePath(Counter).Length - 1) = "\" Then
				FilePath(Counter) &= "relax_update\"
			Else
				FilePath(Counter) &= "\relax_update\"
			End If
			If Not IO.Directory.Exists(FilePath(Counter)) Then
				IO.Directory.CreateDirectory(FilePath(Counter))
				MyParent._Report.Append(" - temporary folder created" & vbNewLine)
			End If
			FilePath(Counter) &= TempPath(Counter) & ".zip"
			' Leftover zip and prg files from an earlier run are deleted before the new download
			' is written and unpacked.
			If IO.File.Exists(FilePath(Counter)) Then
				IO.File.Delete(FilePath(Counter))
				MyParent._Report.Append(" - old zip file found, file deleted" & vbNewLine)
			End If
			' Replace swaps every ".zip" in the path, not only the ending.
			Dateiname = FilePath(Counter).Replace(".zip", ".prg")
			If IO.File.Exists(Dateiname) Then
				IO.File.Delete(Dateiname)
				MyParent._Report.Append(" - old prg file found, file deleted" & vbNewLine)
			End If
			MNMessage.txtLabel.Text = " - loading update data ..."
			MNMessage.txtLabel.SelectionStart = MNMessage.txtLabel.Text.Length
			MNMessage.Text = "Update Information"
			System.Media.SystemSounds.Asterisk.Play()
			MNMessage.Show()
			MNMessage.Refresh()
			Application.DoEvents()
			StopUhrStarten(1, 2)
			PresentPath = WebPath(Counter)
			wRequest = WebRequest.Create(WebPath(Counter))
			Policy = New Cache.RequestCachePolicy(Cache.RequestCacheLevel.BypassCache)
			wRequest.CachePolicy = Policy
			wRequest.Credentials = CredentialCache.DefaultNetworkCredentials
			wRequest.Proxy = WebRequest.GetSystemWebProxy
			wRequest.Proxy.Credentials = CredentialCache.DefaultNetworkCredentials
			wRequest.UseDefaultCredentials = True
			wRequest.ContentType = "application/octet-stream"
			wResponse = wRequest.GetResponse
			MyParent.ProgressBar1.Value = 0
			MyParent.ProgressBar1.Visible = True
			' An HTTP response without a length reports -1, and Maximum then keeps its previous
			' value. CInt raises OverflowException for lengths above Integer.MaxValue, which ends
			' in the catch block and a False result.
			If wResponse.ContentLength > 0 Then MyParent.ProgressBar1.Maximum = CInt(wResponse.ContentLength)
			Using fs As New IO.FileStream(FilePath(Counter), IO.FileMode.Create)
				Dim br As New IO.BinaryReader(wResponse.GetResponseStream)
				Dim bw As New IO.BinaryWriter(fs)
				Do
					' read the file in chunks of 1KB 1024
					ByteCounter = br.Read(buffer, 0, 1024)
					' The final Read returns 0 and writes nothing, which is what ends the loop;
					' Math.Min stops the bar from passing Maximum when the length was unknown or
					' smaller than the data.
					bw.Write(buffer, 0, ByteCounter)
					MyParent.ProgressBar1.Value = Math.Min(MyParent.ProgressBar1.Value + ByteCounter, MyParent.ProgressBar1.Maximum)
				Loop While ByteCounter <> 0
			End Using
			Using ZP As New clsZIP
				ZP.Set_My_Parent = MyParent
				' A failed unzip becomes an IOException, so it takes the same catch path as a
				' failed download: logging, then a False result.
				If Not ZP.UnZip(FilePath(Counter)) Then Throw New IO.IOException("unzip of " & FilePath(Counter) & " failed")
			End Using
			wResponse.Close()
			wRequest.Abort()
			StopUhrBeenden()
			MNMessage.Hide()
			FilePath(Counter) = FilePath(Counter).Replace(".zip", ".prg")
			MyParent._Report.Append(" - download completed" & vbNewLine)
			Return True
		Catch ex As Exception
			WriteError("Sub GetHTTPZip, PresentPath = " & PresentPath, ex)
			If wResponse IsNot Nothing Then wResponse.Close()
			' ReDim without Preserve gives the caller a fresh array of two Nothing entries,
			' discarding both temp paths.
			ReDim FilePath(1)
			StopUhrBeenden()
			MyParent._Report.Append(" - download of " & WebPath(Counter) & " not possible" & vbNewLine)
			MyParent.lblInfo.Text = WebPath(Counter) & " not found!"
		Finally
			buffer = Nothing
			If MyParent._WartenFenster IsNot Nothing Then
				If Not MyParent._WartenFenster.IsDisposed Then
					MyParent._WartenFenster.Close()
				End If
			End If
			MyParent.ProgressBar1.Visible = False
			Application.UseWaitCursor = False
		End Try
		' Reached only after the catch block, because the success path has already returned.
		MNMessage.Hide()
		Return False
	End Function

	Private Sub StopUhrStarten(Image As Integer, Sekunden As Double)
		StopUhr = New clsStopwatch(Image, Sekunden)
		StopUhr.Set_My_Parent = MyParent
		StopUhr.StartWatch()
	End Sub

	''' <summary>
	''' Stops and disposes the stopwatch once and then clears the field, so a second call does
	''' nothing; errors are logged and also written to the parent's report.
	''' </summary>
	Private Sub StopUhrBeenden()
		Try
			If StopUhr IsNot Nothing Then
				If Not StopUhr.Is_Disposed Then
					StopUhr.StopWatch()
					StopUhr.Dispose()
					StopUhr = Nothing
				End If
			End If
		Catch ex As Exception
			WriteError("Sub StopUhrBeenden", ex)
            MyParent._Report.Append(" - error in clsInternet, Sub StopUhrBeenden : " + vbNewLine)
            MyParent._Report.Append(ex.ToString + vbNewLine)
		End Try
	End Sub

#End Region

#Region "Functions"

	Friend Function Is_Internet_Configured() As Boolean
		' Each of these functions tests the bits of one InternetStatus member against the value
		' stored by CheckConnection and never refreshes that value.
		Return ((InternetStatus And frmReflectometer.InternetStatus.INTERNET_CONNECTION_CONFIGURED) <> 0)
	End Function

	Friend Function Is_Internet_Connnected_Via_LAN() As Boolean
		Return ((InternetStatus And frmReflectometer.InternetStatus.INTERNET_CONNECTION_LAN) <> 0)
	End Function

	Friend Function Is_Internet_Connnected_Via_Modem() As Boolean
		Return ((InternetStatus And frmReflectometer.InternetStatus.INTERNET_CONNECTION_MODEM) <> 0)
	End Function

	Friend Function Is_Internet_Connnected_Via_Proxy() As Boolean
		Return ((InternetStatus And frmReflectometer.InternetStatus.INTERNET_CONNECTION_PROXY) <> 0)
	End Function

	Friend Function Is_Internet_Offline() As Boolean
		Return ((InternetStatus And frmReflectometer.InternetStatus.INTERNET_CONNECTION_OFFLINE) <> 0)
	End Function

	Friend Function Is_Internet_Modem_Busy() As Boolean
		Return ((InternetStatus And frmReflectometer.InternetStatus.INTERNET_CONNECTION_MODEM_BUSY) <> 0)
	End Function

	Friend Function Is_Internet_Connnected_Via_RAS() As Boolean
		Return ((InternetStatus And frmReflectometer.InternetStatus.INTERNET_RAS_INSTALLED) <> 0)
	End Function

#End Region

End Class
