''' <summary>
''' Records a grace period for one hardware id: start and end times, a grace flag, an expired flag
''' and a player count. Every value except Id is kept as a string, so the flags hold text such as
''' "False" and the count holds text such as "0". Callers must parse them.
''' </summary>
Public Class gracePeriod
    Private _datetimeStart As String
    Private _datetimeEnd As String
    Private _isGracePeriod As String = "False"
    Private _isExpired As String = "False"
    Private _hardwareId As String
    Private _playercount As String = "0"
    Private _Id As Integer
    ''' <summary>
    ''' Backing field for the explicit _guid property. Each instance starts with a new random GUID,
    ''' which the setter can replace.
    ''' </summary>
    Private __guid As String = Guid.NewGuid.ToString
    Public Property Id() As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property
    Property _guid As String
        Get
            Return __guid
        End Get
        Set(value As String)
            __guid = value
        End Set
    End Property
    Property datetimeStart As String
        Get
            Return _datetimeStart
        End Get
        Set(value As String)
            _datetimeStart = value
        End Set
    End Property
    Property datetimeEnd As String
        Get
            Return _datetimeEnd
        End Get
        Set(value As String)
            _datetimeEnd = value
        End Set
    End Property
    Property isGracePeriod As String
        Get
            Return _isGracePeriod
        End Get
        Set(value As String)
            _isGracePeriod = value
        End Set
    End Property
    Property isExpired As String
        Get
            Return _isExpired
        End Get
        Set(value As String)
            _isExpired = value
        End Set
    End Property
    Property hardwareID As String
        Get
            Return _hardwareId
        End Get
        Set(value As String)
            _hardwareId = value
        End Set
    End Property
    ''' <summary>
    ''' Calling ToString on the stored string returns the same text, so the getter yields the count
    ''' exactly as it was set.
    ''' </summary>
    Property playerCount As String
        Get
            Return _playercount.ToString
        End Get
        Set(value As String)
            _playercount = value
        End Set
    End Property
End Class
