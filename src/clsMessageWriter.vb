' Writes timestamped entries to an error log and a message log under the application startup
' folder, and reads text or binary files. The constructor builds both log paths and creates their
' folders, keeping any failure in NewReport until Set_My_Parent hands it to the parent's _Report.
' After that, catch blocks report through MyParent, so Set_My_Parent is expected before any other
' call. Write_Error and WriteMessage format an entry and pass it to SaveTextFile, which opens the
' file anew on every call. The read and write paths share the FiStr, StrWR and StrRD fields, and
' CleanUp releases them.
Imports System
Imports System.IO
Imports System.Windows.Forms

<Serializable()> Friend Class clsMessageWriter
    Implements IMN_Class, IDisposable

#Region "    ***   private Fields   ***"

    Private disposed As Boolean = False

    ''' <summary>
    ''' Stays Nothing until Set_My_Parent is assigned, and CleanUp sets it back to Nothing.
    ''' </summary>
    Private MyParent As frmReflectometer = Nothing
    ''' <summary>
    ''' Holds the folder path while the constructor runs, then the full file path, for example
    ''' startup folder plus "\errorlog\error.log".
    ''' </summary>
    Private ErrorLogPath As String = String.Empty
    Private MessageLogPath As String = String.Empty
    ''' <summary>
    ''' The streams live in fields so that CleanUp can still dispose one left open when a read or
    ''' write throws before its own Close.
    ''' </summary>
    Private StrWR As StreamWriter = Nothing
    Private StrRD As StreamReader = Nothing
    <NonSerialized()> Private FiStr As FileStream = Nothing
    ''' <summary>
    ''' Errors of Sub New, which runs before the parent is known; Set_My_Parent hands them on.
    ''' </summary>
    Private NewReport As New System.Text.StringBuilder

    Private ClassName As String = "clsMessageWriter"

#End Region
#Region "    ***   private Properties   ***"
#End Region

#Region "    ***   wProperties   ***"

    WriteOnly Property Set_My_Parent As frmReflectometer Implements IMN_Class.Set_My_Parent
        Set(ByVal value As frmReflectometer)
            MyParent = value
            ' NewReport is never cleared, so setting the parent a second time appends the same
            ' constructor errors again.
            MyParent._Report.Append(NewReport.ToString)
        End Set
    End Property

    ''' <summary>
    ''' Passing an empty path makes WriteMessage choose MessageLogPath.
    ''' </summary>
    WriteOnly Property SaveMessage As String
        Set(ByVal value As String)
            WriteMessage(value, String.Empty)
        End Set
    End Property

#End Region
#Region "    ***   rProperties   ***"

    ReadOnly Property Is_Disposed As Boolean Implements IMN_ALL.Is_Disposed
        Get
            Return Me.disposed
        End Get
    End Property

    ReadOnly Property Class_Name As String Implements IMN_ALL.Class_Name
        Get
            Return Me.ClassName
        End Get
    End Property

#End Region
#Region "    ***   Public Methods   ***"

    Private Sub CleanUp() Implements IMN_ALL.CleanUp
        Try
            If Not StrWR Is Nothing Then
                StrWR.Dispose()
                StrWR = Nothing
            End If

            If Not StrRD Is Nothing Then
                StrRD.Dispose()
                StrRD = Nothing
            End If

            If Not FiStr Is Nothing Then
                FiStr.Dispose()
                FiStr = Nothing
            End If

            ' From here on, Class_Name returns Nothing.
            ClassName = String.Empty : ClassName = Nothing
            MyParent = Nothing

            ErrorLogPath = String.Empty : MessageLogPath = String.Empty
            ErrorLogPath = Nothing : MessageLogPath = Nothing

        Catch ex As Exception
            MyParent._Report.Append(" - error in clsMessageWriter, Sub Cleanup : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' CleanUp runs at most once, and only when disposing is True, but disposed becomes True either
    ''' way.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If Not Me.disposed Then
                If disposing Then : Me.CleanUp()
                End If
            End If
            Me.disposed = True
        Catch ex As Exception
            MyParent._Report.Append(" - error in clsMessageWriter, Overridable Overloads Sub Dispose : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
    End Sub

    Friend Overloads Sub Dispose() Implements System.IDisposable.Dispose
        Try
            Me.Dispose(True)
            System.GC.SuppressFinalize(Me)

        Catch ex As Exception
            MyParent._Report.Append(" - error in clsMessageWriter, Overloads Sub Dispose : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' Prefixes the class name and caller to the exception text and passes both to the parent's
    ''' WriteErrorM. Any exception there is swallowed, so reporting an error never throws back into
    ''' the caller.
    ''' </summary>
    Private Sub WriteError(ByVal Caller As String, ByVal e As Exception) Implements IMN_ALL.WriteError
        Try
            Dim Er As String = "Class " & ClassName & ", " & Caller & vbCrLf & e.ToString
            MyParent.WriteErrorM(Er, e)
        Catch ex As Exception

        End Try
    End Sub

#End Region
#Region "    ***   Private Methods   ***"
#End Region
#Region "    ***   Friend Methods   ***"

    Friend Sub New()
        ' Each folder is created in its own Try, so a failure on the error-log folder still lets
        ' the message-log folder be created.
        Try
            ErrorLogPath = Application.StartupPath & "\errorlog"
            MessageLogPath = Application.StartupPath & "\updatelog"
            Try
                If Not Directory.Exists(ErrorLogPath) Then
                    Directory.CreateDirectory(ErrorLogPath)
                End If
            Catch ex As Exception
                NewReport.Append(" - error in clsMessageWriter, Sub New : " & vbCrLf)
                NewReport.Append(ex.ToString & vbCrLf)
            End Try
            Try
                If Not Directory.Exists(MessageLogPath) Then
                    Directory.CreateDirectory(MessageLogPath)
                End If
            Catch ex As Exception
                NewReport.Append(" - error in clsMessageWriter, Sub New : " & vbCrLf)
                NewReport.Append(ex.ToString & vbCrLf)
            End Try
            ' The file names are appended even if a folder could not be created; the later write
            ' then fails and reports through the parent.
            ErrorLogPath &= "\error.log"
            MessageLogPath &= "\relax_update.log"
        Catch ex As Exception
            NewReport.Append(" - error in clsMessageWriter, Sub New : " & vbCrLf)
            NewReport.Append(ex.ToString & vbCrLf)
        End Try
    End Sub

    ''' <summary>
    ''' An entry is " --- yyyy-MM-dd, HH:mm:ss", a line break, the text, then a blank line. The
    ''' function returns SaveTextFile's success flag, or False if building the entry throws.
    ''' </summary>
    Friend Function Write_Error(ByVal strError As String) As Boolean
        Try
            Dim Message As String = " --- " & GetDateString() & ", " & GetTimeString() & vbCrLf
            Message &= strError
            Message &= vbCrLf
            Message &= vbCrLf
            Return Me.SaveTextFile(Message, Me.ErrorLogPath, System.IO.FileMode.Append)

        Catch ex As Exception
            MyParent._Report.Append(" - error in clsMessageWriter, Sub WriteError : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
            Return False
        End Try
    End Function

    Friend Function WriteMessage(ByVal Message As String, ByVal Path As String) As Boolean
        Try
            Dim Msg As String = " --- " & GetDateString() & ", " & GetTimeString() & vbCrLf
            Msg &= Message
            Msg &= vbCrLf
            Msg &= vbCrLf
            ' In Visual Basic, a Nothing string also compares equal to String.Empty, so a null
            ' path likewise goes to the message log.
            If Path = String.Empty Then
                Return Me.SaveTextFile(Msg, MessageLogPath, System.IO.FileMode.Append)
            Else
                Return Me.SaveTextFile(Msg, Path, System.IO.FileMode.Append)
            End If
        Catch ex As Exception
            MyParent._Report.Append(" - error in clsMessageWriter, Function WriteMessage : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
            Return False
        End Try
    End Function

    Friend Function ReadTextFile(ByVal Path As String) As String
        Try
            ' FileShare.ReadWrite lets the file open while another handle is writing to it.
            Me.FiStr = New System.IO.FileStream(Path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
            ' Uses the same Encoding.Default that SaveTextFile writes with, so text round-trips
            ' between the two.
            Me.StrRD = New System.IO.StreamReader(Me.FiStr, System.Text.Encoding.Default)
            Dim res As String = Me.StrRD.ReadToEnd()
            Me.StrRD.Close() : Me.FiStr.Close()
            Me.StrRD.Dispose() : Me.FiStr.Dispose()
            Return res
        Catch ex As Exception
            MyParent._Report.Append(" - error in clsMessageWriter, Function ReadTextFile : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
        End Try
        ' Reached only after a failure. An empty string here cannot be told apart from an empty
        ' file.
        Return String.Empty
    End Function

    Friend Function ReadBinaryFile(ByVal Path As String) As Byte()
        Try
            If Not File.Exists(Path) Then
                ' A missing file yields a two-byte array of zeros, as a read failure does, rather
                ' than an empty array.
                Dim result0(1) As Byte : result0(0) = 0 : result0(1) = 0
                Return result0
            End If
            Using FStrIn As System.IO.FileStream = New System.IO.FileStream(Path, System.IO.FileMode.Open, System.IO.FileAccess.Read, System.IO.FileShare.ReadWrite)
                ' The reader's encoding affects only character reads; ReadBytes returns the raw
                ' bytes.
                Dim BinStrIn As System.IO.BinaryReader = New System.IO.BinaryReader(FStrIn, System.Text.Encoding.BigEndianUnicode)
                ' Reads the whole file in one call, so its length must fit in an Integer.
                Dim resb As Byte() = BinStrIn.ReadBytes(CInt(FStrIn.Length))
                Application.DoEvents() : Return resb
            End Using
        Catch ex As Exception
            MyParent._Report.Append(" - error in clsMessageWriter, Function ReadBinaryFile : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
            Dim result(1) As Byte : result(0) = 0 : result(1) = 0
            Return result
        End Try
    End Function

    Friend Function SaveTextFile(ByVal OutPut As String, ByVal Path As String, ByVal Mode As FileMode) As Boolean
        Try
            ' Append mode creates the file if it is missing and writes at its end, whereas Create
            ' would replace the file's contents.
            Me.FiStr = New FileStream(Path, Mode)
            Me.StrWR = New StreamWriter(Me.FiStr, System.Text.Encoding.Default)
            Me.StrWR.Write(OutPut)
            ' Closing the writer flushes its buffered text into the file before the stream is
            ' released.
            Me.StrWR.Close() : Me.FiStr.Close()
            Me.StrWR.Dispose() : Me.FiStr.Dispose()
            Return True
        Catch ex As Exception
            MyParent._Report.Append(" - error in clsMessageWriter, Function SaveTextFile : " & vbCrLf)
            MyParent._Report.Append(ex.ToString & vbCrLf)
            Return False
        End Try
    End Function
#End Region
#Region "    ***   Private Help Methods   ***"

    ''' <summary>
    ''' Uses local time. The date and time come from two separate reads of the clock.
    ''' </summary>
    Private Shared Function GetDateString() As String 'yyyy-MM-dd
        Return Format(DateTime.Now, "yyyy-MM-dd")
    End Function

    Private Shared Function GetTimeString() As String
        ' "HH" gives a 24-hour clock, so entries sort correctly within a day.
        Return Format(DateTime.Now, "HH:mm:ss")
    End Function

#End Region

End Class
