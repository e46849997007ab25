' Declares a callback shape that takes one string of text output.
Namespace DordaTro.RemotePlay
Public Delegate Sub OutputHandler(ByVal text As String)
End Namespace
