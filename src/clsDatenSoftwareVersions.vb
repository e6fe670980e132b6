''' <summary>
''' Holds a fixed table of 28 version strings, indexes 0 to 27, which the constructor fills once.
''' Entries without a version hold the text "not available" instead of Nothing. The table is a
''' Friend field, so callers read and change it directly. After Dispose, CleanUp has set it to
''' Nothing.
''' </summary>
<Serializable()>
Friend Class clsDatenSoftwareVersions
    Implements IMN_DataClass

#Region "Variables"

    Private ClassName As String
    Private disposed As Boolean
    ''' <summary>
    ''' A plain field, not a property: any code in the assembly can replace the array or its
    ''' entries, and indexing it after disposal throws a NullReferenceException.
    ''' </summary>
    Friend RelaxVersions() As String

#End Region

#Region "Properties"

    Friend ReadOnly Property Class_Name As String
        Get
            Return ClassName
        End Get
    End Property

    Friend ReadOnly Property Is_Disposed As Boolean
        Get
            Return disposed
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
                    Try
                        CleanUp()
                        disposed = True
                    Catch
                    End Try
                End If
                ' Release the unmanaged resource.
                disposed = True
                ' Note that this is not thread safe.
            End If
        Catch
        End Try
    End Sub

    'Implement IDisposable.
    Friend Overloads Sub Dispose() Implements System.IDisposable.Dispose
        Try
            Dispose(True)
            GC.SuppressFinalize(Me)
        Catch
        End Try
    End Sub

#End Region

#Region "New"

    Friend Sub New()
        ClassName = "clsDatenSoftwareVersions"
        disposed = False
        RelaxVersions = Nothing

        ' ReDim with upper bound 27 creates 28 elements, so index 28 or above raises
        ' IndexOutOfRangeException; this new array replaces the Nothing assigned just before.
        ReDim RelaxVersions(27)
        RelaxVersions(0) = "2.23"
        RelaxVersions(1) = "2.23"
        RelaxVersions(2) = "1.46"
        RelaxVersions(3) = "1.46"
        RelaxVersions(4) = "1.32"
        ' A missing version is stored as the literal "not available", at indexes 5, 7, 9 and
        ' others, so code that parses entries as numbers will meet this text.
        RelaxVersions(5) = "not available"
        RelaxVersions(6) = "1.42"
        RelaxVersions(7) = "not available"
        RelaxVersions(8) = "1.41"
        RelaxVersions(9) = "not available"
        RelaxVersions(10) = "1.57"
        RelaxVersions(11) = "not available"
        RelaxVersions(12) = "1.59"
        RelaxVersions(13) = "not available"
        RelaxVersions(14) = "1.59"
        RelaxVersions(15) = "not available"
        RelaxVersions(16) = "2.10"
        RelaxVersions(17) = "2.10"
        RelaxVersions(18) = "1.59"
        RelaxVersions(19) = "2.11"
        RelaxVersions(20) = "1.59"
        RelaxVersions(21) = "not available"
        RelaxVersions(22) = "1.8"
        RelaxVersions(23) = "2.12"
        RelaxVersions(24) = "1.59"
        RelaxVersions(25) = "2.20"
        RelaxVersions(26) = "not available"
        RelaxVersions(27) = "1.43"
    End Sub

#End Region

#Region "MNALL"

    ''' <summary>
    ''' Sets disposed before anything else, so Is_Disposed already reports True while the remaining
    ''' fields are being cleared.
    ''' </summary>
    Private Sub CleanUp() Implements IMN_DataClass.CleanUp
        disposed = True
        ClassName = String.Empty
        ClassName = Nothing

        RelaxVersions = Nothing
    End Sub

#End Region

End Class
