' Stand-in for the product's sign-in service, which can't be had here; not the real service.
' Usage: GalviTo.ServiceStub.exe <port> <data folder>. On http://127.0.0.1:<port>/ it serves
' <data folder>/config.json at config.php, answers login.php from <data folder>/accounts.json,
' serves the folder's other files at files/<name> and prints a line for each request.
Imports System.IO
Imports System.Net
Imports System.Text
Imports System.Text.RegularExpressions
Imports Newtonsoft.Json.Linq

Public Module ServiceStub
    ' Each account's device ids, remembered while the stand-in runs.
    Private ReadOnly devices As New Dictionary(Of String, HashSet(Of String))(StringComparer.OrdinalIgnoreCase)
    ' Auto-login tokens handed out, and whom they sign in.
    Private ReadOnly sessions As New Dictionary(Of String, String)

    Sub Main(args As String())
        Serve(Integer.Parse(args(0)), args(1))
    End Sub

    Public Sub Serve(port As Integer, dataFolder As String)
        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"Service stand-in on http://127.0.0.1:{port}/ with data from {dataFolder}")
        Do
            Dim context = listener.GetContext()
            Dim page = context.Request.Url.AbsolutePath.TrimStart("/"c)
            Dim status = 200
            Dim body As Byte()
            Dim outcome As String
            Try
                If page = "config.php" Then
                    body = File.ReadAllBytes(Path.Combine(dataFolder, "config.json"))
                    outcome = "config"
                ElseIf page = "login.php" Then
                    Dim request = JObject.Parse(New StreamReader(context.Request.InputStream).ReadToEnd())
                    Dim reply = Login(request, dataFolder, port)
                    body = Encoding.UTF8.GetBytes(reply.ToString())
                    outcome = $"login={request("login")} device_id={request("device_id")} detections=[{String.Join(",", If(request("detections"), New JArray()))}] -> {If(reply("error"), "ok")}"
                ElseIf page = "autologin.php" AndAlso sessions.ContainsKey(If(context.Request.QueryString("token"), "")) Then
                    outcome = "signed in as " & sessions(context.Request.QueryString("token"))
                    body = Encoding.UTF8.GetBytes(outcome)
                ElseIf page.StartsWith("files/") AndAlso File.Exists(Path.Combine(dataFolder, Path.GetFileName(page))) Then
                    body = File.ReadAllBytes(Path.Combine(dataFolder, Path.GetFileName(page)))
                    outcome = $"{body.Length} bytes"
                Else
                    status = 404
                    outcome = "not found"
                    body = Encoding.UTF8.GetBytes(outcome)
                End If
            Catch ex As Exception
                status = 400
                outcome = "bad request: " & ex.Message
                body = Encoding.UTF8.GetBytes(outcome)
            End Try
            Console.WriteLine($"{page} {status} {outcome}")
            context.Response.StatusCode = status
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Sub

    Private Function Login(request As JObject, dataFolder As String, port As Integer) As JObject
        Dim name = CStr(request("login"))
        Dim deviceId = If(CStr(request("device_id")), "")
        If Not Regex.IsMatch(deviceId, "^[0-9a-fA-F]{64}$") Then Return Failed("invalid_device_id")

        Dim account = JArray.Parse(File.ReadAllText(Path.Combine(dataFolder, "accounts.json"))).FirstOrDefault(
            Function(a) (String.Equals(CStr(a("email")), name, StringComparison.OrdinalIgnoreCase) OrElse
                         String.Equals(CStr(a("username")), name, StringComparison.OrdinalIgnoreCase)) AndAlso
                        CStr(a("password")) = CStr(request("password")))
        If account Is Nothing Then Return Failed("invalid_credentials")
        If Not CBool(account("verified")) Then Return Failed("email_not_verified")
        If CBool(account("banned")) Then Return Failed("account_banned")

        Dim email = CStr(account("email"))
        If Not devices.ContainsKey(email) Then devices(email) = New HashSet(Of String)(StringComparer.OrdinalIgnoreCase)
        Dim maxMachines = CInt(account("max_machines"))
        If Not devices(email).Contains(deviceId) AndAlso devices(email).Count >= maxMachines Then
            Dim reply = Failed("machine_limit_reached")
            reply("max_allowed") = maxMachines
            Return reply
        End If
        devices(email).Add(deviceId)

        Dim token = Guid.NewGuid().ToString("N")
        sessions(token) = CStr(account("username"))
        Return New JObject From {{"ok", True}, {"auto_login_url", $"http://127.0.0.1:{port}/autologin.php?token={token}"}}
    End Function

    Private Function Failed(code As String) As JObject
        Return New JObject From {{"ok", False}, {"error", code}}
    End Function
End Module
