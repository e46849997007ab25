''' <summary>
''' Two plain records for remote servers. FederatedServer holds the configured connection details.
''' FederatedServerState wraps one of them with runtime data such as the access token, cached text,
''' cache expiry times and the last error.
''' </summary>
Public Class FederatedServer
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

    Property Name As String = ""
    Property Url As String = ""
    Property ClientId As String = ""
    Property Secret As String = ""
    Property Enabled As Boolean = True
End Class

Public Class FederatedServerState
    Public Server As FederatedServer
    Public AccessToken As String = ""
    ''' <summary>
    ''' A Date set to Nothing is Date.MinValue, so an unset expiry compares earlier than any real
    ''' time.
    ''' </summary>
    Public TokenExpiry As Date = Nothing
    Public CachedSources As String = Nothing
    Public CachedCustomLists As String = Nothing
    Public SourcesCacheExpiry As Date = Nothing
    Public CustomListsCacheExpiry As Date = Nothing
    Public LastError As String = ""
    Public IsOnline As Boolean = False
End Class
