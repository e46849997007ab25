' Holds a named list of email addresses with an identifier; an empty or Nothing id passed to the
' constructor gets a new GUID.
Option Compare Text

Public Class EmailGroup

    Public groupname As String = ""
    Public address As New List(Of String)
    Public _guid As String

    Public Sub New(groupname As String, _guid As String)
        If _guid = "" Then
            Me._guid = Guid.NewGuid.ToString
        Else
            Me._guid = _guid
        End If
        Me.groupname = groupname
    End Sub

    Public Sub Add(address As String)
        Me.address.Add(address)
    End Sub
End Class
