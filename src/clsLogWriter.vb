''' <summary>
''' Writes messages to the Windows Application event log under the source "Relax_Update". Assigning
''' Set_My_Parent runs InitializeEventLog, which registers the source if needed and opens the
''' EventLog object. Until then Logbuch is Nothing and WriteLog writes nothing. WriteLog drops blank
''' messages and passes the rest to WriteLogEntry, which maps a number from 0 to 4 to an entry type.
''' </summary>
<Serializable()>
Friend Class clsLogWriter
    Implements IMN_Class

#Region "Variables"

    Private disposed As Boolean
    Private MyParent As frmReflectometer
    ''' <summary>
    ''' Marked NonSerialized, so a deserialized instance has Nothing here and writes nothing until
    ''' Set_My_Parent runs again.
    ''' </summary>
    <NonSerialized()> Private Logbuch As EventLog    'Das Ereignisprotokoll, in das geschrieben wird
    Private ClassName As String

#End Region

#Region "Properties"

    Friend ReadOnly Property Is_Disposed As Boolean Implements IMN_ALL.Is_Disposed
        Get
            Return disposed
        End Get
    End Property

    Friend WriteOnly Property Set_My_Parent As frmReflectometer Implements IMN_Class.set_My_Parent
        Set(value As frmReflectometer)
            MyParent = value
            ' Each assignment builds a new EventLog, so the parent has to be set before anything
            ' is logged.
            InitializeEventLog()
        End Set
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
                    CleanUp()
                    disposed = True
                End If
                ' Release the unmanaged resource.
                disposed = True
                ' Note that this is not thread safe.
            End If
        Catch
        End Try
    End Sub

    'Implement IDisposable.
    Friend Overloads Sub Dispose() Implements IMN_ALL.Dispose
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch
        End Try
    End Sub

#End Region

#Region "New"

    Friend Sub New()
        disposed = False
        MyParent = Nothing
        Logbuch = Nothing
        ClassName = "clsLogWriter"
    End Sub

#End Region

#Region "MNALL"

    Private Sub CleanUp() Implements IMN_ALL.CleanUp
        'Ereignisprotokoll löschen
        Try
            If Logbuch IsNot Nothing Then
                Logbuch.Close()
                Logbuch.Dispose()
                Logbuch = Nothing
            End If
            ' Sets disposed back to False, but Dispose(Boolean) sets it to True right after
            ' CleanUp returns.
            disposed = False
            ClassName = String.Empty
            ClassName = Nothing
            MyParent = Nothing
        Catch
        End Try
    End Sub

    Private Sub WriteError(Caller As String, e As Exception) Implements IMN_ALL.WriteError
        Try
            Dim Text As String = "Class " & ClassName & ", " & Caller & vbNewLine & e.ToString
            MyParent.WriteErrorM(Text, e)
        Catch
        End Try
    End Sub

#End Region

#Region "Tasks"

    Friend Sub WriteLog(Message As String, type As Integer, id As Integer)
        Try
            ' Blank and whitespace-only messages are skipped; a Nothing message makes Trim throw,
            ' and the catch block reports that through the parent's My_Error.
            If Message.Trim <> String.Empty Then
                WriteLogEntry(Message, type, id)
            End If
        Catch ex As Exception
            Dim Fehler As String = "clsMessageWriter, Sub WriteLog, Message = " & Message & vbNewLine
            Fehler &= ex.ToString & vbNewLine
            MyParent.My_Error(Fehler)
        End Try
    End Sub

    Private Sub InitializeEventLog()
        Try
            'Das Ereignisprotokoll erzeugen, so nicht vorhanden
            If System.Diagnostics.EventLog.Exists("Application") Then
                ' CreateEventSource needs administrative rights; if this block throws, the catch
                ' reports through My_Error, Logbuch stays Nothing, and later writes do nothing.
                If Not EventLog.SourceExists("Relax_Update") Then
                    EventLog.CreateEventSource("Relax_Update", "Application")
                End If
            Else
                ' When the Application log is missing, CreateEventSource creates it together with
                ' the source.
                EventLog.CreateEventSource("Relax_Update", "Application")
            End If    'Applikation vorhanden
            Logbuch = New EventLog
            Logbuch.Source = "Relax_Update"
            Logbuch.Log = "Application"
        Catch ex As Exception
            Dim Fehler As String = "clsMessageWriter, Sub InitializeEventLog" & vbNewLine
            Fehler &= ex.ToString & vbNewLine
            MyParent.My_Error(Fehler)
        End Try
    End Sub

    Private Sub WriteLogEntry(Entry As String, Symbol As Integer, ID As Integer)
        Try
            If Logbuch IsNot Nothing Then
                Dim Entrytype(4) As EventLogEntryType
                'Aufzählung der Ereignisse    
                Entrytype(0) = EventLogEntryType.Error
                Entrytype(1) = EventLogEntryType.FailureAudit
                Entrytype(2) = EventLogEntryType.Information
                Entrytype(3) = EventLogEntryType.SuccessAudit
                Entrytype(4) = EventLogEntryType.Warning
                ' Numbers outside 0 to 4 fall back to Information; type 7, for example, becomes 2
                ' and gives an Information entry, while type 0 gives an Error entry.
                If Symbol < 0 Or Symbol > 4 Then
                    Symbol = 2
                End If
                ' Any exception from WriteEntry, such as one for an event ID outside 0 to 65535,
                ' is swallowed without a report.
                Logbuch.WriteEntry(Entry, Entrytype(Symbol), ID)
            End If
        Catch ex As Exception
        End Try
    End Sub

#End Region

End Class
