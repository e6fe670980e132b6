''' <summary>
''' One record per connected device. Being Serializable, every field is written out, including
''' ClassName and the disposed flag.
''' </summary>
<Serializable()> Class clsDatenDeviceInfo
    Implements IMN_DataClass, IDisposable

#Region "clsDatenDeviceInfo Variables"
    Private ClassName As String
    Private disposed As Boolean
    Private xIndex As Integer
    Private xDeviceType As Integer
    Private xCompanyName As String
    Private xDeviceName As String
    Private xReturnCode As String
#End Region ''CLASS VARIABLES



#Region "Common Public Props"

    ''' <summary>
    ''' Property: Class_Name as String 
    ''' Gets the name of the class.
    ''' </summary>
    ''' <value>The name of the class.</value>
    ''' <returns>the name of the class.</returns>
    ''' <remarks>
    ''' </remarks>
    Friend ReadOnly Property Class_Name() As String
        Get
            Class_Name = ClassName
        End Get
    End Property


    ''' <summary>
    ''' Property: Is_Disposed as Boolean 
    ''' True = disposed.
    ''' </summary>
    ''' <value>A flag indicating if this object has been disposed.</value>
    ''' <returns>True = disposed.</returns>
    ''' <remarks>
    ''' </remarks>
    Friend ReadOnly Property Is_Disposed() As Boolean
        Get
            Is_Disposed = disposed
        End Get
    End Property


#End Region '' COMMON PROPS


#Region "clsDatenDeviceInfo Public Props"


    ''' <summary>
    ''' Holds -99 from construction until a caller sets it.
    ''' </summary>
    Friend Property Index() As Integer
        Get
            Index = xIndex
        End Get
        Set(ByVal Value As Integer)
            xIndex = Value
        End Set
    End Property


    ''' <summary>
    ''' Gets or sets the type of the device as in Value list so as
    ''' to distinguish betweem pctonette, relax, iec, Q-Line etc.
    ''' </summary>
    ''' <value>The type of the device as in Value list so as
    ''' to distinguish betweem pctonette, relax, iec, Q-Line etc.</value>
    ''' <returns>the type of device.</returns>
    ''' <remarks>
    ''' </remarks>
    Friend Property DeviceType() As Integer
        Get
            DeviceType = xDeviceType
        End Get
        Set(ByVal Value As Integer)
            xDeviceType = Value
        End Set
    End Property


    ''' <summary>
    ''' Property: ReturnCode as String 
    ''' Gets or sets the return code.
    ''' </summary>
    ''' <value>The return code.</value>
    ''' <returns>the return code.</returns>
    ''' <remarks>
    ''' </remarks>
    Friend Property ReturnCode() As String
        Get
            ReturnCode = xReturnCode
        End Get
        Set(ByVal Value As String)
            xReturnCode = Value
        End Set
    End Property


    ''' <summary>
    ''' Property: CompanyName as String 
    ''' Gets or sets the company name.
    ''' </summary>
    ''' <value>The company name.</value>
    ''' <returns>the company name.</returns>
    ''' <remarks>
    ''' </remarks>
    Friend Property CompanyName() As String
        Get
            CompanyName = xCompanyName
        End Get
        Set(ByVal Value As String)
            xCompanyName = Value
        End Set
    End Property


    ''' <summary>
    ''' Property: DeviceName as String 
    ''' Gets or sets the Device name.
    ''' </summary>
    ''' <value>The Device name.</value>
    ''' <returns>the Device name.</returns>
    ''' <remarks>
    ''' </remarks>
    Friend Property DeviceName() As String
        Get
            DeviceName = xDeviceName
        End Get
        Set(ByVal Value As String)
            xDeviceName = Value
        End Set
    End Property


#End Region ' CLASS PROPS

#Region "Public Methods"

    ''' <summary>
    ''' Releases all the resources used by the object
    ''' </summary>
    ''' <remarks>
    ''' Call Dispose when you are finished using the object. 
    ''' </remarks>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        ' Failures are swallowed, so Dispose never passes an exception to the caller.
        Try
            ' Check to see if Dispose has already been called. 
            If Not Me.disposed Then
                ' If disposing is true, dispose all managed resources. 
                If disposing Then
                    ' Release managed resources.
                    Try
                        CleanUp()
                        disposed = True
                    Catch ex As Exception
                    End Try
                End If
            End If
            ' Runs even when disposing is False or CleanUp throws. After Dispose(False) the object
            ' therefore reads as disposed while its fields still hold their values.
            disposed = True
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Releases all the resources used by the object
    ''' </summary>
    ''' <remarks>
    ''' Call Dispose when you are finished using the object. 
    ''' </remarks>
    Friend Overloads Sub Dispose() Implements IDisposable.Dispose
        Try
            ' Call the Dispose(Boolean) method.
            Dispose(True)
            ' Use SuppresFinalize to remove this object from the finalization queue
            ' and prevent finalization code for this object from executing a second time.
            GC.SuppressFinalize(Me)
        Catch ex As Exception
        End Try
    End Sub


    ''' <summary>
    ''' Private, but reachable through an IMN_DataClass reference. Calling it that way clears the
    ''' record and marks it disposed without going through Dispose.
    ''' </summary>
    Private Sub CleanUp() Implements IMN_DataClass.CleanUp
        disposed = True
        ClassName = String.Empty
        ' Assigning vbNullString leaves the field as Nothing, not an empty string. Calling String
        ' members on ClassName after CleanUp throws a NullReferenceException.
        ClassName = vbNullString
        xIndex = 0
        xDeviceType = 0
        xCompanyName = String.Empty
        xDeviceName = String.Empty
        xReturnCode = String.Empty
        ' The string properties return Nothing after CleanUp but String.Empty after construction.
        ' Check Is_Disposed before calling String members on them.
        xCompanyName = vbNullString
        xDeviceName = vbNullString
        xReturnCode = vbNullString
    End Sub


#Region "Constructors"

    ''' <summary>
    ''' Constructor: clsDatenDeviceInfo
    ''' </summary>
    ''' <remarks>
    ''' </remarks>
    Friend Sub New()
        MyBase.New
        ClassName = "clsDatenDeviceInfo"
        disposed = False

        ' -99 marks index and type as not yet assigned. CleanUp sets them to 0 instead, so a
        ' cleared record differs from a fresh one here.
        xIndex = -99
        xDeviceType = -99
        xCompanyName = String.Empty
        xDeviceName = String.Empty
        xReturnCode = String.Empty
    End Sub


#End Region ''CONSTRUCTORS

#End Region ''PUBLIC METHODS

End Class ''CLASS
