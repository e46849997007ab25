''' <summary>
''' Holds the settings and run state for one device type's firmware and configuration handling,
''' together with an icon that is kept as Base64 text. Assigning IconFileLocation triggers
''' GenerateIconBase64, which resolves the path against the application's base directory, reads the
''' image and stores the encoded bytes as IconBase64. Because IconBase64 has a private setter, that
''' assignment is the only outside way to change it. FirmwareBank records one bank's number,
''' version, date and selection flag, and the pattern keeps a list of them next to the SelectedBank
''' and CommitBank values.
''' </summary>
Public Class AxiaDeviceManagementPattern
    Public Property FileNamePattern As String = ""
    Public Property DeviceType As String = ""
    Public Property UpdateSourceURL As String = ""
    Public Property SystemPageURL As String = ""
    Public Property Icon As String = ""

    Public Property AmcFirmwareManager As String = ""

    Public Property AmcConfigurationManager As String = ""

    ''' <summary>
    ''' Has no initializer, so it is Nothing until a terminal is assigned.
    ''' </summary>
    Public Property Terminal As LivewireTerminal


    Public Property Processed As Boolean = False

    ''' <summary>
    ''' Has no initializer, so the list is Nothing until one is assigned, and adding a bank before
    ''' that throws a NullReferenceException.
    ''' </summary>
    Public Property Firmware As List(Of FirmwareBank)

    ''' <summary>
    ''' Kept apart from each FirmwareBank.IsSelected flag, and nothing in this class keeps the two
    ''' in agreement.
    ''' </summary>
    Public Property SelectedBank As Integer = 0

    Public Property CommitBank As Boolean = False

    Public Property [Error] As Boolean = False

    Public Property ErrorMessage As String = ""

    ''' <summary>
    ''' Every assignment regenerates IconBase64, so both stay in step.
    ''' </summary>
    Private _iconFileLocation As String
    ''' <summary>
    ''' The setter regenerates the icon even when the same path is assigned again, so each
    ''' assignment reads the file from disk again.
    ''' </summary>
    Public Property IconFileLocation As String
        Get
            Return _iconFileLocation
        End Get
        Set(value As String)
            _iconFileLocation = value
            GenerateIconBase64()
        End Set
    End Property

    ''' <summary>
    ''' Stays Nothing until IconFileLocation has been assigned at least once.
    ''' </summary>
    Private _iconBase64 As String
    Public Property IconBase64 As String
        Get
            Return _iconBase64
        End Get
        Private Set(value As String)
            _iconBase64 = value
        End Set
    End Property

    ''' <summary>
    ''' Writes straight to the backing field rather than through the IconBase64 setter. Every branch
    ''' leaves it set to one of three things: the embedded default, the encoded file, or an empty
    ''' string.
    ''' </summary>
    Private Sub GenerateIconBase64()
        ' Use the default icon if the location is null or empty
        If String.IsNullOrEmpty(_iconFileLocation) Then
            _iconBase64 = "iVBORw0KGgoAAAANSUhEUgAAADAAAAAwCAYAAABXAvmHAAAAGXRFWHRTb2Z0d2FyZQBBZG9iZSBJbWFnZVJlYWR5ccllPAAACXxJREFUeNrMWt1vG1kVP/Phr/FXYrdJmw82Tb0boE1phUAUuhIV0PZhCUi7C+Khr7sSD4UneOufwBtIu+J/QAgQUrV9gJeVkFBDky5L5N0mdZLGrj/jeOzxzNicc5M7vZ6M7Zk0YrnSjccz1+f+zjm/e865dyLdv38fqGmaBul0GmKxWPLMmTM/wn4rHo9fDYfDMxI2OGr8st/vQ5A27ndez/G63+12d1ut1mq1Wv2oVCr9Aa+b2EDXdTZG5YNt2yYlbi0vL/9mZmbmUiQSORFAT5BHz6Rhz0e3LI5fRkXu7u7u/mptbe3X9Xr9L/yhysFns9n3rl+//sHk5CT0ej3AHwwFxMGKoMXrcc0tj38fNg+/np+fv5RMJv/88OHD9wuFwoeKooBKQPHm965du/YBWZ2+y7I8EpxbgSDgT+JFuqZuWRYgpYGwViqVTaTSAxmfp3O53O9QiQFL8Gsv8LyfFLyXjGHzuL8TrkQiAUtLS7/H7xMqLtyVubm5N8gd1IdN4na5e9HhHej1ZTCQeW0DKWj2kJo9vHe4BMKqjNaTQYsqeA0gS7anYqJssRGtqTHaqCrMzs7O5/P5H6rT09N3UqkUc00Qq74EDmBaCtSaFuwfdNDNvaO7EohS+GgZZYfCCmRSYUhoEqhyf6jVvdYKPSesxJipqak75IFroVDI4b1bCS+LcMFoYGjqEpSrLWZxSRFB98Eda+hZD39rdEzYaZvoDRWmsmHQIn3H+n4aYSUvEHYVF+70MAsPic3svmn1oVy3obbfZeZlY5Evffwg4aoaGviNaXahZ9tOMKW/LVRie8+GqckQpJPegUOcmyvJMRB2dRjXR1nDsmwoVRF8w3TI4fBTCcHe7g6UigWkS5/IC7Iag4XF10GLJ8EwOgOyjG4PihX0nhSCZFwFN3vHhVZVdItfJco1A8HbuEj7zoQEnsLc+urH8KW5DNy8cQlSqSR7trdXgrX1f4EUysKFi0vHlOiafSiWLYhFYug5ZWzeIKwDiUy84eU28X7HsFCBLlj2S84S80nEvx9/DHduXcdyJDogZ3r6LOvr6/+Bp/lPYf5CDrqGIeRmSqYSVGotmDqTHLr2xPXJDS4PC5Vi+BLzQrl6wCxmo7WJ09QVtFp+4wnc+PYVB7xXu3x5CaReA9otnTGP/56tDZRfq7cH5hLnFvOS2GV3knB3MbFRr+MkJJhiPIvzuHANtKYWNuHs2eyx7OnuX7uyBMW9Ak4qOzKo07pq6aYzzg3erQR5gEWjoAv4QLdBDRFw2+F+s96AhYUZXyFwcnICFPkZWy+2bQ8q3BtdN7kztyeFxsViHd3P6hLTZl2WUYFGBaanssfKEO8yAnCxRthvbetlt+zDz2FWd1OK4x7wwLAqUWz16g4kUlnMhhGGplatYTZtMe77TUSSrBzzAMUeU6iAh+EgJRzrE4WChE9q3/rmV+Bvf/8H0iiJFsNKNiHB7dtv+i7kTJOsHALbNJ36hkVCXBNGRw9UhrMwGpRCFA7ffecHUK3WMRNiPZOIB6pEG/tYL9kKgjcHSg0JFYBeJ9BeYiCRBS2Hs9nJwL+jxLezp2MYtoQE3mdlR71Wg4sLEyOBe2185NPajIwFj+F2s7APxVITF7DF8gh1C0MowalXNuH13Gu+PCAuZPV/Ad7ESnVzqwH5zRfQt4UMi5/RaBSefvYJfP/mVVYEjizdXVGJrlW3VqfddN2CjXwFnm1XWOHAEubRJ0Wyp589gW98/TXc7874trynAjw8nWZrNg14/KQIxWKDbWRIPE0vs6pVga3P1+Dmd5chl7vgW6YYRp1izs2r01BEx1p/9fFz5HydybNpo4DyZUXFjNuDwuYarKzcgHPnpgKdZrhZorrBn1Z78skuA88tRvIVWcVFa0F1bwN++pPbMDGROtFRjLgmVHfa5qX1qyhTrTbhWaHGygW+saSSW5ElqJY24O7dt0DTYoHliobm1yrnv/tUwOtYZdwi52MLhTJmVQvHv8y0oVAYSqUt+PHKm4HAD7M8zUW4VbF8Jeu76RQkMvGx2zsVxnPHMGj5bteA2fMxxvmg0c6dxEQPyIe1/egqcFyNL44nWfWGzhKXTbJZBUnhtAHLy0tDjxO9TuJGYeJGV3mJ6qaRKHTYenDXJSTDMLq4XbTR6rYjkzyrSDbMz53zpARf6O5Q7qUcj5IcN1NAjBRe+cCPy/mYbtdkS1bBcInB8zDUYfSRo2FGpVGeHTaX11HngAfcoIPmAnGsiXXOixe7LMU4oNAR0+e0gfJ5nDHcB11uxThuTwW8Tir8KpFKxeEX994emkVfJfq4+e9EIR6BxAn8hsyTeCno+wMxvHM5jgIUNajznZmfrDzqFLlSqcLzYg2aOp1g7EMiHgUt2ofFhVm2oT9pgnRznzB7RiGeC4JYjStUrVbh2U4D6Z8CLRGGqDYJnbYOjVYL/vnoU7hy+SJuhDIn9iDfB3PrH/PAMOr4naywU8bdeRa0WAK0eJxt3KmEYKcYahgera5j9fkdXyHaPTc/B+LW54cCjgJ0vsPj60l5bZgqmJ0mJJNpdtwiSTSRiWVFG9RQCBrNLpv4JNRhueQIIwfPFKAvpmmy3ZBYSgRJ93yS5kGHCW00aqzqbLdbUK2UoKUfoFfi7OXHoVcA+iOo6EUd8T7hpU6y1FarVep2uxl6ycG3dF5nkn6agtmX1gF7ZRtPsNM7XW+BfnBwRCVrpAe8ikivUxN6EdnpdICwq7Va7RFefJncE4vFHC/4VUJMOnK/zQ6nKmh1eqFBmdfAiYxuB5S2AglNAfPIA375L55E0xxknHa7zV501+v1R2qpVHowOzv7Mz6YXrWKIWucEqICM+cz0DYs2MMwWirtssMqahHcuEOvBRcXF1mV2vcZJDh40aAE/gA9iuBxq1p8oORyuac48O1oNJrlG5pRbydHJR5SPhZRGFVITrtjYB6IQDouw9IbC5DJTPreKrppQ5Yn2jQaDda3trYK29vb91R0RSOfz9/DNfDXbDbLBtEbQAIjvnb1qwy9lbn81eQrlRJu8IdVrgH0PxIEvlwuw8bGxs/RGw1pZWWFDdA07b35+Xn2rwakQBzjOJ3Z8ND1RTRueQJPtCEFcM3ijq/wPhr+Q8YWUuDwxR2LDncymcxv0+n0Ii1o7oX/BwWI+2j9zzHK/RIf/YlHTEcB/g8eGF8nEPBb4XD4NoK/itQ6L31BGtC/2yCe52jcVfz8CL/+EYHXybC8cvivAAMAeXd23OmZSPsAAAAASUVORK5CYII="
            ' The check catches only Nothing and an empty string. A whitespace-only location goes
            ' on to the file load, fails there, and ends with an empty string.
            Return
        End If
        ' Convert the image at the specified location to Base64
        Dim imagePath As String = System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, _iconFileLocation)
        Try
            ' Disposing the image releases the lock that Image.FromFile holds on the file.
            Using image As System.Drawing.Image = System.Drawing.Image.FromFile(imagePath)
                Using ms As New System.IO.MemoryStream()
                    ' Saving with RawFormat keeps the file's own image format instead of
                    ' converting it.
                    image.Save(ms, image.RawFormat)
                    ' ToArray copies the whole written buffer no matter where the stream's
                    ' position is, so the stream does not need rewinding after Save.
                    Dim imageBytes As Byte() = ms.ToArray()
                    ' Base64 turns every 3 bytes into 4 characters, so a 300-byte image becomes a
                    ' 400-character string.
                    _iconBase64 = Convert.ToBase64String(imageBytes)
                End Using
            End Using
        Catch ex As Exception

            Console.WriteLine("Error converting image to base64: " & ex.Message)
            ' A missing or unreadable file gives an empty string, not the default icon, and the
            ' error only reaches the console.
            _iconBase64 = "" ' Clear the Base64 data in case of an error
        End Try
    End Sub


End Class

Public Class FirmwareBank
    Public Property Bank As Integer

    Public Property Version As String

    ''' <summary>
    ''' The brackets are needed because Date is a Visual Basic keyword.
    ''' </summary>
    Public Property [Date] As DateTime

    Public Property IsSelected As Boolean = False
End Class
