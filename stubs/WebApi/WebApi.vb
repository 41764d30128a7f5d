' Stand-in for the service's web API (settings field 9), which can't be had here. Arguments: the
' base URL, the user and password that it accepts, and the folder that receives the uploads.
' POST /token checks the form's credentials and issues a new random bearer token; POST to one of
' the service's endpoints with an issued token stores the body as <endpoint><number>.json in the
' folder; a missing or unknown token gets 401, a wrong login 400, any other path 404.
Module WebApi
    Sub Main(ByVal args() As String)
        Dim endpoints() As String = {"productmaster", "customermaster", "pricedata", "stockandsale", "transactionmaster"}
        Dim tokens As New List(Of String)
        Dim received As Integer = 0
        Dim listener As New HttpListener()
        listener.Prefixes.Add(args(0).TrimEnd("/"c) & "/")
        listener.Start()
        Do
            Dim context As HttpListenerContext = listener.GetContext()
            Dim body As String
            Using reader As New StreamReader(context.Request.InputStream)
                body = reader.ReadToEnd()
            End Using
            Dim route As String = context.Request.Url.AbsolutePath
            Dim posted As Boolean = context.Request.HttpMethod = "POST"
            Dim status As Integer = 404
            Dim answer As String = "{""error"":""not found""}"

            If posted And route = "/token" Then
                Dim form As New Dictionary(Of String, String)
                For Each pair As String In body.Split("&"c)
                    Dim parts() As String = pair.Split("="c)
                    If parts.Length = 2 Then form(parts(0)) = Uri.UnescapeDataString(parts(1).Replace("+", " "))
                Next
                If form.ContainsKey("username") AndAlso form.ContainsKey("password") AndAlso form.ContainsKey("grant_type") _
                    AndAlso form("username") = args(1) AndAlso form("password") = args(2) AndAlso form("grant_type") = "password" Then
                    Dim token As String = Guid.NewGuid().ToString("N")
                    tokens.Add(token)
                    status = 200
                    answer = "{""access_token"":""" & token & """,""token_type"":""bearer""}"
                Else
                    status = 400
                    answer = "{""error"":""invalid_grant""}"
                End If
            ElseIf posted And route.StartsWith("/api/") AndAlso endpoints.Contains(route.Substring(5)) Then
                Dim authorization As String = If(context.Request.Headers("Authorization"), "")
                If authorization.StartsWith("bearer ", StringComparison.OrdinalIgnoreCase) AndAlso tokens.Contains(authorization.Substring(7)) Then
                    received += 1
                    File.WriteAllText(Path.Combine(args(3), route.Substring(5) & received & ".json"), body)
                    status = 200
                    answer = "{""status"":""ok""}"
                Else
                    status = 401
                    answer = "{""error"":""unauthorized""}"
                End If
            End If

            Dim bytes() As Byte = Encoding.UTF8.GetBytes(answer)
            context.Response.StatusCode = status
            context.Response.ContentType = "application/json"
            context.Response.OutputStream.Write(bytes, 0, bytes.Length)
            context.Response.Close()
        Loop
    End Sub
End Module
