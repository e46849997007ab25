''' <summary>
''' Describes one found backup XML file and the IP filter used.
''' </summary>
Public Class FileDetails
    Public Property Name As String
    Public Property DateModified As DateTime
    Public Property FullPath As String
    Public Property IPAddress As String
End Class
