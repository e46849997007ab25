''' <summary>
''' How often deviceBackup runs. Stored in Settings.xml as its number (the default 3 is monthly).
''' </summary>
Public Enum backupFreq
    daily = 0
    hourly = 1
    weekly = 2
    monthly = 3
    yearly = 4
    minute = 5
End Enum
