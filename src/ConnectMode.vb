' Holds the mode and socket passed as asynchronous callback state.
Imports System.Net.Sockets
Public Class ConnectMode
    Public mode As Integer = 0
    Public sock As Socket
End Class
