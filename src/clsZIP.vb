''' <summary>
''' Extracts an update package into the temp folder through the Windows Shell and keeps its own text
''' log in ULog.
''' </summary>
<Serializable()> Friend Class clsZIP
   Implements IMN_Class
   Private disposed As Boolean = False
   Private MyParent As frmReflectometer = Nothing
   ''' <summary>
   ''' Must be set before UnZip; WriteError reports through MyParent.
   ''' </summary>
   Friend WriteOnly Property Set_My_Parent() As frmReflectometer Implements IMN_Class.Set_My_Parent
      Set(ByVal value As frmReflectometer)
         MyParent = value
      End Set
   End Property
   Friend ReadOnly Property Is_Disposed() As Boolean Implements IMN_ALL.IS_Disposed
      Get
         Return Me.disposed
      End Get
   End Property

   Private ClassName As String = "clsZIP"
   Friend ReadOnly Property Class_Name() As String Implements IMN_ALL.Class_Name
      Get
         Return ClassName
      End Get
   End Property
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
               CleanUP()
               ' Release unmanaged resources. If disposing is false,
               ' only the following code is executed.
            End If
         End If
         disposed = True
      Catch ex As Exception
         WriteError("Overridable Overloads Sub Dispose, disposing = " & disposing.ToString, ex)
      End Try
   End Sub
   Friend Overloads Sub Dispose() Implements IMN_ALL.Dispose
      Try
         ' Call the overloaded Dispose method with 
         ' disposing set to true.
         Dispose(True) ' Dispose method and reclaiming memory.
         GC.SuppressFinalize(Me)
      Catch ex As Exception
         WriteError("Overloads Sub Dispose", ex)
      End Try
   End Sub

   ''' <summary>
   ''' Clears the log as well, so Get_Log_Text returns an empty string after Dispose.
   ''' </summary>
   Private Sub CleanUP() Implements IMN_ALL.CleanUp
      Try
         ClassName = String.Empty
         ClassName = Nothing
         MyParent = Nothing
         If ULog IsNot Nothing Then
            ULog.Clear()
            ULog = Nothing
         End If

      Catch ex As Exception
         WriteError("Sub CleanUP", ex)
      End Try
   End Sub
   ''' <summary>
   ''' Swallows failures while reporting, so the error paths here never throw again.
   ''' </summary>
   Private Overloads Sub WriteError(ByVal Caller As String, ByVal e As Exception) Implements IMN_ALL.WriteError
      Try
         Dim Message As String = String.Concat("Class ", ClassName, ", ", Caller, vbCrLf, e.ToString)
         MyParent.WriteErrorM(Message, e)
      Catch ex As Exception
      End Try
   End Sub
   Friend Sub New()
      ULog = Nothing
      _shell = Nothing
      disposed = False
      ' 1000 is only a starting capacity; the log grows as needed.
      ULog = New System.Text.StringBuilder(1000)
   End Sub
   Private ULog As System.Text.StringBuilder
   Friend ReadOnly Property Get_Log_Text() As String
      Get
         If ULog IsNot Nothing Then Return ULog.ToString Else Return String.Empty
      End Get
   End Property
   ''' <summary>
   ''' ShellCopy catches and logs its own errors; True here means that it copied the items.
   ''' </summary>
   Friend Function UnZip(ByVal zipFilePath As String) As Boolean
      Try
         ULog.Append(vbCrLf)
         ULog.Append(" - start Sub UnZip" & vbCrLf)
         System.Windows.Forms.Application.DoEvents()
         ' GetTempPath ends with a backslash, so plain concatenation gives a folder path ending in
         ' relax_update\.
         Dim decompressPath As String = String.Concat(System.IO.Path.GetTempPath(), "relax_update\")
         ULog.Append(" - set DecompressPath to " & decompressPath & vbCrLf)
         If Not ShellCopy(zipFilePath, decompressPath) Then Return False
         System.Windows.Forms.Application.DoEvents()
         ULog.Append(" - decompression suuccessfull" & vbCrLf)
         ULog.Append(" - end Sub UnZip" & vbCrLf)
         Return True
      Catch ex As Exception
         ULog.Append(" - error in UnZip, zipFileName = " & zipFilePath & vbCrLf)
         ULog.Append(ex.ToString() & vbCrLf)
         If ex.InnerException IsNot Nothing Then ULog.Append(ex.InnerException.ToString() & vbCrLf)
         If ex.GetBaseException IsNot Nothing Then ULog.Append(ex.GetBaseException.ToString() & vbCrLf)
         WriteError("Sub UnZip, zipFilePath = " & zipFilePath, ex)
         ULog.Append(" - error in Sub UnZip" & vbCrLf)
      End Try
      Return False
   End Function

   ''' <summary>
   ''' Created on first use and kept for later calls; FinalReleaseComObject below is never applied
   ''' to it.
   ''' </summary>
   Private _shell As Shell32ZipOnly.IShellDispatch
   ''' <summary>
   ''' Copies every item of the ZIP file to destination. The destination folder is not created here
   ''' and must already exist. Errors are logged and not passed on; the result tells whether the items
   ''' were copied.
   ''' </summary>
   Private Function ShellCopy(ByVal source As String, ByVal destination As String) As Boolean
      Dim Copied As Boolean = False
      Try
         ULog.Append(vbCrLf)
         ULog.Append(" - start Sub ShellCopy" & vbCrLf)
         ' Create the shell COM object.
         If _shell Is Nothing Then _shell = CType(CreateObject("Shell.Application", ""), Shell32ZipOnly.IShellDispatch)

         ' Open the destination folder.
         Dim objDestinationFolder As Shell32.Folder = _shell.[Namespace](destination)
         ' Open the ZIP folder.
         Dim objZipFolder As Shell32.Folder = _shell.[Namespace](source)
         ' Namespace returns Nothing for a path it cannot open, and this call then throws into the
         ' catch below.
         Dim objZipItems As Shell32.FolderItems = objZipFolder.Items()
         ULog.Append(" - try to copy " & source & " to " & destination & vbCrLf)
         ' Copy all files in the ZIP folder to the destination.
         objDestinationFolder.CopyHere(objZipItems, Nothing)
         Copied = True
         ULog.Append(" - copy successfull" & vbCrLf)
         ' Releases the three shell objects at once instead of waiting for the garbage collector.
         System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objZipItems)
         System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objZipFolder)
         System.Runtime.InteropServices.Marshal.FinalReleaseComObject(objDestinationFolder)
         ULog.Append(" - shell resources released" & vbCrLf)
      Catch ex As Exception
         ULog.Append(" - error in ShellCopy, source = " & source & ", destination = " & destination & vbCrLf)
         ULog.Append(ex.ToString() & vbCrLf)
         If ex.InnerException IsNot Nothing Then ULog.Append(ex.InnerException.ToString() & vbCrLf)
         If ex.GetBaseException IsNot Nothing Then ULog.Append(ex.GetBaseException.ToString() & vbCrLf)
         WriteError("Sub ShellCopy, source = " & source & ", destination = " & destination, ex)
         ULog.Append(" - error in Sub ShellCopy!!!" & vbCrLf)
      End Try
      ' Logged on both paths, as the catch does not rethrow.
      ULog.Append(" - end Sub ShellCopy" & vbCrLf)
      Return Copied
   End Function
End Class
