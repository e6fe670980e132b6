''' <summary>
''' Holds state about a device as two integer device numbers, a version number and three flags, all
''' reached through plain get/set properties with no checks. The constructor starts the integers at
''' -99 and the flags at False. Dispose(True) runs CleanUp once, guarded by the disposed flag, and
''' CleanUp resets every field. Because assigning Nothing to an Integer gives 0, the integers read 0
''' rather than -99 after cleanup.
''' </summary>
<Serializable()>
Friend Class clsDatenConnectedDevice
    Implements IMN_DataClass

#Region "Variables"

    Private ClassName As String
    ''' <summary>
    ''' Set by CleanUp and by Dispose; once True, Dispose(Boolean) skips CleanUp, so a second
    ''' Dispose call does nothing.
    ''' </summary>
    Private disposed As Boolean
    Private xNotUnique As Boolean
    Private xBinFileDevice As Integer
    Private xConnectedDevice As Integer
    Private xDeviceVersion As Integer
    Private xIsNeutralVersion As Boolean
    Private xIsNewDevice As Boolean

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

    ''' <summary>
    ''' Accepts any integer, including the starting value -99; nothing ties it to ConnectedDevice or
    ''' DeviceVersion.
    ''' </summary>
    Friend Property BinFileDevice As Integer
        Get
            Return xBinFileDevice
        End Get
        Set(value As Integer)
            xBinFileDevice = value
        End Set
    End Property

    Friend Property NotUnique As Boolean
        Get
            Return xNotUnique
        End Get
        Set(value As Boolean)
            xNotUnique = value
        End Set
    End Property

    Friend Property ConnectedDevice As Integer
        Get
            Return xConnectedDevice
        End Get
        Set(value As Integer)
            xConnectedDevice = value
        End Set
    End Property

    Friend Property DeviceVersion As Integer
        Get
            Return xDeviceVersion
        End Get
        Set(value As Integer)
            xDeviceVersion = value
        End Set
    End Property

    Friend Property IsNeutralVersion As Boolean
        Get
            Return xIsNeutralVersion
        End Get
        Set(value As Boolean)
            xIsNeutralVersion = value
        End Set
    End Property

    Friend Property IsNewDevice As Boolean
        Get
            Return xIsNewDevice
        End Get
        Set(value As Boolean)
            xIsNewDevice = value
        End Set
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
                    ' Any exception from CleanUp is swallowed here, and disposed is still set to
                    ' True a few lines below, so the object counts as disposed even if cleanup
                    ' stopped part way.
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
        ClassName = "clsDatenConnectedDevice"
        disposed = False
        xNotUnique = False
        ' The three integer fields start at -99 rather than 0, so unless a setter has written -99
        ' itself, that value means the field has not been assigned since construction.
        xBinFileDevice = -99
        xConnectedDevice = -99
        xDeviceVersion = -99
        xIsNeutralVersion = False
        xIsNewDevice = False
    End Sub

#End Region

#Region "MNALL"

    Private Sub CleanUp() Implements IMN_DataClass.CleanUp
        disposed = True
        ClassName = String.Empty
        ClassName = Nothing
        xNotUnique = False
        ' Nothing converts to 0 for Integer and to False for Boolean, so these lines zero the
        ' fields; only ClassName becomes Nothing, which Class_Name then returns.
        xDeviceVersion = Nothing
        xBinFileDevice = Nothing
        xConnectedDevice = Nothing
        xIsNeutralVersion = Nothing
        xIsNewDevice = Nothing
    End Sub

#End Region

End Class
