Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Text
Imports System.Net
Public Class AxiaDeviceManagementFirmwareControl

    Public Shared Function SwitchFirmwareBank_SelectBank(url As String, ipaddr As String, bank As Integer, user As String, password As String) As Boolean
        ' Automatic redirects are off, so a 3xx reply comes back as the response itself instead of
        ' being followed; the methods below that expect a redirect rely on this to see it.
        Dim handler As New HttpClientHandler With {.AllowAutoRedirect = False}
        Dim client As New HttpClient(handler)

        Dim fullUrl As String = $"http://{ipaddr}" & url
        ' Basic authentication is preset on every request: the text "user:password" is
        ' ASCII-encoded and then Base64-encoded, so any non-ASCII character in either value is
        ' sent as '?'.
        client.DefaultRequestHeaders.Authorization =
            New AuthenticationHeaderValue(
                "Basic",
                Convert.ToBase64String(Encoding.ASCII.GetBytes($"{user}:{password}"))
            )
        client.DefaultRequestHeaders.Add("User-Agent", "iProbe/1.2.13.329")
        client.DefaultRequestHeaders.Add("Expect", "100-continue")
        client.DefaultRequestHeaders.ConnectionClose = False
        Dim content As New MultipartFormDataContent()
        ' Adding 48 turns the bank number into its ASCII digit, so bank 1 becomes byte 49 ("1")
        ' and bank 2 becomes byte 50 ("2"); only banks 0 to 9 give a single digit, and a sum
        ' outside 0 to 255 makes CByte throw an OverflowException.
        Dim bankContent As Byte() = {CByte(bank + 48)}
        ' The field name is passed with literal double quotes already around it, and the part body
        ' is the single digit byte.
        content.Add(New ByteArrayContent(bankContent), """FIRMWARE_BANK""")

        ' Send the POST request
        Dim response As HttpResponseMessage = client.PostAsync(fullUrl, content).GetAwaiter().GetResult()
        Dim responseBody = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

        ' Only an exact 200 counts as success; because redirects are not followed, a 3xx reply
        ' returns False here.
        If response.StatusCode = HttpStatusCode.OK Then
            Return True
        Else
            RpServer.logger.Info($"Expected HTTP 200, but got: {response.StatusCode} for URL: {url} for IP: {ipaddr}")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Reads the device's firmware page and reports whether a commit option is offered, together
    ''' with the bank number that is currently checked, or (False, -1) when no commit is pending or
    ''' the request did not return 200.
    ''' </summary>
    Public Shared Function CheckForCommitInput(url As String, ipaddr As String, user As String, password As String) As (Boolean, Integer)
        Dim handler As New HttpClientHandler With {.AllowAutoRedirect = False}
        Dim client As New HttpClient(handler)

        Dim fullUrl As String = $"http://{ipaddr}{url}"

        client.DefaultRequestHeaders.Authorization =
        New AuthenticationHeaderValue(
            "Basic",
            Convert.ToBase64String(Encoding.ASCII.GetBytes($"{user}:{password}"))
        )

        client.DefaultRequestHeaders.Add("User-Agent", "iProbe/1.2.13.329")
        client.DefaultRequestHeaders.ConnectionClose = False

        Dim response As HttpResponseMessage = client.GetAsync(fullUrl).GetAwaiter().GetResult()
        Dim responseBody = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

        If response.StatusCode = HttpStatusCode.OK Then
            Dim doc As New HtmlAgilityPack.HtmlDocument()
            doc.LoadHtml(responseBody)

            ' The XPath picks the first input named FIRMWARE_BANK that carries a checked
            ' attribute, whatever that attribute's value is.
            Dim checkedInput = doc.DocumentNode.SelectSingleNode("//input[@name='FIRMWARE_BANK' and @checked]")
            ' When no checked input exists, the text "unknown" stands in for the value, and the
            ' CInt calls below cannot convert it.
            Dim value = If(checkedInput IsNot Nothing, checkedInput.GetAttributeValue("value", "unknown"), "unknown")

            ' Either the visible phrase "commit this version" or a FIRMWARE_COMMIT field anywhere
            ' in the page counts as a pending commit, and both yield the checked bank number.
            If responseBody.Contains("commit this version") Then
                Return (True, CInt(value))
            Else
                If responseBody.Contains("FIRMWARE_COMMIT") Then
                    Return (True, CInt(value))
                End If
            End If
        Else
            RpServer.logger.Info($"Expected HTTP 200, but got: {response.StatusCode} for URL: {url} for IP: {ipaddr}")
        End If
        ' Reached for a non-200 reply and for a 200 page with neither marker; -1 marks "no bank".
        Return (False, -1)
    End Function
    ''' <summary>
    ''' Posts the bank digit the same way as SwitchFirmwareBank_SelectBank but under the field
    ''' FIRMWARE_COMMIT, which commits the selected bank instead of selecting it.
    ''' </summary>
    Public Shared Function CommitFirmwareBank_SelectBank(url As String, ipaddr As String, bank As Integer, user As String, password As String) As Boolean
        Dim handler As New HttpClientHandler With {.AllowAutoRedirect = False}
        Dim client As New HttpClient(handler)

        Dim fullUrl As String = $"http://{ipaddr}" & url
        client.DefaultRequestHeaders.Authorization =
            New AuthenticationHeaderValue(
                "Basic",
                Convert.ToBase64String(Encoding.ASCII.GetBytes($"{user}:{password}"))
            )
        client.DefaultRequestHeaders.Add("User-Agent", "iProbe/1.2.13.329")
        client.DefaultRequestHeaders.Add("Expect", "100-continue")
        client.DefaultRequestHeaders.ConnectionClose = False
        Dim content As New MultipartFormDataContent()
        Dim bankContent As Byte() = {CByte(48 + bank)}
        content.Add(New ByteArrayContent(bankContent), """FIRMWARE_COMMIT""")

        ' Send the POST request
        Dim response As HttpResponseMessage = client.PostAsync(fullUrl, content).GetAwaiter().GetResult()
        Dim responseBody = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()

        ' Redirects are not followed, so a 301, 302 or 303 reply is accepted as success along with
        ' 200; any other status is logged and returns False.
        If response.StatusCode = HttpStatusCode.OK Or response.StatusCode = HttpStatusCode.MovedPermanently OrElse response.StatusCode = HttpStatusCode.Found OrElse response.StatusCode = HttpStatusCode.SeeOther Then
            Return True
        Else
            RpServer.logger.Info($"[TaskManager] - CommitFirmwareBank_SelectBank - Expected HTTP 200, but got: {response.StatusCode} for URL: {url} for IP: {ipaddr}")
            Return False
        End If

    End Function

    ''' <summary>
    ''' Uploads a file from the local firmware folder as the multipart field FIRMWARE. A redirect is
    ''' treated as the expected outcome and is followed with a GET, and the method returns that
    ''' follow-up response, the original response, or Nothing on an error.
    ''' </summary>
    Public Shared Function CommitFirmware(url As String, ipaddr As String, filePath As String, user As String, password As String) As HttpResponseMessage
        Dim handler As New HttpClientHandler With {.AllowAutoRedirect = False}
        Dim client As New HttpClient(handler)

        Dim fullUrl As String = $"http://{ipaddr}{url}"
        client.DefaultRequestHeaders.Authorization =
            New AuthenticationHeaderValue(
                "Basic",
                Convert.ToBase64String(Encoding.ASCII.GetBytes($"{user}:{password}"))
            )
        client.DefaultRequestHeaders.Add("User-Agent", "iProbe/1.2.13.329")
        client.DefaultRequestHeaders.Add("Expect", "100-continue")
        client.DefaultRequestHeaders.ConnectionClose = False

        Dim content As New MultipartFormDataContent()
        ' The folder path is normalized to end in exactly one separator, so the prefix test below
        ' cannot match a sibling folder such as "firmware2" whose name merely starts with
        ' "firmware".
        Dim firmwareFolder As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "firmware")).TrimEnd(System.IO.Path.DirectorySeparatorChar) & System.IO.Path.DirectorySeparatorChar
        ' filePath may contain "..", so it is resolved to an absolute path before the check;
        ' "..\x.bin" resolves next to the firmware folder and fails the test.
        Dim firmwareFile As String = System.IO.Path.GetFullPath(System.IO.Path.Combine(firmwareFolder, filePath))
        If Not firmwareFile.StartsWith(firmwareFolder, StringComparison.OrdinalIgnoreCase) Then
            ' This exception and any failure in ReadAllBytes occur before the Try block, so they
            ' reach the caller instead of being turned into Nothing.
            Throw New IO.IOException($"File name '{filePath}' resolves outside the firmware folder.")
        End If
        Dim firmwareContent As Byte() = IO.File.ReadAllBytes(firmwareFile)
        ' The whole file is held in memory, and the caller's filePath is sent as the upload's file
        ' name.
        content.Add(New ByteArrayContent(firmwareContent), "FIRMWARE", filePath)

        ' Send the POST request
        Try
            Dim response As HttpResponseMessage = client.PostAsync(fullUrl, content).GetAwaiter().GetResult()
            ' Only 301, 302 and 303 lead to the follow-up request; a 200 or any other status is
            ' logged and the raw response is returned.
            If response.StatusCode = HttpStatusCode.MovedPermanently OrElse response.StatusCode = HttpStatusCode.Found OrElse response.StatusCode = HttpStatusCode.SeeOther Then
                Dim redirectLocation As Uri = response.Headers.Location
                If redirectLocation IsNot Nothing Then
                    ' Follow the redirect
                    Dim redirectClient As New HttpClient()
                    ' The follow-up client uses default handler settings and only carries the
                    ' Basic header, without the User-Agent or Expect headers of the upload.
                    redirectClient.DefaultRequestHeaders.Authorization = New AuthenticationHeaderValue("Basic", Convert.ToBase64String(Encoding.ASCII.GetBytes($"{user}:{password}")))
                    ' The Location value is appended after the host, which gives a correct address
                    ' when the device returns a path such as "/page".
                    Return redirectClient.GetAsync($"http://{ipaddr}{redirectLocation}").GetAwaiter().GetResult()
                Else
                    Console.WriteLine("Redirection location missing.")
                End If
            Else
                RpServer.logger.Info($"[TaskManager] - CommitFirmware - Expected HTTP 301, but got: {response.StatusCode} for URL: {url} for IP: {ipaddr}")
                Console.WriteLine($"Unexpected status code: {response.StatusCode}")
            End If
            ' Returned for non-redirect statuses and for a redirect without a Location header.
            Return response
        Catch ex As Exception
            RpServer.logger.Info($"[TaskManager] - CommitFirmware - Expected HTTP 301, but got Error: {ex.Message} for URL: {url} for IP: {ipaddr}")
        End Try
        Return Nothing
    End Function
    ''' <summary>
    ''' Selects a bank on devices that use the proc_system.cgi form, posting the bank text as-is
    ''' rather than converting it to a digit byte.
    ''' </summary>
    Public Shared Function SwitchFirmwareBankEngine_SelectBank(ipaddr As String, bank As String, user As String, password As String) As Boolean
        Dim baseUrl As New Uri($"http://{ipaddr}")

        ' Credentials are given to the handler instead of a preset header, so they are offered in
        ' answer to the server's authentication challenge.
        Using handler As New HttpClientHandler With {.AllowAutoRedirect = False, .Credentials = New NetworkCredential(user, password)}
            Using client As New HttpClient(handler)
                client.BaseAddress = baseUrl
                Dim formData As New MultipartFormDataContent()
                Dim bankContent As New StringContent(bank)
                ' StringContent adds a text/plain Content-Type header by default; removing it
                ' sends each part with only its form-data disposition.
                bankContent.Headers.ContentType = Nothing
                formData.Add(bankContent, "Bank01")
                Dim submitContent As New StringContent("Apply Selected Bank")
                submitContent.Headers.ContentType = Nothing
                ' The second field carries the submit button's name and caption, as a browser
                ' would send it.
                formData.Add(submitContent, "ChangeBank")

                ' Set headers (e.g., User-Agent)
                client.DefaultRequestHeaders.Add("User-Agent", "iProbe/1.2.13.329")
                client.DefaultRequestHeaders.Add("Expect", "100-continue")
                client.DefaultRequestHeaders.Add("Connection", "keep-alive")
                Try
                    ' Send the request and get the response
                    Dim response = client.PostAsync("/cgi-prg/proc_system.cgi", formData).GetAwaiter().GetResult()
                    Dim responseText As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    ' Success is judged from the body instead of the status code: the reply must
                    ' mention the confirm0.cgi page.
                    If responseText.Contains("confirm0.cgi") Then
                        Return True
                    End If
                    Return False
                Catch ex As HttpRequestException
                    Console.WriteLine($"Error: {ex.Message}")
                End Try
            End Using
        End Using
        ' Reached only after a caught HttpRequestException.
        Return False
    End Function

    ''' <summary>
    ''' Posts the url-encoded form YES=1 to proc_command0.cgi, and any 2xx status counts as success;
    ''' a 3xx is not followed here, so it returns False.
    ''' </summary>
    Public Shared Function SwitchFirmwareBank_EngineReset(ipaddr As String, user As String, password As String) As Boolean
        Dim baseUrl As New Uri($"http://{ipaddr}")

        Using handler As New HttpClientHandler With {.AllowAutoRedirect = False, .Credentials = New NetworkCredential(user, password)}
            Using client As New HttpClient(handler)
                client.BaseAddress = baseUrl
                ' Prepare POST data for switching the firmware bank
                Dim formData As New Dictionary(Of String, String) From {
                    {"YES", "1"}
                }

                Dim content As New FormUrlEncodedContent(formData)

                Try
                    ' Send the request and get the response
                    Dim response = client.PostAsync("/cgi-prg/proc_command0.cgi", content).GetAwaiter().GetResult()
                    Dim responseText As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    Return response.IsSuccessStatusCode
                Catch ex As HttpRequestException
                    Console.WriteLine($"Error: {ex.Message}")
                End Try
            End Using
        End Using
        Return False
    End Function
    ''' <summary>
    ''' Sends the same fields, to the same endpoint, with the same success test as
    ''' SwitchFirmwareBankEngine_SelectBank.
    ''' </summary>
    Public Shared Function CommitFirmwareBankEngine_SelectBank(ipaddr As String, bank As String, user As String, password As String) As Boolean
        Dim baseUrl As New Uri($"http://{ipaddr}")

        Using handler As New HttpClientHandler With {.AllowAutoRedirect = False, .Credentials = New NetworkCredential(user, password)}
            Using client As New HttpClient(handler)
                client.BaseAddress = baseUrl
                Dim formData As New MultipartFormDataContent()
                Dim bankContent As New StringContent(bank)
                bankContent.Headers.ContentType = Nothing
                formData.Add(bankContent, "Bank01")
                Dim submitContent As New StringContent("Apply Selected Bank")
                submitContent.Headers.ContentType = Nothing
                formData.Add(submitContent, "ChangeBank")

                ' Set headers (e.g., User-Agent)
                client.DefaultRequestHeaders.Add("User-Agent", "iProbe/1.2.13.329")
                client.DefaultRequestHeaders.Add("Expect", "100-continue")
                client.DefaultRequestHeaders.Add("Connection", "keep-alive")
                Try
                    ' Send the request and get the response
                    Dim response = client.PostAsync("/cgi-prg/proc_system.cgi", formData).GetAwaiter().GetResult()
                    Dim responseText As String = response.Content.ReadAsStringAsync().GetAwaiter().GetResult()
                    If responseText.Contains("confirm0.cgi") Then
                        Return True
                    End If
                    Return False
                Catch ex As HttpRequestException
                    Console.WriteLine($"Error: {ex.Message}")
                End Try
            End Using
        End Using
        Return False
    End Function
End Class
