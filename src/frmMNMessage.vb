''' <summary>
''' Shows a message in a form owned by a reflectometer parent form, which must be set before errors
''' can be reported because all error text goes to its WriteErrorM. While the form is locked, every
''' close request is cancelled with an exclamation sound. The button only hides the form, so the
''' same instance can be shown again. CleanUp releases the lock, the parent and the name.
''' </summary>
<System.Serializable()> _
Friend Class frmMNMessage
    Implements IMN_Form

    Private MyParent As frmReflectometer = Nothing
    Friend WriteOnly Property Set_My_Parent() As frmReflectometer
        Set(ByVal val As frmReflectometer)
            MyParent = val
        End Set
    End Property
    Private Gesperrt As Boolean = False
    Friend Property IsLocked() As Boolean
        Get
            Return Gesperrt
        End Get
        Set(ByVal val As Boolean)
            Gesperrt = val
        End Set
    End Property
    Private ClassName As String = "frmMNMessage"
    Friend ReadOnly Property Class_Name() As String Implements IMN_Form.Class_Name
        Get
            Return ClassName
        End Get
    End Property
    Friend ReadOnly Property Is_Disposed() As Boolean Implements IMN_ALL.Is_Disposed
        Get
            Return IsDisposed
        End Get
    End Property

    Private Sub CleanUp() Implements IMN_ALL.CleanUp
        Gesperrt = False
        MyParent = Nothing
        ClassName = String.Empty : ClassName = Nothing
    End Sub
    Private Sub frmMNMessage_FormClosing( _
    ByVal sender As Object, _
    ByVal e As System.Windows.Forms.FormClosingEventArgs) _
    Handles Me.FormClosing
        Try
            If Me.IsDisposed Then Exit Sub
            ' Locking also cancels calls to Close from code until IsLocked is set back to False.
            If Me.Gesperrt Then
                System.Media.SystemSounds.Exclamation.Play()
                e.Cancel = True
            End If
        Catch ex As Exception
            WriteError("Sub frmMNMessage_FormClosing", ex)
        End Try
    End Sub
    Private Sub WriteError(ByVal Caller As String, ByVal e As Exception) Implements IMN_ALL.WriteError
        Try
            ' For example: "Form frmMNMessage, Sub frmMNMessage_FormClosing : " followed by a new
            ' line and the exception text.
            Dim txt As String = "Form " & ClassName & ", " & Caller & " : "
            If Not e Is Nothing Then
                txt &= vbNewLine & e.ToString
            End If
            ' With no parent set, this throws and the error is silently dropped.
            MyParent.WriteErrorM(txt, e)
        Catch ex As Exception
        End Try
    End Sub

    Friend Sub New()
        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
    End Sub
    Private Sub frmMNMessage_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        ' Overrides the designer size each time the form first loads.
        Me.Width = 600
        Me.Height = 155
    End Sub
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Hide()
    End Sub

End Class
