''' <summary>
''' Describes one TLS certificate: its file name and password, plus details such as common name,
''' organization, issuer, validity dates, key usage, key strength, signature algorithm, serial
''' number, a status text and an active flag. Each property only reads or writes its backing field.
''' Nothing here opens the file, checks the dates or derives Status.
''' </summary>
Public Class sslcertificates
    Private _filename As String
    Private _password As String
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

    Private _CommonName As String
    Private _Organization As String
    Private _Issuer As String
    ''' <summary>
    ''' Date fields default to Date.MinValue. An unset IssueDate or ExpirationDate therefore
    ''' compares earlier than any real date and looks already past if compared with the current
    ''' time.
    ''' </summary>
    Private _IssueDate As Date
    Private _ExpirationDate As Date
    Private _KeyUsage As String
    Private _EncryptionStrength As Integer
    Private _SignatureAlgorithm As String
    Private _SerialNumber As String
    Private _Status As String
    ''' <summary>
    ''' isActive starts False, and nothing in this class links it to other certificate records or to
    ''' Status.
    ''' </summary>
    Private _isActive As Boolean = False


    Property CommonName As String
        Get
            Return _CommonName
        End Get
        Set(value As String)
            _CommonName = value
        End Set
    End Property
    Property Organization As String
        Get
            Return _Organization
        End Get
        Set(value As String)
            _Organization = value
        End Set
    End Property
    Property Issuer As String
        Get
            Return _Issuer
        End Get
        Set(value As String)
            _Issuer = value
        End Set
    End Property
    Property IssueDate As Date
        Get
            Return _IssueDate
        End Get
        Set(value As Date)
            _IssueDate = value
        End Set
    End Property
    Property ExpirationDate As Date
        Get
            Return _ExpirationDate
        End Get
        Set(value As Date)
            _ExpirationDate = value
        End Set
    End Property
    Property KeyUsage As String
        Get
            Return _KeyUsage
        End Get
        Set(value As String)
            _KeyUsage = value
        End Set
    End Property
    Property EncryptionStrength As Integer
        Get
            Return _EncryptionStrength
        End Get
        Set(value As Integer)
            _EncryptionStrength = value
        End Set
    End Property
    Property SignatureAlgorithm As String
        Get
            Return _SignatureAlgorithm
        End Get
        Set(value As String)
            _SignatureAlgorithm = value
        End Set
    End Property
    Property SerialNumber As String
        Get
            Return _SerialNumber
        End Get
        Set(value As String)
            _SerialNumber = value
        End Set
    End Property
    Property Status As String
        Get
            Return _Status
        End Get
        Set(value As String)
            _Status = value
        End Set
    End Property
    Property isActive As Boolean
        Get
            Return _isActive
        End Get
        Set(value As Boolean)
            _isActive = value
        End Set
    End Property

    ''' <summary>
    ''' Filename and Password hold the same kind of data as sslcertpath and sslpassword in
    ''' RemoteServerSettings, but nothing here connects the two.
    ''' </summary>
    Property Filename As String
        Get
            Return _filename
        End Get
        Set(value As String)
            _filename = value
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
