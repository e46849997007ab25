Namespace DordaTro.RemotePlay
    ''' <summary>
    ''' The authentication state of one request: its cookies and what readCookies found for them.
    ''' </summary>
    Public Class ExtendedCookie
        Public cookie As WebSocketSharp.Net.CookieCollection
        Public user As rpuser
        Public cookieUser As CookieUser
        Public isLoggedin As Boolean = False
        Public isAdmin As Boolean = False
        Public guid As String = System.Guid.NewGuid.ToString
        Public sessionid As String
    End Class

    ''' <summary>
    ''' A stored session cookie and whether it was found valid.
    ''' </summary>
    Public Class CookieUser
        Public cookie As RPCookie
        Public isExpiryDateVerified As Boolean = False
        Public isLoggedIn As Boolean = False
    End Class

    ''' <summary>
    ''' The response of one request, with the session cookie a login sets on it.
    ''' </summary>
    Public Class DordaTroHttpListnerResponse
        Public listenerResponse As WebSocketSharp.Net.HttpListenerResponse
        Public cookieUser As CookieUser

        Sub New(response As WebSocketSharp.Net.HttpListenerResponse)
            listenerResponse = response
        End Sub
    End Class

    Public Class CheckTokenReponse
        Public isSuccess As Boolean = False
        Public Message As String = ""
    End Class

    Public Delegate Sub RestartServicesEventHandler()
    Public Delegate Sub ReloadWebServiceEventHandler()
    Public Delegate Sub runDeviceUpdateEventHandler(ip As String)
    ''' <summary>kind is "firmware", "xml" or "restore"; payload is the firmware file, the XML or the backup file.</summary>
    Public Delegate Sub requestDeviceUpdateEventHandler(ip As String, kind As String, payload As String, startTime As Date)
    Public Delegate Sub requestDeviceDownloadEventHandler(ip As String, startTime As Date)

    ''' <summary>
    ''' Kept by Http as myPool; nothing is queued on it.
    ''' </summary>
    Public Class MicroThreadPool
    End Class
End Namespace
