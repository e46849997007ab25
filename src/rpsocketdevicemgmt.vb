Public Class rpsocketdevicemgmt
    Inherits WebSocketSharp.Server.WebSocketBehavior
End Class

Public Class rpsocketftp
    Inherits WebSocketSharp.Server.WebSocketBehavior
End Class
