''' <summary>
''' Raised with FullAdvertismentRequestReceived; it carries no data.
''' </summary>
Public Class StartEventArgs
    Inherits EventArgs
End Class
