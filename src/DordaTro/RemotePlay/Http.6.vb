Namespace DordaTro.RemotePlay
    Partial Public Class Http
        Private Sub ProcessPost(sender As Object, e As WebSocketSharp.Server.HttpRequestEventArgs)
        End Sub
    End Class
End Namespace
