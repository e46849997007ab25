''' <summary>
''' Plain mutable record of a string Id, a Name and an Integer Count, which starts at zero until
''' set.
''' </summary>
Public Class Counter
    Public Property Id As String
    Public Property Name As String
    Public Property Count As Integer
End Class
