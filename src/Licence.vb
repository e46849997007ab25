' Wraps a licensing interface and derives feature flags from it. Assigning tlli runs
' CheckLicenceFeatures, which sets DeviceMgmt and may raise StartCheckTimer. Setting DisableTimer
' to True raises DisableCheckTimer, and handlers of these events decide what the timer does.
Imports TreeksLicensingLibrary2.EasyIntegration

Public Class Licence
    Private _tlli As TLLInterface
    Public PlayerCount As Integer = 0
    Public loginpassword As String = ""
    Public isValid As Boolean = False

    Public _disabletimer As Boolean = False
    Public Event DisableCheckTimer()
    Public Event StartCheckTimer()

    Private _deviceMgmt As Boolean = False
    Public Property DeviceMgmt As Boolean
        Get
            Return _deviceMgmt
        End Get
        Private Set(ByVal value As Boolean)
            _deviceMgmt = value
        End Set
    End Property

    Sub New()

    End Sub

    Sub CheckLicenceFeatures()
        'check our licence for features
        If tlli.MyLicense IsNot Nothing Then
            Dim f As List(Of String) = tlli.MyLicense.AllowedFeatures.ToList
            ' Find returns Nothing when no entry matches, so DeviceMgmt is True only if the list
            ' holds exactly "DeviceManagement" with the same casing.
            If f.Find(Function(x) x.Equals("DeviceManagement")) IsNot Nothing Then
                DeviceMgmt = True
            Else
                DeviceMgmt = False
            End If

            ' Or evaluates both flags, and either an expiring or a demo licence starts the check
            ' timer.
            If tlli.MyLicense.ExpirationDateEnabled Or tlli.MyLicense.IsDemo Then
                RaiseEvent StartCheckTimer()
            End If
        Else
            DeviceMgmt = False
        End If
    End Sub

    Public Property tlli As TLLInterface
        Get
            Return _tlli
        End Get
        Set(ByVal value As TLLInterface)
            _tlli = value
            CheckLicenceFeatures()
        End Set
    End Property

    Public Property DisableTimer As Boolean
        Get
            Return _disabletimer
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                RaiseEvent DisableCheckTimer()
            End If
        End Set
    End Property
End Class
