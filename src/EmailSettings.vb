''' <summary>
''' Plain data holders for mail settings: the server part carries connection details, credentials,
''' sender, a raw recipient string and per-event notification flags, and the outer class pairs it
''' with the address groups.
''' </summary>
Public Class EmailServerSettings
    Public server As String = ""
    Public port As String = ""
    Public auth As Boolean = False
    Public user As String = ""
    Public pass As String = ""
    Public mailFrom As String = ""
    Public mailTo As String = ""
    Public backupSuccess As Boolean = False
    Public backupFailure As Boolean = False
    Public restoreSuccess As Boolean = False
    Public restoreFailure As Boolean = False
    Public firmwareRestoreSuccess As Boolean = False
    Public firmwareRestoreFailure As Boolean = False
End Class
Public Class EmailSettings
    Public emailGroups As List(Of EmailGroup)
    Public Server As EmailServerSettings
End Class
