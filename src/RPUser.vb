''' <summary>
''' Local user account record holding a name, password, presets string and flags for admin rights,
''' AD origin, AD group and local sources. All flags are False by default.
''' </summary>
Public Class rpuser
    ''' <summary>
    ''' This one declaration makes both _username and _password String, and both start as Nothing,
    ''' unlike the flags.
    ''' </summary>
    Private _username, _password As String
    Property _guid As String = Guid.NewGuid.ToString
    Private _Id As Integer
    Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    Property isAdmin As Boolean = False
    Property adUser As Boolean = False
    Property localSources As Boolean = False
    Private _presets As String
    Property presets As String
        Get
            Return _presets
        End Get
        Set(value As String)
            _presets = value
        End Set
    End Property

    ''' <summary>
    ''' adGroup here is a Boolean flag, not the group name string used in RPCookie.
    ''' </summary>
    Property adGroup As Boolean = False

    Property Username As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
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
