''' <summary>
''' Reports whether a licensing-library license is a demo, and whether a URL answers a web request.
''' </summary>
Public Class license

    ' Placeholder: supply the licensing library's init chunk here.
    Public Shared bytInitChunk As Byte() = New Byte() {}
    Public Sub New()
    End Sub
    ''' <summary>
    ''' Passes the license's IsDemo flag straight through.
    ''' </summary>
    Public Shared Function isDemo(ByVal tlli As TreeksLicensingLibrary2.EasyIntegration.TLLInterface) As Boolean
        If tlli.MyLicense.IsDemo Then
            Return True
        Else
            Return False
        End If
    End Function
    Public Function CheckAddress(ByVal URL As String) As Boolean
        Try
            ' Any exception makes it False, including a malformed URL or an HTTP error status such
            ' as 404.
            System.Net.WebRequest.Create(URL).GetResponse()
        Catch
            Return False
        End Try
        Return True
    End Function
End Class
