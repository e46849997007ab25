''' <summary>
''' Links an AD user name to a presets string, with an Id and a _guid that every new instance fills
''' with a fresh random GUID. Username and presets stay Nothing until assigned.
''' </summary>
Public Class aduserpreset
    Private _username As String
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

    Private _presets As String
    Property presets As String
        Get
            Return _presets
        End Get
        Set(value As String)
            _presets = value
        End Set
    End Property

    Property Username As String
        Get
            Return _username
        End Get
        Set(value As String)
            _username = value
        End Set
    End Property
End Class
