' Plain settings record for one remote-access entry: active flag, customer, location, company,
' endpoint address and access state. No property validates its input, so any value, including
' Nothing, is stored as given.
Namespace RemoteAccess
Public Class RASetting

#Region "Fields"

    Private m_isActive As Boolean

#End Region 'Fields

#Region "Properties"

    Public Property IsActive() As Boolean
        Get
            Return m_isActive
        End Get
        Set(ByVal value As Boolean)
            m_isActive = value
        End Set
    End Property

    Private m_customerName As String

    Public Property CustomerName() As String
        Get
            Return m_customerName
        End Get
        Set(ByVal value As String)
            m_customerName = value
        End Set
    End Property

    Private m_location As String

    Public Property Location() As String
        Get
            Return m_location
        End Get
        Set(ByVal value As String)
            m_location = value
        End Set
    End Property

    Private m_company As String

    Public Property Company() As String
        Get
            Return m_company
        End Get
        Set(ByVal value As String)
            m_company = value
        End Set
    End Property

    Private m_endpointAddress As String
    Public Property EndpointAddress() As String
        Get
            Return m_endpointAddress
        End Get
        Set(ByVal value As String)
            m_endpointAddress = value
        End Set
    End Property

    Private m_access As Enums.AccessState
    Public Property Access As Enums.AccessState
        Get
            Return m_access
        End Get
        Set(ByVal value As Enums.AccessState)
            m_access = value
        End Set
    End Property

#End Region 'Properties

#Region "Constructors"

    ''' <summary>
    ''' Leaves every string Nothing, IsActive False and Access at the enum's default value, for
    ''' callers that fill in properties afterwards.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Sets all six values in one step, going through the property setters rather than writing the
    ''' fields directly.
    ''' </summary>
    Public Sub New(ByVal isActive As Boolean, ByVal customerName As String, ByVal location As String, ByVal company As String, ByVal endpointAddress As String, ByVal access As Enums.AccessState)
        Me.IsActive = isActive
        Me.CustomerName = customerName
        Me.Location = location
        Me.Company = company
        Me.EndpointAddress = endpointAddress
        Me.Access = access
    End Sub

#End Region 'Constructors
End Class
End Namespace
