' Stand-in for two servers the library talks to that can't be had here: the maker's central API
' (clsMainM.apiUrl: AuthApi, GetData, AllowUser, AllowUserSave, Values) and TaxPro's e-invoice API
' (auth and Invoice/Cancel at clsMainM.TaxProServers). Only the calls the library makes, answered
' in the shapes it reads. HttpListener on 127.0.0.1; seeded from a JSON file; its state lives in
' memory while it runs.
'   mono GstApiServer.exe <port> <seed.json>
' The seed: {"Registrations": [{RegistrationNo, AspUserId, AspPassword, GSTIN, UserName, Passwd,
' AuthToken, TokenExpiry, AllowedUsers: [operator codes]}], "AspAccounts": [{AspUserId, Password}],
' "PortalUsers": [{Gstin, UserName, Password}]}. A registration's AuthToken counts as a token
' TaxPro issued earlier for its GSTIN and user.
Module Program
    Class Registration
        Public RegistrationNo, AspUserId, AspPassword, GSTIN, UserName, Passwd, AuthToken, TokenExpiry As String
        Public AllowedUsers As New List(Of Integer)
    End Class

    Class Account
        Public AspUserId, Gstin, UserName, Password As String
    End Class

    Class Seed
        Public Registrations As New List(Of Registration)
        Public AspAccounts As New List(Of Account)
        Public PortalUsers As New List(Of Account)
    End Class

    Class IssuedToken
        Public Gstin, UserName As String
        Public Expiry As Date
    End Class

    Const TimeFormat As String = "yyyy-MM-dd HH:mm:ss"
    Private data As Seed
    Private ReadOnly tokens As New Dictionary(Of String, IssuedToken)
    Private ReadOnly cancelled As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

    Sub Main(args As String())
        If args.Length < 2 Then
            Console.Error.WriteLine("usage: GstApiServer <port> <seed.json>")
            Environment.Exit(2)
        End If
        data = JsonConvert.DeserializeObject(Of Seed)(IO.File.ReadAllText(args(1)))
        For Each r As Registration In data.Registrations
            If r.AuthToken <> "" Then
                Dim expiry As Date = Date.MaxValue
                If r.TokenExpiry <> "" Then expiry = Date.ParseExact(r.TokenExpiry, TimeFormat, Globalization.CultureInfo.InvariantCulture)
                tokens(r.AuthToken) = New IssuedToken With {.Gstin = r.GSTIN, .UserName = r.UserName, .Expiry = expiry}
            End If
        Next
        Dim listener As New HttpListener
        listener.Prefixes.Add("http://127.0.0.1:" & args(0) & "/")
        listener.Start()
        Console.WriteLine("Listening on http://127.0.0.1:" & args(0))
        Console.Out.Flush()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim status As Integer = 200
            Dim reply As String
            Try
                reply = Answer(context.Request)
                If reply Is Nothing Then
                    status = 404
                    reply = "{""Message"":""No such route""}"
                End If
            Catch ex As Exception
                status = 400
                reply = JsonConvert.SerializeObject(New With {.Message = ex.Message})
            End Try
            Dim bytes As Byte() = System.Text.Encoding.UTF8.GetBytes(reply)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json; charset=utf-8"
            context.Response.ContentLength64 = bytes.Length
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Answer(request As HttpListenerRequest) As String
        Dim path As String = request.Url.AbsolutePath.Trim("/"c).ToLowerInvariant()
        Dim parts As String() = request.Url.AbsolutePath.Trim("/"c).Split("/"c).Select(Function(s) Uri.UnescapeDataString(s)).ToArray()
        Dim reg As Registration = data.Registrations.FirstOrDefault(Function(r) r.RegistrationNo = parts(parts.Length - 1))
        Dim q As Specialized.NameValueCollection = request.QueryString
        Dim post As Boolean = request.HttpMethod = "POST"

        If Not post AndAlso path.StartsWith("api/authapi/") AndAlso parts.Length = 6 Then
            If reg Is Nothing Then Return "{""Status"":""0"",""Result"":""""}"
            Return JsonConvert.SerializeObject(New With {.Status = "1", .Result = Guid.NewGuid().ToString("N")})
        ElseIf Not post AndAlso path.StartsWith("api/getdata/") AndAlso parts.Length = 3 Then
            If reg Is Nothing Then Return "[]"
            Return JsonConvert.SerializeObject({New With {.GSTIN = If(reg.GSTIN, ""), .UserName = If(reg.UserName, ""),
                .Passwd = If(reg.Passwd, ""), .AuthToken = If(reg.AuthToken, ""), .TokenExpiry = If(reg.TokenExpiry, ""),
                .AspUserId = reg.AspUserId, .AspPassword = reg.AspPassword}})
        ElseIf Not post AndAlso path.StartsWith("api/allowuser/") AndAlso parts.Length = 3 Then
            Return JsonConvert.SerializeObject(If(reg Is Nothing, New List(Of Integer), reg.AllowedUsers))
        ElseIf post AndAlso path.StartsWith("api/allowusersave/") AndAlso parts.Length = 3 Then
            If reg Is Nothing Then Return "0"
            reg.AllowedUsers = Body(request).Select(Function(u) CInt(u("operatorCode"))).Distinct().ToList()
            Return reg.AllowedUsers.Count.ToString()
        ElseIf post AndAlso path = "api/values" Then
            Dim login As JToken = Body(request)
            reg = data.Registrations.FirstOrDefault(Function(r) r.RegistrationNo = CStr(login("LicNo")))
            If reg Is Nothing Then Return "0"
            reg.GSTIN = CStr(login("GSTIN"))
            reg.UserName = CStr(login("UserName"))
            reg.Passwd = CStr(login("Passwd"))
            Return "1"
        ElseIf post AndAlso path.StartsWith("api/values/") AndAlso parts.Length = 3 Then
            If reg Is Nothing Then Return "0"
            Dim tokenAndExpiry As JToken = Body(request)
            reg.AuthToken = CStr(tokenAndExpiry(0))
            reg.TokenExpiry = CStr(tokenAndExpiry(1))
            Return "1"
        ElseIf Not post AndAlso path = "eivital/dec/v1.04/auth" Then
            If Not AspAccountKnown(q) Then Return Failure("ASP01", "Invalid ASP user id or password.")
            If Not data.PortalUsers.Any(Function(u) String.Equals(u.Gstin, q("Gstin"), StringComparison.OrdinalIgnoreCase) AndAlso
                                            u.UserName = q("user_name") AndAlso u.Password = q("eInvPwd")) Then
                Return Failure("AUTH01", "Invalid GSTIN, e-invoice user name or password.")
            End If
            Dim token As String = Guid.NewGuid().ToString("N")
            Dim issued As New IssuedToken With {.Gstin = q("Gstin"), .UserName = q("user_name"), .Expiry = Date.Now.AddHours(6)}
            tokens(token) = issued
            Return JsonConvert.SerializeObject(New With {.Status = "1", .Data = New With {.AuthToken = token, .TokenExpiry = issued.Expiry.ToString(TimeFormat)}})
        ElseIf post AndAlso path = "eicore/dec/v1.03/invoice/cancel" Then
            If Not AspAccountKnown(q) Then Return Failure("ASP01", "Invalid ASP user id or password.")
            Dim issued As IssuedToken = Nothing
            If Not tokens.TryGetValue(If(q("AuthToken"), ""), issued) OrElse issued.Expiry < Date.Now OrElse
               Not String.Equals(issued.Gstin, q("Gstin"), StringComparison.OrdinalIgnoreCase) OrElse issued.UserName <> q("user_name") Then
                Return Failure("AUTH02", "Invalid or expired token for this GSTIN and user.")
            End If
            Dim cancel As JToken = Body(request)
            Dim irn As String = CStr(cancel("Irn"))
            If String.IsNullOrEmpty(irn) Then Return Failure("IRN01", "IRN is missing.")
            If Not {"1", "2", "3", "4"}.Contains(CStr(cancel("CnlRsn"))) Then Return Failure("IRN02", "Invalid cancel reason.")
            ' Any IRN that is not empty and has a reason code from 1 to 4 is cancelled here.
            ' Nothing checks that the IRN was ever generated for this GSTIN, or that the request
            ' falls within the 24 hours after generation in which the government e-invoice system
            ' accepts a cancellation. A repeat cancel gets IRN03 only while this process runs,
            ' because the set of cancelled IRNs is kept in memory.
            If cancelled.ContainsKey(irn) Then Return Failure("IRN03", "IRN is already cancelled.")
            cancelled(irn) = Date.Now.ToString(TimeFormat)
            Return JsonConvert.SerializeObject(New With {.Status = "1", .Data = JsonConvert.SerializeObject(New With {.Irn = irn, .CancelDate = cancelled(irn)})})
        End If
        Return Nothing
    End Function

    Private Function AspAccountKnown(q As Specialized.NameValueCollection) As Boolean
        Return data.AspAccounts.Any(Function(a) a.AspUserId = q("aspid") AndAlso a.Password = q("password"))
    End Function

    Private Function Failure(code As String, message As String) As String
        Return JsonConvert.SerializeObject(New With {.Status = "0", .ErrorDetails = {New With {.ErrorCode = code, .ErrorMessage = message}}})
    End Function

    ' APIRespoins serializes the object it posts and hands that text to RestSharp's AddBody: seen
    ' here, a JSON object or a list of objects arrives as it is, the token array arrives serialized
    ' again (a JSON string holding its JSON); TaxPro's caller sends the JSON itself. Both are read.
    Private Function Body(request As HttpListenerRequest) As JToken
        Dim settings As New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}
        Dim text As String = New IO.StreamReader(request.InputStream, System.Text.Encoding.UTF8).ReadToEnd()
        Dim token As JToken = JsonConvert.DeserializeObject(Of JToken)(text, settings)
        If token IsNot Nothing AndAlso token.Type = JTokenType.String Then token = JsonConvert.DeserializeObject(Of JToken)(token.ToString(), settings)
        Return token
    End Function
End Module
