''' <summary>
''' Shows a waiting window with one of two pictures, chosen by the number passed to the constructor.
''' Errors go to the parent frmReflectometer given through Set_My_Parent.
''' </summary>
<Serializable()> _
Friend Class frmWarten
    Implements IMN_Form
    ''' <summary>
    ''' 0 selects pctonotebook and 1 selects wwwtonotebook; any other value, such as 5, falls back
    ''' to pctonotebook.
    ''' </summary>
    Private Bild As Integer = 0
    Private MyParent As frmReflectometer = Nothing

    Friend WriteOnly Property Set_My_Parent() As frmReflectometer
        Set(ByVal value As frmReflectometer)
            MyParent = value
        End Set
    End Property
    Private ClassName As String = "frmWarten"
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

    Private Sub CleanUp() Implements IMN_Form.CleanUp
        MyParent = Nothing
        ClassName = String.Empty
        ClassName = Nothing
        ' Disposes the image that LoadImage assigned, so it expects the form to have loaded first.
        PictureBox1.Image.Dispose()
        Bild = Nothing
    End Sub

    Private Sub WriteError(ByVal Caller As String, ByVal e As System.Exception) Implements IMN_Form.WriteError
        Try
            ' For Caller "Sub LoadImage", this gives "Form frmWarten, Sub LoadImage : ", followed
            ' by a new line and the exception text.
            Dim Fehler As String = "Form " + ClassName + ", " + Caller + " : "
            If e Is Nothing = False Then
                Fehler += vbNewLine + e.ToString
            End If
            ' If MyParent was never set, this call fails, and the Catch below drops the error
            ' silently.
            MyParent.WriteErrorM(Fehler, e)
        Catch ex As Exception
        End Try
    End Sub

    Public Sub New()

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()

    End Sub

    Friend Sub New(ByVal Bildnummer As Integer)

        ' Dieser Aufruf ist für den Designer erforderlich.
        InitializeComponent()
        Bild = Bildnummer
        ' Fügen Sie Initialisierungen nach dem InitializeComponent()-Aufruf hinzu.

    End Sub

    Private Sub frmWarten_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Try
            ' The fixed size of 410 by 305 is applied on every load.
            Me.Width = 410
            Me.Height = 305
            Me.Text = " .... "
            LoadImage()
        Catch ex As Exception
            Me.WriteError("Sub frmWarten_Load", ex)
        End Try
    End Sub

    Private Sub LoadImage()
        Try
            Select Case Bild
                Case 0
                    PictureBox1.Image = My.Resources.pctonotebook
                Case 1
                    PictureBox1.Image = My.Resources.wwwtonotebook
                Case Else
                    PictureBox1.Image = My.Resources.pctonotebook
            End Select
        Catch ex As Exception
            Me.WriteError("Sub LoadImage", ex)
        End Try
    End Sub
End Class
