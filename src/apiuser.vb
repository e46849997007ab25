''' <summary>
''' Credentials for an API client: a client id and secret with read and write permission flags.
''' </summary>
Public Class apiuser
    Private _clientid As String
    Private _secret As String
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

    ''' <summary>
    ''' New clients can read but not write until Write is set to True.
    ''' </summary>
    Property Read As Boolean = True
    Property Write As Boolean = False

    Property ClientID As String
        Get
            Return _clientid
        End Get
        Set(value As String)
            _clientid = value
        End Set
    End Property

    Property Secret As String
        Get
            Return _secret
        End Get
        Set(value As String)
            _secret = value
        End Set
    End Property
End Class
