Imports System.ComponentModel

Imports System.Net

''' <summary>
''' Holds one device's update data and downloads update files by anonymous FTP into the
''' application's firmware folder, reporting every state change through the UpdateFileDownloaded
''' event.
''' </summary>
Public Class DeviceFTPResult
    ''' <summary>
    ''' DeviceIP and DeviceName are declared without a type, so they hold Object.
    ''' </summary>
    Public Property DeviceIP
    Public Property DeviceName
    Public DeviceType As String
    Public UpdatesAvailable As New List(Of UpdateInfo)
    Public UpdateSourceURL As String
    Public Property NewFirmware As Boolean = False
    Public Property FirmwareBank As New List(Of String)

    ''' <summary>
    ''' Progress stages of one UpdateInfo; the download moves from Downloading to either Completed
    ''' or Failed.
    ''' </summary>
    Public Enum DownloadState
        NotStarted
        Downloading
        Completed
        Failed
    End Enum

    ' Declare the event
    Public Event UpdateFileDownloaded As EventHandler(Of UpdateInfoEventArgs)

    ' Downloads an update file over FTP
    Public Sub DownloadFile(updateInfo As UpdateInfo)
        ' A Nothing argument does nothing and raises no event.
        If updateInfo IsNot Nothing Then
            updateInfo.State = DownloadState.Downloading
            ' Raised before any network work, so listeners see the Downloading state even when the
            ' download fails at once.
            RaiseEvent UpdateFileDownloaded(Me, New UpdateInfoEventArgs(updateInfo))

            Try
                ' FilePath must be the FTP directory URI without a trailing slash, because the
                ' file name is joined to it with "/".
                Dim ftpUri = New Uri(updateInfo.FilePath & "/" & updateInfo.FileName)
                Dim fileSize As Long = GetFileSize(ftpUri, New NetworkCredential("anonymous", "iprobe@axiaaudio.com"))

                ' A size of -1 means unknown; the download still runs, but no percentage updates
                ' are raised.
                If fileSize = -1 Then
                    Console.WriteLine("Failed to retrieve file size, proceeding without it.")
                End If
                Dim request As FtpWebRequest = DirectCast(FtpWebRequest.Create(ftpUri), FtpWebRequest)
                request.UsePassive = True
                request.Method = WebRequestMethods.Ftp.DownloadFile
                request.Credentials = New NetworkCredential("anonymous", "iprobe@axiaaudio.com")

                Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                    Using responseStream As IO.Stream = response.GetResponseStream()
                        Dim targetDirectory = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "firmware")
                        If Not IO.Directory.Exists(targetDirectory) Then
                            IO.Directory.CreateDirectory(targetDirectory)
                        End If
                        ' The combined path is resolved and checked the same way as in
                        ' CommitFirmware, so a FileName containing ".." that leaves the folder
                        ' throws and ends in the Failed state.
                        Dim saveFilePath As String = IO.Path.GetFullPath(IO.Path.Combine(targetDirectory, updateInfo.FileName))
                        Dim firmwareRoot As String = IO.Path.GetFullPath(targetDirectory).TrimEnd(IO.Path.DirectorySeparatorChar) & IO.Path.DirectorySeparatorChar
                        If Not saveFilePath.StartsWith(firmwareRoot, StringComparison.OrdinalIgnoreCase) Then
                            Throw New IO.IOException($"File name '{updateInfo.FileName}' resolves outside the firmware folder.")
                        End If
                        ' FileMode.Create overwrites any existing file with the same name.
                        Using fileStream As New IO.FileStream(saveFilePath, IO.FileMode.Create)
                            ' A VB array bound is the upper index, so this buffer holds 16385
                            ' bytes.
                            Dim buffer As Byte() = New Byte(16384) {} ' Buffer to hold chunks of data
                            Dim bytesRead As Integer
                            Dim totalBytesRead As Long = 0

                            Dim lastUpdateTime As DateTime = DateTime.Now
                            Do
                                ' A return value of 0 marks the end of the FTP stream and ends the
                                ' loop.
                                bytesRead = responseStream.Read(buffer, 0, buffer.Length)
                                If bytesRead > 0 Then
                                    fileStream.Write(buffer, 0, bytesRead)
                                    totalBytesRead += bytesRead

                                    ' Update progress if file size is known
                                    If fileSize > 0 Then
                                        ' For example, 8192 bytes read of 16384 gives 0.5 * 100 =
                                        ' 50; an event is raised after every chunk.
                                        updateInfo.DowloadedPercentage = CInt((totalBytesRead / fileSize) * 100)
                                        RaiseEvent UpdateFileDownloaded(Me, New UpdateInfoEventArgs(updateInfo))
                                    End If

                                End If
                            Loop While bytesRead > 0
                        End Using
                    End Using
                End Using

                ' Completion is set only after the file and both streams are closed.
                updateInfo.IsDownloaded = True
                updateInfo.State = DownloadState.Completed
                RaiseEvent UpdateFileDownloaded(Me, New UpdateInfoEventArgs(updateInfo))
            Catch ex As Exception
                updateInfo.IsDownloaded = False
                updateInfo.State = DownloadState.Failed
                RaiseEvent UpdateFileDownloaded(Me, New UpdateInfoEventArgs(updateInfo, ex)) ' Handle error
            End Try
        End If
    End Sub
    ''' <summary>
    ''' Asks the server for the file size with a separate FTP request and returns -1 on any failure.
    ''' </summary>
    Private Function GetFileSize(ftpUri As Uri, credentials As NetworkCredential) As Long
        Dim request As FtpWebRequest = DirectCast(WebRequest.Create(ftpUri), FtpWebRequest)
        request.Credentials = credentials
        request.Method = WebRequestMethods.Ftp.GetFileSize
        Try
            Using response As FtpWebResponse = DirectCast(request.GetResponse(), FtpWebResponse)
                Return response.ContentLength
            End Using
        Catch ex As Exception
            Console.WriteLine("Error obtaining file size: " & ex.Message)
            Return -1 ' Return -1 if size cannot be obtained
        End Try
    End Function
End Class

''' <summary>
''' Pairs a version string with whether it is already downloaded.
''' </summary>
Public Class FirmwareInfo
    Public Property Version As String
    Public Property IsDownloaded As Boolean
    Public Sub New(version As String, isDownloaded As Boolean)
        Me.Version = version
        Me.IsDownloaded = isDownloaded
    End Sub
End Class

''' <summary>
''' Describes one update file: its FTP location, local presence and download progress.
''' </summary>
Public Class UpdateInfo
    Public Property FileName As String
    Public Property FilePath As String
    Public Property IsDownloaded As Boolean
    ''' <summary>
    ''' A value from 0 to 100 that changes only when the file size was known.
    ''' </summary>
    Public Property DowloadedPercentage As Integer

    Public Property State As DeviceFTPResult.DownloadState
    Public ReadOnly Property StateString As String
        Get
            ' The enum member name, such as "Downloading".
            Return Me.State.ToString
        End Get
    End Property

    Public Sub New(fileName As String, filepath As String)
        Me.FileName = fileName
        Me.FilePath = filepath
        State = DeviceFTPResult.DownloadState.NotStarted
        ' The file counts as downloaded from the start when a file of the same name already exists
        ' in the local firmware folder.
        IsDownloaded = CheckIfFileExists()
    End Sub
    Private Function CheckIfFileExists() As Boolean
        Dim FirmwarePath As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "firmware")
        Dim fullPath As String = IO.Path.Combine(FirmwarePath, FileName)
        Return IO.File.Exists(fullPath)
    End Function

End Class

''' <summary>
''' Exception is Nothing except on the event raised for a failed download.
''' </summary>
Public Class UpdateInfoEventArgs
    Inherits EventArgs
    Public Property UpdateInfo As UpdateInfo
    Public Property Exception As Exception

    Public Sub New(updateInfo As UpdateInfo, Optional ex As Exception = Nothing)
        Me.UpdateInfo = updateInfo
        Me.Exception = ex
    End Sub
End Class
