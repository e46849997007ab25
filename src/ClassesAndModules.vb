Imports log4net
Imports log4net.Appender
Imports log4net.Layout
Imports log4net.Repository.Hierarchy
Imports System.Security.Cryptography
Imports System.IO
Imports System.Text

Public Class Logger4net

    Public Sub AddAppender(ByVal loggerName As String, ByVal appender As IAppender)
        Dim l As Log4net.Repository.Hierarchy.Logger = CType(LogManager.GetLogger(loggerName).Logger, Log4net.Repository.Hierarchy.Logger)
        l.AddAppender(appender)
    End Sub

    Public Shared Sub AddAppender(ByVal log As ILog, ByVal appender As IAppender)

        Dim l As Log4net.Repository.Hierarchy.Logger = CType(log.Logger, Log4net.Repository.Hierarchy.Logger)
        l.AddAppender(appender)

    End Sub

    Public Shared Sub SetLevel(ByVal loggerName As String, ByVal levelName As String)

        Dim l As Log4net.Repository.Hierarchy.Logger = CType(LogManager.GetLogger(loggerName).Logger, Log4net.Repository.Hierarchy.Logger)

        l.Level = l.Hierarchy.LevelMap(levelName)

    End Sub

    Public Shared Function CreateFileAppender(ByVal name As String, ByVal fileName As String) As IAppender
        Dim appender As New RollingFileAppender()
        appender.Name = name
        appender.File = fileName
        appender.AppendToFile = True

        appender.RollingStyle = RollingFileAppender.RollingMode.Size  'Number of files created will increase with size and number of log statements
        appender.MaximumFileSize = "30000KB"  'Size of Log File when it rolls over to a new file
        appender.MaxSizeRollBackups = 10  'Number of Rollover Log files

        appender.DatePattern = "-yyyyMMdd" 'Archive Log Files by year, month and day
        appender.StaticLogFileName = False 'If this is true, then new day log will not be created with appended date pattern. Current day log file will always be of static file name.
        appender.PreserveLogFileNameExtension = True

        Dim pattern As New PatternLayout()
        pattern.ConversionPattern = "%date [%-5level] - %message%newline"
        appender.LockingModel = New FileAppender.MinimalLock

        pattern.ActivateOptions()
        appender.Layout = pattern
        appender.ActivateOptions()
        Return appender
    End Function

End Class

Public NotInheritable Class PasswordHash

    Private TripleDes As New TripleDESCryptoServiceProvider

    Public Shared Function Encode(str As String) As String
        Return New PasswordHash("LICENSE_KEY_PLACEHOLDER").EncryptData(str)
    End Function

    Public Shared Function DecodeConfig() As String
        Try
            Return New PasswordHash("LICENSE_KEY_PLACEHOLDER").DecryptData(My.Computer.FileSystem.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "\license.ini"))
        Catch ex As CryptographicException
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Public Shared Function Decode(str As String) As String
        Try
            Return New PasswordHash("LICENSE_KEY_PLACEHOLDER").DecryptData(str)
        Catch ex As CryptographicException
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function

    Public Shared Function GetConfig() As String
        Try
            Return New PasswordHash("LICENSE_KEY_PLACEHOLDER").DecryptData(My.Computer.FileSystem.ReadAllText(AppDomain.CurrentDomain.BaseDirectory & "\license.ini"))
        Catch ex As CryptographicException
            Return ""
        Catch ex As Exception
            Return ""
        End Try
    End Function
    Sub New(key As String)
        TripleDes.Key = TruncateHash(key, TripleDes.KeySize \ 8)
        TripleDes.IV = TruncateHash("", TripleDes.BlockSize \ 8)
    End Sub
    ' Function to Encrypt the Data.
    ' Must be used Imports System.Security.Cryptography
    Function EncryptData(plaintext As String) As String
        ' Convert the plaintext to data to be stored into new byte array.
        Dim plaintextBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(plaintext)
        'Declaring new stream to hold encrypted data
        Dim ms As New IO.MemoryStream
        'Declaring new CryptoStream to hold encrypted data
        Dim encStream As New CryptoStream(ms, TripleDes.CreateEncryptor(), CryptoStreamMode.Write)
        'Encrypt the data.
        encStream.Write(plaintextBytes, 0, plaintextBytes.Length)
        encStream.FlushFinalBlock()
        Return Convert.ToBase64String(ms.ToArray)
    End Function ' EncryptData

    ' Function to decrypt the Data.
    ' Must be used Imports System.Security.Cryptography
    Function DecryptData(encryptedtext As String) As String
        ' Convert the encryptedtext string to a byte array.
        Dim encryptedBytes() As Byte = Convert.FromBase64String(encryptedtext)
        'Declaring new stream to hold decrypted data    
        Dim ms As New IO.MemoryStream
        ' Declaring new CryptoStream to hold decrypted data
        Dim decStream As New CryptoStream(ms, TripleDes.CreateDecryptor(), CryptoStreamMode.Write)
        'Decrypting the data.
        decStream.Write(encryptedBytes, 0, encryptedBytes.Length)
        decStream.FlushFinalBlock()
        ' Convert the plaintext stream to a string and return
        Return System.Text.Encoding.Unicode.GetString(ms.ToArray)
    End Function

    ' Hashes the string and truncates or pads the hash to the given length
    Private Function TruncateHash(key As String, length As Integer) As Byte()
        Dim sha1 As New SHA1CryptoServiceProvider
        ' Hash the key 
        Dim keyBytes() As Byte = System.Text.Encoding.Unicode.GetBytes(key)
        Dim hash() As Byte = sha1.ComputeHash(keyBytes)
        ' Truncate or pad the hash 
        ReDim Preserve hash(length - 1)
        Return hash
    End Function
End Class
