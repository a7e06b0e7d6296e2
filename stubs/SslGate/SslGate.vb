' Stand-in for a VPN-Key-TLS device and its SSLGate app (start.exe on the device's drive), as
' shared/DEVICE.md describes them. Started in the drive folder, it serves the device over local HTTP
' at the address that the folder's sslgate.url names, and writes one where there is none yet.
' Device settings, as name=value arguments: cpu (A), version (503), build (12), button (1 or 0),
' serial (0123456789AB) and the PIN of each account: user (12345678), admin (87654321).
' It keeps what the program sends: certificates as objects, the BS configuration (also written to
' bs.cms beside it) and the image that FIN_UPD_ID reboots into.
Module SslGate
    Const ERR_COMMAND As Integer = 2 'Неизвестная команда
    Const ERR_SESSION As Integer = 3 'Неизвестный или завершённый сеанс
    Const ERR_PIN As Integer = 4 'Неверный PIN-код или учётная запись
    Const ERR_OBJECT As Integer = 5 'Нет такого объекта
    Const ERR_BLOCK As Integer = 6 'Блок прошивки не по порядку

    Private g_settings As New Dictionary(Of String, String) From {{"cpu", "A"}, {"version", "503"}, {"build", "12"}, {"button", "1"}, {"serial", "0123456789AB"}}
    Private g_pins As New Dictionary(Of String, String) From {{"user", "12345678"}, {"admin", "87654321"}}
    Private g_objects As New List(Of String()) 'id, тип, текст, серийный номер
    Private g_sessions As New List(Of String)
    Private g_image As New System.Text.StringBuilder()
    Private g_blocks As Long

    Sub Main(ByVal args() As String)
        For Each i_arg As String In args
            Dim i_pair() As String = i_arg.Split(New Char() {"="c}, 2)
            If i_pair.Length = 2 Then
                If g_pins.ContainsKey(i_pair(0)) Then g_pins(i_pair(0)) = i_pair(1) Else g_settings(i_pair(0)) = i_pair(1)
            End If
        Next

        Dim i_url As String
        If IO.File.Exists("sslgate.url") Then
            i_url = IO.File.ReadAllLines("sslgate.url")(1).Substring(4)
        Else
            Dim i_probe As New Net.Sockets.TcpListener(Net.IPAddress.Loopback, 0)
            i_probe.Start()
            i_url = "http://127.0.0.1:" & CType(i_probe.LocalEndpoint, Net.IPEndPoint).Port & "/vpnkeylocal/" & NewId()
            i_probe.Stop()
        End If
        Dim i_sid0 As String = i_url.Substring(i_url.Length - 34)

        Dim i_listener As New Net.HttpListener()
        i_listener.Prefixes.Add(i_url.Substring(0, i_url.Length - 34))
        i_listener.Start()
        IO.File.WriteAllText("sslgate.url", "[InternetShortcut]" & vbCrLf & "URL=" & i_url & vbCrLf)
        Do
            Dim i_context As Net.HttpListenerContext = i_listener.GetContext()
            Dim i_fields = Web.HttpUtility.ParseQueryString(New IO.StreamReader(i_context.Request.InputStream).ReadToEnd())
            Dim i_path As String = i_context.Request.Url.AbsolutePath
            Dim i_sid As String = i_path.Substring(i_path.LastIndexOf("/") + 1)
            Dim i_answer As String
            If i_sid = i_sid0 Then
                i_answer = Command0(i_fields)
            ElseIf g_sessions.Contains(i_sid) Then
                i_answer = Command1(i_fields)
            Else
                i_answer = Result(ERR_SESSION)
            End If

            Dim i_bytes() As Byte = System.Text.Encoding.UTF8.GetBytes(i_answer)
            i_context.Response.ContentType = "text/plain; charset=utf-8"
            i_context.Response.OutputStream.Write(i_bytes, 0, i_bytes.Length)
            i_context.Response.Close()

            If i_fields("id") = "FIN_UPD_ID" AndAlso g_sessions.Contains(i_sid) Then Reboot()
        Loop
    End Sub

    Private Function Command0(ByVal i_fields As Specialized.NameValueCollection) As String
        Select Case i_fields("id")
            Case "GET_SYS_INFO_ID"
                Command0 = "devcfg=""VPNK" & g_settings("cpu") & "_VT" & g_settings("version") & If(g_settings("button") = "1", "BU", "") & _
                           """ buildid=""" & g_settings("build") & """ serial=""" & g_settings("serial") & """ " & Result(1)
            Case "LOGIN"
                If Not g_pins.ContainsKey(i_fields("user") & "") OrElse g_pins(i_fields("user")) <> i_fields("pin") Then Return Result(ERR_PIN)
                Dim i_sid1 As String = NewId()
                g_sessions.Add(i_sid1)
                Command0 = "sid2=""" & i_sid1 & """ " & Result(1)
            Case Else
                Command0 = Result(ERR_COMMAND)
        End Select
    End Function

    Private Function Command1(ByVal i_fields As Specialized.NameValueCollection) As String
        Select Case i_fields("id")
            Case "GET_OBJ_LIST_ID"
                Dim i_list As String = ""
                For Each i_obj In g_objects.FindAll(Function(o) o(1) = i_fields("obj_type"))
                    i_list &= i_obj(0) & ";"
                Next
                Command1 = "data=""" & i_list & """ " & Result(1)
            Case "GET_OBJ_CERT_D_ID"
                Dim i_obj() As String = g_objects.Find(Function(o) o(0) = i_fields("obj_id"))
                If i_obj Is Nothing Then Return Result(ERR_OBJECT)
                Command1 = "data=""" & i_obj(2) & """ " & Result(1)
            Case "GET_CERT_ID"
                Dim i_obj() As String = g_objects.Find(Function(o) o(3) = i_fields("serial"))
                Command1 = "data=""" & If(i_obj Is Nothing, "", i_obj(2)) & """ " & Result(1)
            Case "SET_CERT_D_ID"
                Dim i_pem As String = i_fields("data")
                Dim i_base64 As String = i_pem.Substring(i_pem.IndexOf("-----", 5) + 5).Split("-"c)(0)
                Dim i_cert As New Security.Cryptography.X509Certificates.X509Certificate(Convert.FromBase64String(i_base64))
                Dim i_type As String = If(i_cert.Subject = i_cert.Issuer, "2", "5")
                g_objects.Add(New String() {(g_objects.Count + 1).ToString("00000000"), i_type, i_pem, i_cert.GetSerialNumberString()})
                Command1 = Result(1)
            Case "SET_MC_D_ID"
                IO.File.WriteAllText("bs.cms", i_fields("data"))
                Command1 = Result(1)
            Case "INIT_UPD_ID"
                g_image.Length = 0
                g_blocks = 0
                Command1 = Result(1)
            Case "SET_UPD_D_ID"
                If i_fields("blocknum") <> CStr(g_blocks + 1) Then Return Result(ERR_BLOCK)
                g_image.Append(i_fields("data"))
                g_blocks += 1
                Command1 = Result(1)
            Case "FIN_UPD_ID"
                Command1 = Result(1)
            Case Else
                Command1 = Result(ERR_COMMAND)
        End Select
    End Function

    Private Function NewId() As String
        NewId = (Guid.NewGuid().ToString("N") & Guid.NewGuid().ToString("N")).Substring(0, 34)
    End Function

    Private Sub Reboot()
        Dim i_version = System.Text.RegularExpressions.Regex.Match(g_image.ToString(), "_VT(\d+)")
        Dim i_build = System.Text.RegularExpressions.Regex.Match(g_image.ToString(), "buildid=""(\d+)""")
        If i_version.Success Then g_settings("version") = i_version.Groups(1).Value
        If i_build.Success Then g_settings("build") = i_build.Groups(1).Value
        g_sessions.Clear()
    End Sub

    Private Function Result(ByVal i_code As Integer) As String
        Result = "result=""" & i_code & """"
    End Function
End Module
