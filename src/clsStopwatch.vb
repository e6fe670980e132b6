''' <summary>
''' Delays the display of a wait window. A timer is armed with a period in milliseconds. On its
''' first tick, the parent form receives a new frmWarten built from the stored image number and
''' shows it centred, and then the object disposes itself. StopWatch cancels this early by stopping
''' the timer and disposing, so a watch stopped before the tick never shows the window. Disposal
''' clears the timer and the parent, so each instance fires at most once. Set_My_Parent must be
''' called before the tick.
''' </summary>
<Serializable()> _
Friend Class clsStopwatch
    Implements System.IDisposable
    Implements IMN_Class

#Region "Dispose "

    ' Flag: Wurde Dispose( bereits aufgerufen?
    Private disposed As Boolean = False

    Sub Finalize()
        ' Führt disposing() aus, wenn der Garbage Collector diesen Member abräumt.
        Dispose(False)
    End Sub

    ''' <summary>
    ''' CleanUp runs only when called with disposing True on the first call. A call from the
    ''' finalizer only sets the flag, and later calls do nothing because the flag is already True.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposed = False Then
                If disposing = True Then
                    ' Components erneut freigeben.
                    CleanUp()

                End If

            End If
            disposed = True
        Catch ex As Exception
            WriteError("Overridable Overloads Sub Dispose, disposing = " & disposing.ToString, ex)

        Finally
        End Try
    End Sub

    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Dies darf nicht ändern. Sub disposing(ByVal disposing As Boolean) bereinigt.
            Dispose(True)
            ' dieser Aufruf darf nicht den GC anweisen, Finalize() auszuführen.
            GC.SuppressFinalize(Me)
        Catch ex As Exception
            WriteError("Overloads Sub Dispose", ex)

        Finally
        End Try
    End Sub

#End Region

#Region "IMN_Class"

    Private ClassName As String
    Private WithEvents T As New Timer
    Private Interval As Double = 0
    Private Bild As Integer = 0
    Private MyParent As frmReflectometer = Nothing

    ''' <summary>
    ''' The timer is stopped and disposed before the field is set to Nothing, so no further tick can
    ''' arrive. StopWatch tests the Nothing value to return quietly after cleanup.
    ''' </summary>
    Private Sub CleanUp() Implements IMN_Class.CleanUp

        Try
            ' Alle Properties auf Standardwerte zurückstellen .
            ClassName = String.Empty
            ClassName = Nothing
            If T IsNot Nothing Then
                T.Stop()
                T.Enabled = False
                T.Dispose()
                T = Nothing
            End If
            Interval = 0

            ' VP-Form-Objekt freigeben
            MyParent = Nothing

        Catch ex As Exception

        Finally
        End Try
    End Sub

    Friend WriteOnly Property Set_My_Parent() As frmReflectometer Implements IMN_Class.Set_My_Parent
        Set(ByVal value As frmReflectometer)
            MyParent = value
        End Set
    End Property

    Friend ReadOnly Property Is_Disposed() As Boolean Implements IMN_Class.Is_Disposed
        Get
            Return Me.disposed
        End Get
    End Property

    Friend ReadOnly Property Class_Name() As String Implements IMN_Class.Class_Name
        Get
            Return Me.ClassName
        End Get
    End Property

    ''' <summary>
    ''' If no parent was set, this call throws and the empty Catch discards the report.
    ''' </summary>
    Private Sub WriteError(ByVal Caller As String, ByVal e As Exception) Implements IMN_Class.WriteError
        Try
            Dim Meldung As String = "Class " & Me.ClassName & ", " & Caller & Chr(13) & Chr(10) & e.ToString

            MyParent.WriteErrorM(Meldung, e)

        Catch ex As Exception

        Finally
        End Try
    End Sub

#End Region

    Friend Sub New(ByVal Image As Integer)
        Me.ClassName = "clsStopwatch"
        Me.Bild = Image
        Me.Interval = 3000    '3000ms = 3Sekunden
        Me.T.Interval = CInt(Me.Interval)
        Me.T.Enabled = False
    End Sub

    Friend Sub New(ByVal Image As Integer, ByVal Sekunden As Double)
        Me.ClassName = "clsStopwatch"
        Me.Bild = Image
        ' Seconds are converted to the timer period in milliseconds. For example, 2.5 gives 2500,
        ' which CInt hands to the timer.
        Me.Interval = Sekunden * 1000
        Me.T.Interval = CInt(Me.Interval)
        Me.T.Enabled = False
    End Sub

    Friend Sub StartWatch()
        Me.T.Enabled = True
        Me.T.Start()
    End Sub

    Friend Sub StopWatch()
        If Me.T IsNot Nothing Then
            Me.T.Stop()
            Me.T.Enabled = False
            Me.Dispose()

        End If
    End Sub

    ''' <summary>
    ''' Stopping and restarting the timer restarts the countdown, so the window appears one full
    ''' interval after the last reset.
    ''' </summary>
    Friend Sub ResetWatch()
        Me.T.Stop()
        Me.T.Start()
    End Sub

    Private Sub T_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles T.Tick
        Try
            Me.MyParent._WartenFenster = New frmWarten(Me.Bild)
            Me.MyParent._WartenFenster.StartPosition = FormStartPosition.CenterScreen
            Me.MyParent._WartenFenster.Show()
            Me.T.Enabled = False

        Catch ex As Exception
            Me.WriteError("Sub T_Tick", ex)

        Finally
        End Try
        ' This sits outside the Try, so the watch disposes itself even when showing the window
        ' failed. A second tick therefore cannot open another window.
        Me.Dispose()

    End Sub

End Class
