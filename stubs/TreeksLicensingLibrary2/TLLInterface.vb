' Stand-in for the commercial licensing library TreeksLicensingLibrary2 and its licence server, which
' can't be had here. It always refuses: no licence is ever loaded (MyLicense stays Nothing) and no key
' is accepted. Only the members that RemotePlayServer calls are here.
Namespace TreeksLicensingLibrary2.EasyIntegration
    ''' <summary>The licence record the library would load; never created by this stand-in.</summary>
    Public Class LicenseInfo
        Public Property OwnerName As String
        Public Property AllowedFeatures As String() = {}
        Public Property ExpirationDateEnabled As Boolean
        Public Property IsDemo As Boolean
    End Class

    Public Class TLLInterface
        Public Sub New(initChunk As Byte())
        End Sub

        ''' <summary>Always Nothing: the stand-in has no licence server to validate a licence against.</summary>
        Public ReadOnly Property MyLicense As LicenseInfo
            Get
                Return Nothing
            End Get
        End Property

        ''' <summary>An id of this machine, from /etc/machine-id (or the machine name where that file is missing).</summary>
        Public Function GetActualHardwareID() As String
            Dim source = If(IO.File.Exists("/etc/machine-id"), IO.File.ReadAllText("/etc/machine-id").Trim(), Environment.MachineName)
            Using sha = Security.Cryptography.SHA1.Create()
                Return BitConverter.ToString(sha.ComputeHash(Text.Encoding.UTF8.GetBytes(source))).Replace("-", "").Substring(0, 20)
            End Using
        End Function
    End Class
End Namespace
