''' <summary>
''' Shows a standard message box that stays above other windows by giving it a temporary 1x1 owner
''' form with TopMost set. Each Show overload fills the arguments it lacks from stored defaults and
''' passes everything to ShowBox, which returns the user's DialogResult. The defaults are the OK
''' button, an empty title, the Information icon set by the constructor and the first button as
''' default. The owner form lives for a single call inside a Using block. Errors go to the parent
''' form through WriteError, and that parent can be assigned only through an IMN_Class reference
''' because Set_My_Parent is Private.
''' </summary>
<Serializable()> _
Friend Class clsTopMostMessageBox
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
    ''' CleanUp runs only on the first call with disposing True. Calls from the finalizer or repeat
    ''' calls just leave the flag True.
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

    'Parent
    Private MyParent As frmReflectometer = Nothing
    Private dButtons As MessageBoxButtons = MessageBoxButtons.OK
    Private dTitle As String = String.Empty
    Private dIcon As MessageBoxIcon = MessageBoxIcon.None
    Private MyDefaultButton As MessageBoxDefaultButton = MessageBoxDefaultButton.Button1
    Private ClassName As String = "clsTopMostMessageBox"

    Friend ReadOnly Property Is_Disposed() As Boolean Implements IMN_Class.Is_Disposed
        Get
            Return Me.disposed
        End Get
    End Property

    Private WriteOnly Property Set_My_Parent() As frmReflectometer Implements IMN_Class.Set_My_Parent
        Set(ByVal value As frmReflectometer)
            MyParent = value
        End Set
    End Property

    Friend ReadOnly Property Class_Name() As String Implements IMN_Class.Class_Name
        Get
            Return Me.ClassName
        End Get
    End Property

    ''' <summary>
    ''' The Show overloads still read these fields, so an instance used after disposal shows OK
    ''' buttons with no icon instead of the Information icon. dTitle is not reset here.
    ''' </summary>
    Private Sub CleanUp() Implements IMN_Class.CleanUp
        Try
            ' Alle Properties auf Standardwerte zurückstellen .
            ClassName = String.Empty
            ClassName = Nothing
            MyParent = Nothing
            dButtons = MessageBoxButtons.OK
            dIcon = MessageBoxIcon.None
            MyDefaultButton = MessageBoxDefaultButton.Button1


        Catch ex As Exception
            WriteError("Sub CleanUP", ex)

        Finally
        End Try
    End Sub

    Private Sub WriteError(ByVal Caller As String, ByVal e As Exception) Implements IMN_Class.WriteError
        Try
            Dim Meldung As String = "Class " & Me.ClassName & ", " & Caller & Chr(13) & Chr(10) & e.ToString
            ' If MyParent was never set, this throws and the empty Catch drops the report.
            MyParent.WriteErrorM(Meldung, e)


        Catch ex As Exception

        Finally
        End Try
    End Sub


#End Region

    Friend Sub New()
        dButtons = MessageBoxButtons.OK
        ' This replaces the field default of None, so boxes shown with fewer than four arguments
        ' carry the Information icon.
        dIcon = MessageBoxIcon.Information
        MyDefaultButton = MessageBoxDefaultButton.Button1

    End Sub

    Friend Function Show(ByVal Message As String) As DialogResult
        Return ShowBox(Message, dTitle, dButtons, dIcon, MyDefaultButton)
    End Function

    Friend Function Show(ByVal Message As String, ByVal Title As String) As DialogResult
        Return ShowBox(Message, Title, dButtons, dIcon, MyDefaultButton)
    End Function

    Friend Function Show(ByVal Message As String, ByVal Title As String, ByVal Buttons As MessageBoxButtons) As DialogResult
        Return ShowBox(Message, Title, Buttons, dIcon, MyDefaultButton)
    End Function

    Friend Function Show(ByVal Message As String, ByVal Title As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon) As DialogResult
        Return ShowBox(Message, Title, Buttons, Icon, MyDefaultButton)
    End Function

    Friend Function Show(ByVal Message As String, ByVal Title As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon, ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As DialogResult
        Return ShowBox(Message, Title, Buttons, Icon, defaultButton)
    End Function


    Private Function ShowBox(ByVal Meldung As String, ByVal Title As String, ByVal Buttons As MessageBoxButtons, ByVal Icon As MessageBoxIcon, ByVal defaultButton As System.Windows.Forms.MessageBoxDefaultButton) As DialogResult
        ' Result stays None if anything in the Try throws, so callers receive None instead of an
        ' exception.
        Dim Result As DialogResult = DialogResult.None
        Try
            ' The Using block disposes the helper form as soon as MessageBox.Show returns, which
            ' happens once the user closes the box.
            Using newFrm As New Form()
                ' This tiny form, placed by hand from the virtual screen bounds, serves only as
                ' the owner. It is shown and made TopMost before the box opens, so the modal box
                ' it owns appears above other windows.
                newFrm.Size = New Size(1, 1)
                newFrm.StartPosition = FormStartPosition.Manual
                Dim rect As Rectangle = SystemInformation.VirtualScreen
                newFrm.Location = New Point(rect.Bottom + 10, rect.Right + 10)
                newFrm.Show()
                newFrm.Focus()
                newFrm.BringToFront()
                newFrm.TopMost = True
                Result = MessageBox.Show(newFrm, Meldung, Title, Buttons, Icon, defaultButton)

            End Using
        Catch ex As Exception
            WriteError("Function ShowBox, Message = " & Meldung & ", Title = " & Title, ex)

        Finally
        End Try
        Return Result

    End Function


End Class
