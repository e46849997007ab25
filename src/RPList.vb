''' <summary>
''' Names a list, holds its content as one TreeList string, and records in AllowedUsers which users
''' may see it.
''' </summary>
Public Class RPList
    Property _guid As String = Guid.NewGuid.ToString
    Private _listname As String
    Private _treelist As String
    Private _Id As Integer
    Property Id As Integer
        Get
            Return _Id
        End Get
        Set(value As Integer)
            _Id = value
        End Set
    End Property

    Private _AllowedUsers As String()
    ''' <summary>
    ''' The getter hands out the stored array itself, so changing an element through it changes this
    ''' list. The array is Nothing until set.
    ''' </summary>
    Property AllowedUsers As String()
        Get
            Return _AllowedUsers
        End Get
        Set(value As String())
            _AllowedUsers = value
        End Set
    End Property
    Property ListName As String
        Get
            Return _listname
        End Get
        Set(value As String)
            _listname = value
        End Set
    End Property

    Property TreeList As String
        Get
            Return _treelist
        End Get
        Set(value As String)
            _treelist = value
        End Set
    End Property
End Class
