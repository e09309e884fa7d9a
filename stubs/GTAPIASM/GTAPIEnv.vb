' Stand-in for the GTAPIASM SIP SDK, which can't be had here. It keeps only the calls that this
' program makes, and does a SIP registrar's work over UDP (RFC 3261): digest authentication (MD5)
' of the accounts added with ProxySetUserInfo, and one queued event for each registration,
' unregistration or expiry, handed out by GetGTAPIEvent.
Public Class GTAPIEnv
    ' The headers read or copied here; the first five have the compact forms in Compact.
    Private Shared ReadOnly Known As String() = {"Via", "From", "To", "Call-ID", "Contact", "CSeq", "Expires", "User-Agent", "Authorization"}
    Private Const Compact As String = "vftim"

    Private ReadOnly gate As New Object
    Private cfg As Dictionary(Of String, String)
    Private appName As String = ""
    Private realm As String = ""
    Private accounts As Dictionary(Of String, Object())     ' user name -> {site index, password}
    Private nonces As HashSet(Of String)
    Private bindings As Dictionary(Of String, Object())     ' user name -> its last registration event
    Private events As Queue(Of Object())
    Private sock As Socket
    Private worker As Thread

    Public Sub CreateEnv()
        SyncLock gate
            cfg = New Dictionary(Of String, String)
            accounts = New Dictionary(Of String, Object())
            nonces = New HashSet(Of String)
            bindings = New Dictionary(Of String, Object())
            events = New Queue(Of Object())
        End SyncLock
    End Sub

    Public Sub DestroyEnv()
        SyncLock gate
            cfg = Nothing
            accounts = Nothing
            nonces = Nothing
            bindings = Nothing
            events = Nothing
        End SyncLock
    End Sub

    ' Events are fetched with GetGTAPIEvent: nothing is posted to the window.
    Public Sub SetMainWnd(hWnd As Integer)
    End Sub

    Public Sub CFG_SetValue(key As String, value As String)
        SyncLock gate
            cfg(key) = value
        End SyncLock
    End Sub

    Public Sub SetAppName(name As String)
        appName = name
    End Sub

    ' Binds UDP gtsrv.sip.ip.port on all addresses and serves it on a background thread.
    Public Function StartServer() As Boolean
        Dim s As New Socket(AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp)
        Try
            s.Bind(New IPEndPoint(IPAddress.Any, CInt(CfgValue("gtsrv.sip.ip.port", "5060"))))
        Catch ex As SocketException
            s.Close()
            Return False
        End Try
        s.ReceiveTimeout = 200
        sock = s
        worker = New Thread(AddressOf Serve)
        worker.IsBackground = True
        worker.Start(s)
        Return True
    End Function

    Public Sub StopServer()
        SyncLock gate
            If sock Is Nothing Then Return
            sock.Close()
            sock = Nothing
        End SyncLock
        worker.Join()
        worker = Nothing
    End Sub

    ' The first entry of site 1's domain list is the realm of the digest challenge.
    Public Sub InitProxySites()
        SyncLock gate
            realm = CfgValue("gtsrv.sip.proxy.site1.domain", "").Split(";"c)(0)
        End SyncLock
    End Sub

    Public Sub ProxySetUserInfo(pid As Integer, username As String, password As String, ParamArray unused As Object())
        SyncLock gate
            accounts(username) = New Object() {CUInt(pid), password}
        End SyncLock
    End Sub

    Public Sub FreeProxySites()
        SyncLock gate
            accounts.Clear()
            bindings.Clear()
        End SyncLock
    End Sub

    ' The next queued event: On_ProxyUserRegistered's arguments, in its order; Nothing when there is none.
    Public Function GetGTAPIEvent() As Object()
        SyncLock gate
            If events.Count = 0 Then Return Nothing
            Return events.Dequeue()
        End SyncLock
    End Function

    ' The n-th IPv4 address of the interfaces that are up, loopback last ("" past the end).
    ' Linux reports the loopback interface's state as unknown: it counts as up.
    Public Shared Function GetLocalIP(n As Integer) As String
        Dim found As New List(Of String)
        Dim loopback As New List(Of String)
        For Each nic As NetworkInformation.NetworkInterface In NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
            Dim isLoopback As Boolean = nic.NetworkInterfaceType = NetworkInformation.NetworkInterfaceType.Loopback
            If isLoopback OrElse nic.OperationalStatus = NetworkInformation.OperationalStatus.Up Then
                For Each a As NetworkInformation.UnicastIPAddressInformation In nic.GetIPProperties().UnicastAddresses
                    If a.Address.AddressFamily = AddressFamily.InterNetwork Then
                        If isLoopback Then loopback.Add(a.Address.ToString()) Else found.Add(a.Address.ToString())
                    End If
                Next
            End If
        Next
        found.AddRange(loopback)
        Return If(n < found.Count, found(n), "")
    End Function

    ' Whether this server is behind a firewall: its first address is a private one.
    Public Function GT_Firewall() As Boolean
        Dim b As Byte() = IPAddress.Parse(GetLocalIP(0)).GetAddressBytes()
        Return b(0) = 10 OrElse (b(0) = 172 AndAlso b(1) >= 16 AndAlso b(1) < 32) OrElse (b(0) = 192 AndAlso b(1) = 168)
    End Function

    ' No STUN server can be reached here, so the first local address is answered as the mapped one.
    Public Function GT_STUN() As String
        Return GetLocalIP(0)
    End Function

    Private Function CfgValue(key As String, fallback As String) As String
        Dim value As String = Nothing
        Return If(cfg.TryGetValue(key, value), value, fallback)
    End Function

    Private Sub Serve(state As Object)
        Dim s As Socket = CType(state, Socket)
        Dim buf(65535) As Byte
        Do
            Dim src As EndPoint = New IPEndPoint(IPAddress.Any, 0)
            Dim n As Integer = 0
            Try
                n = s.ReceiveFrom(buf, src)
            Catch ex As SocketException
                ' A time-out: only the registrations are checked
            Catch ex As ObjectDisposedException
                Exit Do
            End Try
            SyncLock gate
                If sock IsNot s Then Exit Do
                If n > 0 Then
                    Dim message As String = Encoding.UTF8.GetString(buf, 0, n)
                    Log("received from " & src.ToString(), message)
                    Dim reply As String = Answer(message, CType(src, IPEndPoint))
                    If reply IsNot Nothing Then
                        Log("sent to " & src.ToString(), reply)
                        s.SendTo(Encoding.UTF8.GetBytes(reply), src)
                    End If
                End If
                ExpireBindings()
            End SyncLock
        Loop
    End Sub

    Private Sub Log(what As String, message As String)
        If CInt(CfgValue("gtsrv.log.level", "0")) > 0 Then
            File.AppendAllText(CfgValue("gtsrv.log.filename", "gtsrv-log.txt"), DateTime.Now.ToString("s") & " " & what & vbCrLf & message & vbCrLf)
        End If
    End Sub

    ' The response to a request; Nothing for a response or an ACK.
    Private Function Answer(message As String, src As IPEndPoint) As String
        Dim lines As String() = message.Split(New String() {vbCrLf, vbLf}, StringSplitOptions.None)
        Dim method As String = lines(0).Split(" "c)(0)
        If method = "ACK" OrElse method.StartsWith("SIP/") Then Return Nothing
        Dim hs As New List(Of String())
        For Each line As String In lines.Skip(1).TakeWhile(Function(l) l <> "")
            Dim colon As Integer = line.IndexOf(":"c)
            If (line.StartsWith(" ") OrElse line.StartsWith(vbTab)) AndAlso hs.Count > 0 Then
                hs(hs.Count - 1)(1) &= " " & line.Trim()
            ElseIf colon > 0 Then
                hs.Add(New String() {Canonical(line.Substring(0, colon).Trim()), line.Substring(colon + 1).Trim()})
            End If
        Next
        If method <> "REGISTER" Then Return Response("501 Not Implemented", hs, "")
        Return Register(hs, src)
    End Function

    Private Function Register(hs As List(Of String()), src As IPEndPoint) As String
        Dim toUri As String = UriOf(Header(hs, "To"))
        Dim user As String = toUri.Substring(toUri.IndexOf(":"c) + 1)
        user = If(user.Contains("@"), user.Substring(0, user.IndexOf("@"c)), "")
        If Not accounts.ContainsKey(user) Then Return Response("404 Not Found", hs, "")

        Dim auth As New Dictionary(Of String, String)
        Dim credentials As String = If(Header(hs, "Authorization"), "")
        For Each m As RegularExpressions.Match In RegularExpressions.Regex.Matches(credentials, "(\w+)\s*=\s*(""([^""]*)""|[^\s,]+)")
            auth(m.Groups(1).Value.ToLowerInvariant()) = If(m.Groups(3).Success, m.Groups(3).Value, m.Groups(2).Value)
        Next
        If Not credentials.StartsWith("Digest", StringComparison.OrdinalIgnoreCase) OrElse Not auth.ContainsKey("nonce") OrElse Not nonces.Contains(auth("nonce")) Then
            Dim nonce As String = Guid.NewGuid().ToString("N")
            nonces.Add(nonce)
            Return Response("401 Unauthorized", hs, "WWW-Authenticate: Digest realm=""" & realm & """, nonce=""" & nonce & """, algorithm=MD5" & vbCrLf)
        End If
        Dim ha1 As String = MD5Hex(Param(auth, "username") & ":" & realm & ":" & accounts(user)(1))
        Dim ha2 As String = MD5Hex("REGISTER:" & Param(auth, "uri"))
        If Not String.Equals(MD5Hex(ha1 & ":" & auth("nonce") & ":" & ha2), Param(auth, "response"), StringComparison.OrdinalIgnoreCase) Then
            Return Response("403 Forbidden", hs, "")
        End If

        Dim contact As String = Header(hs, "Contact")
        If contact Is Nothing Then Return Response("200 OK", hs, "")
        Dim uri As String = UriOf(contact)
        Dim expires As String = ContactExpires(contact)
        If expires Is Nothing Then expires = Header(hs, "Expires")
        Dim exp As UInteger
        If Not UInteger.TryParse(If(expires, "3600"), exp) Then Return Response("400 Bad Request", hs, "")

        ' The Contact's host and port, and the URI with the packet's source in their place.
        Dim hostStart As Integer = If(uri.Contains("@"), uri.IndexOf("@"c) + 1, uri.IndexOf(":"c) + 1)
        Dim hostEnd As Integer = uri.IndexOfAny(New Char() {";"c, "?"c}, hostStart)
        If hostEnd < 0 Then hostEnd = uri.Length
        Dim hostPort As String = uri.Substring(hostStart, hostEnd - hostStart)
        Dim source As String = src.Address.ToString() & ":" & src.Port
        Dim mapped As String = uri.Substring(0, hostStart) & source & uri.Substring(hostEnd)
        Dim natType As Integer = If(hostPort = source OrElse hostPort & ":5060" = source, 0, 1)

        Dim ev As Object() = {accounts(user)(0), user, UnixNow(), exp, uri, mapped, If(Header(hs, "User-Agent"), ""), natType,
                              UriOf(Header(hs, "From")), toUri, src.Address.ToString(), CUShort(src.Port)}
        events.Enqueue(ev)
        If exp = 0 Then bindings.Remove(user) Else bindings(user) = ev
        Return Response("200 OK", hs, "Contact: <" & uri & ">;expires=" & exp & vbCrLf)
    End Function

    ' A registration whose time ran out with no new REGISTER is reported with an expiry of 0.
    Private Sub ExpireBindings()
        Dim now As ULong = UnixNow()
        For Each user As String In bindings.Keys.ToList()
            Dim ev As Object() = bindings(user)
            If now > CULng(ev(2)) + CULng(ev(3)) Then
                bindings.Remove(user)
                Dim gone As Object() = CType(ev.Clone(), Object())
                gone(2) = now
                gone(3) = 0UI
                events.Enqueue(gone)
            End If
        Next
    End Sub

    Private Function Response(status As String, hs As List(Of String()), extra As String) As String
        Dim sb As New StringBuilder("SIP/2.0 " & status & vbCrLf)
        For Each h As String() In hs
            Select Case h(0)
                Case "Via", "From", "Call-ID", "CSeq"
                    sb.Append(h(0) & ": " & h(1) & vbCrLf)
                Case "To"
                    sb.Append("To: " & h(1) & If(h(1).Contains(";tag="), "", ";tag=" & Guid.NewGuid().ToString("N").Substring(0, 10)) & vbCrLf)
            End Select
        Next
        Return sb.Append(extra & "Server: " & appName & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf).ToString()
    End Function

    Private Shared Function Canonical(name As String) As String
        If name.Length = 1 AndAlso Compact.Contains(name.ToLowerInvariant()) Then Return Known(Compact.IndexOf(name.ToLowerInvariant()))
        Return If(Known.FirstOrDefault(Function(k) String.Equals(k, name, StringComparison.OrdinalIgnoreCase)), name)
    End Function

    Private Shared Function Header(hs As List(Of String()), name As String) As String
        Return hs.Where(Function(h) h(0) = name).Select(Function(h) h(1)).FirstOrDefault()
    End Function

    Private Shared Function Param(d As Dictionary(Of String, String), key As String) As String
        Return If(d.ContainsKey(key), d(key), "")
    End Function

    ' The URI of a From, To or Contact value: inside the angle brackets, else up to its parameters.
    Private Shared Function UriOf(value As String) As String
        If value Is Nothing Then Return ""
        If value.Contains("<") Then Return value.Substring(value.IndexOf("<"c) + 1).Split(">"c)(0)
        Return value.Split(";"c)(0).Trim()
    End Function

    ' The expires parameter of a Contact value, Nothing when it has none.
    Private Shared Function ContactExpires(value As String) As String
        Dim params As String = If(value.Contains(">"), value.Substring(value.IndexOf(">"c) + 1), value)
        Dim m As RegularExpressions.Match = RegularExpressions.Regex.Match(params, ";\s*expires\s*=\s*(\d+)", RegularExpressions.RegexOptions.IgnoreCase)
        Return If(m.Success, m.Groups(1).Value, Nothing)
    End Function

    Private Shared Function MD5Hex(text As String) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function

    Private Shared Function UnixNow() As ULong
        Return CULng(DateTimeOffset.UtcNow.ToUnixTimeSeconds())
    End Function
End Class
