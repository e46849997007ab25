Public Class StringHelper
    Public Shared Function IpAddressLabel(ipAddress As String) As String
        Dim parts As String() = ipAddress.Split(".")
        ' PadLeft leaves parts of three or more characters unchanged.
        Dim formattedParts As IEnumerable(Of String) = parts.Select(Function(part) part.PadLeft(3, "0"))
        Dim separator As String = "."
        Return String.Join(separator, formattedParts)
    End Function
End Class
