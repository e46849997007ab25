''' <summary>
''' Holds one remembered login record: the user name, hashed password and selector hash, a session
''' id, a refresh token, an expiry kept as text with a separate expired flag, an AD group name, and
''' read and write permissions. Each property simply reads or writes its private backing field with
''' no checks.
''' </summary>
Public Class RPCookie
    Private _Id As Integer
    Private _username As String = ""
    Private _passwordhash As String = ""
    Private _selector_hash As String = ""
    Private _isExpired As Boolean = False
    Private _Expiry As String = ""
    Private _session_id As String = ""
    Private _adGroup As String = ""
    ''' <summary>
    ''' Unlike the other strings, _RefreshToken has no initializer, so RefreshToken is Nothing until
    ''' assigned.
    ''' </summary>
    Private _RefreshToken As String
    ''' <summary>
    ''' New records default to read access only, and Write must be granted explicitly.
    ''' </summary>
    Private _Read As Boolean = True
    Private _Write As Boolean = False

    Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property
    Property RefreshToken As String
        Get
            Return _RefreshToken
        End Get
        Set(value As String)
            _RefreshToken = value
        End Set
    End Property

    Property Read As Boolean
        Get
            Return _Read
        End Get
        Set(value As Boolean)
            _Read = value
        End Set
    End Property
    Property Write As Boolean
        Get
            Return _Write
        End Get
        Set(value As Boolean)
            _Write = value
        End Set
    End Property

    ''' <summary>
    ''' Here adGroup is a group name string, while rpuser.adGroup is a Boolean.
    ''' </summary>
    Property adGroup As String
        Get
            Return _adGroup
        End Get
        Set(value As String)
            _adGroup = value
        End Set
    End Property
    Property Username As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property

    ''' <summary>
    ''' Expirey is free text, and nothing here parses it or updates IsExpired, so the two can
    ''' disagree unless callers keep them in step.
    ''' </summary>
    Property Expirey As String
        Get
            Return _Expiry
        End Get
        Set(value As String)
            _Expiry = value
        End Set
    End Property

    Property SessionID As String
        Get
            Return _session_id
        End Get
        Set(value As String)
            _session_id = value
        End Set
    End Property

    Property IsExpired As Boolean
        Get
            Return _isExpired
        End Get
        Set(value As Boolean)
            _isExpired = value
        End Set
    End Property

    Property PasswordHash As String
        Get
            Return _passwordhash
        End Get
        Set(value As String)
            _passwordhash = value
        End Set
    End Property

    Property SelectorHash As String
        Get
            Return _selector_hash
        End Get
        Set(value As String)
            _selector_hash = value
        End Set
    End Property
End Class
