''' <summary>
''' Holds the app's endpoint, device and user identity values and exposes one shared instance. Every
''' constructor that takes arguments sets the shared Instance to the new object, so the most
''' recently built one wins. Instance creates an empty Settings only when none has been built yet,
''' and an object made with the parameterless constructor never becomes the shared instance. AppKey
''' can be set only through a constructor; every other property is freely writable.
''' </summary>
Public Class Settings

    ''' <summary>
    ''' Does not set m_instance, unlike the constructors that take arguments.
    ''' </summary>
    Public Sub New()
    End Sub

    Public Sub New(appKey As String)
        ' The unnamed strings become String.Empty, while EndpointAddress, ClientId and UserKey
        ' stay Nothing.
        Me.New(appKey, String.Empty, String.Empty, String.Empty, String.Empty)
    End Sub

    Public Sub New(appKey As String, companyKey As String)
        ' companyKey goes into the third slot of the full constructor; serial, name and location
        ' become empty strings.
        Me.New(appKey, String.Empty, companyKey, String.Empty, String.Empty)
    End Sub

    Public Sub New(appKey As String, serial As String, companyKey As String, name As String, location As String)
        Me.m_appKey = appKey
        Me.m_cpuSerial = serial
        Me.m_companyKey = companyKey
        Me.m_name = name
        Me.m_location = location
        ' Replaces any earlier shared instance with this object.
        m_instance = Me
    End Sub

    Private Shared m_instance As Settings

    Public Shared ReadOnly Property Instance As Settings
        Get
            ' The lazily created default has every string field set to Nothing and the port set to
            ' 0.
            If m_instance Is Nothing Then
                m_instance = New Settings()
            End If
            Return m_instance
        End Get
    End Property

    Private m_endpointAddress As String

    Public Property EndpointAddress As String
        Get
            Return m_endpointAddress
        End Get
        Set(value As String)
            m_endpointAddress = value
        End Set
    End Property

    ''' <summary>
    ''' Remains 0 until it is assigned.
    ''' </summary>
    Private m_endpointPort As Integer

    Public Property EndpointPort As Integer
        Get
            Return m_endpointPort
        End Get
        Set(value As Integer)
            m_endpointPort = value
        End Set
    End Property

    Private m_cpuSerial As String

    ''' <summary>
    ''' Filled from the serial argument of the five-argument constructor.
    ''' </summary>
    Public Property CpuSerial As String
        Get
            Return m_cpuSerial
        End Get
        Set(value As String)
            m_cpuSerial = value
        End Set
    End Property

    Private m_companyKey As String

    Public Property CompanyKey As String
        Get
            Return m_companyKey
        End Get
        Set(value As String)
            m_companyKey = value
        End Set
    End Property

    Private m_name As String

    Public Property Name As String
        Get
            Return m_name
        End Get
        Set(value As String)
            m_name = value
        End Set
    End Property

    Private m_location As String

    Public Property Location As String
        Get
            Return m_location
        End Get
        Set(value As String)
            m_location = value
        End Set
    End Property

    Private m_appKey As String

    Public Property AppKey As String
        Get
            Return m_appKey
        End Get
        Private Set(value As String)
            m_appKey = value
        End Set
    End Property


    Private m_clientId As String

    ''' <summary>
    ''' No constructor sets this value; it stays Nothing until it is assigned.
    ''' </summary>
    Public Property ClientId As String
        Get
            Return m_clientId
        End Get
        Set(value As String)
            m_clientId = value
        End Set
    End Property

    Private m_userKey As String

    ''' <summary>
    ''' Like ClientId, this is set only through the property and starts as Nothing.
    ''' </summary>
    Public Property UserKey As String
        Get
            Return m_userKey
        End Get
        Set(value As String)
            m_userKey = value
        End Set
    End Property

End Class
