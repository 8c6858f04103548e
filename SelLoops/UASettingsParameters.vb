''' <summary>
''' Holds one equipment's connection settings as plain get/set properties. No setter validates,
''' trims or defaults a value, so strings stay Nothing and Booleans stay False until assigned.
''' </summary>
Public Class UASettingsParameters
    Private _eqpName As String
    ''' <summary>
    ''' Backing field for the LanvezaEquip property, despite the different name.
    ''' </summary>
    Private _eppEquip As Boolean
    Private _iPadd As String
    Private _endPointUrl As String
    Private _securityPolicy As String
    Private _msgSecurityMode As String
    Private _authAnonymous As Boolean
    Private _uaUserName As String
    Private _uapswd As String
    ''' <summary>
    ''' Backing field exposed through the UADesc property.
    ''' </summary>
    Private _desc As String

    Public Property EqpName As String
        Get
            Return _eqpName
        End Get
        Set(value As String)
            _eqpName = value
        End Set
    End Property

    Public Property LanvezaEquip As Boolean
        Get
            Return _eppEquip
        End Get
        Set(value As Boolean)
            _eppEquip = value
        End Set
    End Property

    ''' <summary>
    ''' Stored separately from EndPointUrl; this class never derives either value from the other, so
    ''' callers must keep them consistent.
    ''' </summary>
    Public Property IPadd As String
        Get
            Return _iPadd
        End Get
        Set(value As String)
            _iPadd = value
        End Set
    End Property

    Public Property EndPointUrl As String
        Get
            Return _endPointUrl
        End Get
        Set(value As String)
            _endPointUrl = value
        End Set
    End Property

    Public Property SecurityPolicy As String
        Get
            Return _securityPolicy
        End Get
        Set(value As String)
            _securityPolicy = value
        End Set
    End Property

    Public Property MsgSecurityMode As String
        Get
            Return _msgSecurityMode
        End Get
        Set(value As String)
            _msgSecurityMode = value
        End Set
    End Property

    ''' <summary>
    ''' The class does not tie this flag to UAUserName or UAPswd. Those keep whatever was assigned
    ''' whether the flag is True or False.
    ''' </summary>
    Public Property AuthAnonymous As Boolean
        Get
            Return _authAnonymous
        End Get
        Set(value As Boolean)
            _authAnonymous = value
        End Set
    End Property

    Public Property UAUserName As String
        Get
            Return _uaUserName
        End Get
        Set(value As String)
            _uaUserName = value
        End Set
    End Property

    Public Property UAPswd As String
        Get
            Return _uapswd
        End Get
        Set(value As String)
            _uapswd = value
        End Set
    End Property

    Public Property UADesc As String
        Get
            Return _desc
        End Get
        Set(value As String)
            _desc = value
        End Set
    End Property
End Class
