''' <summary>
''' Stores a login for one network device: its IP address, display name, user and password, plus an
''' Id and a _guid string. _guid gets a new random GUID for every instance unless overwritten. The
''' other string properties have no initializers and stay Nothing until assigned.
''' </summary>
Public Class RPDeviceCred
    Property _guid As String = Guid.NewGuid.ToString
    Private _deviceip As String
    Private _devicename As String
    Private _user As String
    Private _password As String
    Private _Id As Integer
    Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    Property DeviceIP As String
        Get
            Return _deviceip
        End Get
        Set(value As String)
            _deviceip = value
        End Set
    End Property
    Property DeviceName As String
        Get
            Return _devicename
        End Get
        Set(value As String)
            _devicename = value
        End Set
    End Property
    Property User As String
        Get
            Return _user
        End Get
        Set(value As String)
            _user = value
        End Set
    End Property
    Property Password As String
        Get
            Return _password
        End Get
        Set(value As String)
            _password = value
        End Set
    End Property
End Class
