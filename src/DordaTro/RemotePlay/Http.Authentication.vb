Option Compare Text

Imports System.IO
Imports Newtonsoft.Json
Imports System.Runtime.CompilerServices
Imports WebSocketSharp
Imports WebSocketSharp.Net
Imports System.Security.Cryptography
Imports LiteDB
Imports System.Web
Imports System.Text

Namespace DordaTro.RemotePlay

    Partial Public Class Http

        ''' <summary>
        ''' Parses an Authorization header of the form "Basic &lt;base64&gt;", decodes the Base64 as
        ''' ISO-8859-1 and checks the user name and password against the "users" collection. It
        ''' answers False for a missing or non-Basic header, a credential without a colon, an
        ''' unknown user or a wrong password. A Base64 string that does not decode throws out of the
        ''' method.
        ''' </summary>
        Public Function AuthenticateFromBasicAuth(request As HttpListenerRequest) As Boolean


            Dim basicAuth As String = request.Headers("Authorization")
            If basicAuth IsNot Nothing AndAlso basicAuth.StartsWith("Basic") Then

                Dim encoded As String = basicAuth.Substring("Basic ".Length).Trim()
                Dim cred As String = Encoding.GetEncoding("iso-8859-1").GetString(Convert.FromBase64String(encoded))

                ' Only the first colon splits the credential, so the password may contain colons:
                ' "alice:pa:ss" gives split 5, user "alice" and password "pa:ss".
                Dim split = cred.IndexOf(":"c)
                If split < 0 Then Return False

                Dim username = cred.Substring(0, split)
                Dim password = cred.Substring(split + 1)

                'check if user and pass match to our map and return true/false
                Dim users = db.GetCollection(Of rpuser)("users")
                users.EnsureIndex(Function(x) x.Username)
                ' SingleOrDefault gives Nothing for no match and throws if two users share the
                ' name, so user names must stay unique.
                Dim user = users.Find(Function(x) x.Username.Equals(username)).SingleOrDefault

                If user IsNot Nothing Then
                    Dim upass = PasswordHash.Decode(user.Password)
                    ' The ordinal comparison keeps the password check case-sensitive, even though
                    ' Option Compare Text makes the file's = comparisons ignore case.
                    If String.Equals(password, upass, StringComparison.Ordinal) Then
                        Return True
                    Else
                        'invalid password
                        Return False
                    End If
                End If

            End If

            Return False

        End Function

        ''' <summary>
        ''' Returns the whole stream as an array. A MemoryStream is copied with ToArray, which
        ''' ignores its Position; any other stream is copied from its current position to its end.
        ''' ProcessGet uses it to read embedded resources.
        ''' </summary>
        Public Function ReadAllBytes(instream As Stream) As Byte()
            ' Is the stream already a MemoryStream?
            Dim memoryStream = TryCast(instream, MemoryStream)
            If memoryStream IsNot Nothing Then
                ' Handle this as a special case for memory streams
                Return memoryStream.ToArray()
            Else
                ' Stream is of generic type, create a new MemoryStream and
                ' copy the data to that stream, then return the bytes
                Using m = New MemoryStream()
                    instream.CopyTo(m)
                    Return m.ToArray()
                End Using
            End If
        End Function


        ''' <summary>
        ''' Parses and checks the header exactly as AuthenticateFromBasicAuth does, but hands back
        ''' the matched user record instead of a flag, and Nothing wherever that method returns
        ''' False.
        ''' </summary>
        Public Function GetUserFromBasicAuth(request As HttpListenerRequest) As rpuser

            Dim basicAuth As String = request.Headers("Authorization")
            If basicAuth IsNot Nothing AndAlso basicAuth.StartsWith("Basic") Then

                Dim encoded As String = basicAuth.Substring("Basic ".Length).Trim()
                Dim cred As String = Encoding.GetEncoding("iso-8859-1").GetString(Convert.FromBase64String(encoded))

                Dim split = cred.IndexOf(":"c)
                If split < 0 Then Return Nothing

                Dim username = cred.Substring(0, split)
                Dim password = cred.Substring(split + 1)

                'check if user and pass match to our map and return the user
                Dim users = db.GetCollection(Of rpuser)("users")
                users.EnsureIndex(Function(x) x.Username)
                Dim user = users.Find(Function(x) x.Username.Equals(username)).SingleOrDefault

                If user IsNot Nothing Then
                    Dim upass = PasswordHash.Decode(user.Password)
                    If String.Equals(password, upass, StringComparison.Ordinal) Then
                        Return user
                    Else
                        'invalid password
                        Return Nothing
                    End If
                End If

            End If

            Return Nothing

        End Function

        ''' <summary>
        ''' Looks up the session record named by the Authorization header, with every "Bearer "
        ''' removed. It grants the request only while the record's Expirey lies in the future and
        ''' its Read or Write flag matches the Permission asked for. An expired record is marked
        ''' IsExpired and saved back to "cookies".
        ''' </summary>
        Public Function CheckBearerToken(req As HttpListenerRequest, Permission As String) As CheckTokenReponse
            Dim response As New CheckTokenReponse

            If req.Headers("Authorization") Is Nothing Then
                response.isSuccess = False
                response.Message = "No Authorization Header Present"
                Return response
            End If

            'Locate the session cookie (If Null, Bail)...
            Dim RPC As RPCookie = Helpers.getTokenBySessionID(db, req.Headers("Authorization").Replace("Bearer ", ""))

            If RPC IsNot Nothing Then

                Dim expiry As DateTime
                ' The text must match the exact UTC form year-month-dayThour:minute:secondZ; if
                ' parsing fails, expiry stays DateTime.MinValue and the token is handled as
                ' expired.
                DateTime.TryParseExact(RPC.Expirey, "yyyy-MM-ddTHH:mm:ssZ", System.Globalization.CultureInfo.InvariantCulture, System.Globalization.DateTimeStyles.AssumeUniversal Or System.Globalization.DateTimeStyles.AdjustToUniversal, expiry)

                If expiry > DateTime.UtcNow Then

                    ' Under Option Compare Text, "read" also selects the Read check. Any
                    ' Permission other than Read or Write gets the refusal, whose message reads
                    ' for example "ClientID Does Not Write Permission".
                    If Permission = "Read" And RPC.Read Then
                        response.isSuccess = True
                        response.Message = ""
                        Return response
                    ElseIf Permission = "Write" And RPC.Write Then
                        response.isSuccess = True
                        response.Message = ""
                        Return response
                    Else
                        response.isSuccess = False
                        response.Message = "ClientID Does Not " + Permission + " Permission"
                        Return response
                    End If
                Else

                    RPC.IsExpired = True
                    db.GetCollection(Of RPCookie)("cookies").Update(RPC)

                    response.isSuccess = False
                    response.Message = "Token as Expired"
                    Return response
                End If

            Else

                response.isSuccess = False
                response.Message = "Token as Expired"
                Return response

            End If

        End Function


    End Class

End Namespace
