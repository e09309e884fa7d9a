' The window's jobs, through Form1 as the program runs it, with real REGISTER requests sent over
' UDP to 127.0.0.1:5060. The tests share that port and the display, so they stay in this one
' class, which xunit runs one test after another.
Public Class Form1Tests
    Implements IDisposable

    ''' <summary>
    ''' The status and "at" boxes of extensions 101 to 104. Texts joins their contents with "|" so
    ''' that a test can compare the whole display before and after a step.
    ''' </summary>
    Private Shared ReadOnly Boxes As String() = {"tb101Status", "tb101At", "tb102Status", "tb102At", "tb103Status", "tb103At", "tb104Status", "tb104At"}
    ''' <summary>
    ''' xunit builds a new instance of the class for each test, so each test gets its own Form1, and
    ''' Dispose cleans it up afterwards.
    ''' </summary>
    Private ReadOnly form As New Form1()

    Public Sub Dispose() Implements IDisposable.Dispose
        If Not form.IsDisposed Then
            ' Stopping the server first frees UDP port 5060 for the next test. A test that never
            ' started the server, or already stopped it, skips this step, and so does one whose
            ' form was closed by Exit.
            If form.Controls("btnStopServer").Enabled Then Click("btnStopServer")
            form.Dispose()
        End If
    End Sub

    <Fact>
    Public Sub LoadsWithOnlyStartServerEnabled()
        form.Show()
        Assert.True(form.Controls("btnStartServer").Enabled)
        Assert.False(form.Controls("btnStopServer").Enabled)
        Assert.All(Boxes, Sub(name) Assert.False(form.Controls(name).Enabled, name))
    End Sub

    ' The accounts' password is the UserPassword setting, as app.config can set it.
    <Fact>
    Public Sub StartServerChallengesARegisterAndEnablesTheBoxes()
        ' The settings object is reached by reflection through My.MySettings.Default. Reload in
        ' the Finally block brings back the stored values, so later tests register with "password"
        ' again.
        Dim settings As Configuration.ApplicationSettingsBase = CType(GetType(Form1).Assembly.GetType("VBSIPRegisterServer.My.MySettings").GetProperty("Default").GetValue(Nothing), Configuration.ApplicationSettingsBase)
        settings("UserPassword") = "changed"
        Try
            StartServer()
            Using phone As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
                ' A REGISTER without Authorization only draws the digest challenge. The old
                ' password then gets 403, and only the changed one gets 200.
                Assert.StartsWith("SIP/2.0 401 Unauthorized", Register(phone, "101", 3600, ""))
                Assert.StartsWith("SIP/2.0 403 Forbidden", RegisterWithPassword(phone, "101", "password", 3600))
                Assert.StartsWith("SIP/2.0 200 OK", RegisterWithPassword(phone, "101", "changed", 3600))
            End Using
        Finally
            settings.Reload()
        End Try
        Assert.All(Boxes, Sub(name) Assert.True(form.Controls(name).Enabled, name))
        Assert.False(form.Controls("btnStartServer").Enabled)
    End Sub

    <Fact>
    Public Sub StatusShowsWhereAnExtensionIsRegisteredUntilItUnregisters()
        StartServer()
        Using phone As New UdpClient(New IPEndPoint(IPAddress.Loopback, 0))
            ' The phone's port appears in tb101At because the server puts the packet's source
            ' address and port in place of the Contact's host.
            Dim port As Integer = CType(phone.Client.LocalEndPoint, IPEndPoint).Port
            Assert.StartsWith("SIP/2.0 200 OK", RegisterWithPassword(phone, "101", "password", 3600))
            ' Events reach the boxes only when the window runs its events, so the test pumps until
            ' the status changes or 3000 ms pass.
            Pump(Function() form.Controls("tb101Status").Text = "Online")
            Assert.Equal("Online", form.Controls("tb101Status").Text)
            ' The box shows the Contact URI, the URI mapped to the source, the User-Agent and the
            ' From URI, separated by spaces.
            Assert.Equal("sip:101@phone.invalid:5070 sip:101@127.0.0.1:" & port & " TestPhone sip:101@127.0.0.1", form.Controls("tb101At").Text)

            Dim before As String = Texts()
            Assert.StartsWith("SIP/2.0 403 Forbidden", RegisterWithPassword(phone, "101", "wrong", 3600))
            Assert.StartsWith("SIP/2.0 404 Not Found", Register(phone, "105", 3600, ""))
            ' The condition is never true, so the loop waits the full 600 ms. That gives any
            ' wrongly raised event time to show before the display is compared.
            Pump(Function() False, 600)
            Assert.Equal(before, Texts())

            ' Expires 0 unregisters: the server queues an event with expiry 0, which sets Offline
            ' and empties tb101At.
            Assert.StartsWith("SIP/2.0 200 OK", RegisterWithPassword(phone, "101", "password", 0))
            Pump(Function() form.Controls("tb101Status").Text = "Offline")
            Assert.Equal("Offline", form.Controls("tb101Status").Text)
            Assert.Equal("", form.Controls("tb101At").Text)
        End Using
    End Sub

    ' An event with an expiry but no time blanks the row; one for another user changes nothing.
    <Fact>
    Public Sub StatusIsBlankWithoutATimeAndOtherUsersChangeNothing()
        form.Show()
        ' The arguments are site, user, time, expiry, contact, mapped, agent, NAT type, From, To,
        ' address and port. Because the agent is empty, "a b  c" has two spaces in a row.
        form.On_ProxyUserRegistered(0, "102", 1, 60, "a", "b", "", 0, "c", "d", "127.0.0.1", 5060)
        Assert.Equal("Online", form.Controls("tb102Status").Text)
        Assert.Equal("a b  c", form.Controls("tb102At").Text)
        form.On_ProxyUserRegistered(0, "102", 0, 60, "a", "b", "", 0, "c", "d", "127.0.0.1", 5060)
        Assert.Equal("", form.Controls("tb102Status").Text & form.Controls("tb102At").Text)
        Dim before As String = Texts()
        form.On_ProxyUserRegistered(0, "105", 1, 60, "a", "b", "", 0, "c", "d", "127.0.0.1", 5060)
        Assert.Equal(before, Texts())
    End Sub

    <Fact>
    Public Sub StopServerFreesThePortAndDisablesTheBoxes()
        StartServer()
        Click("btnStopServer")
        ' Binding 5060 throws a SocketException if the server still holds the port, so opening it
        ' here is the check.
        Using New UdpClient(5060)
        End Using
        Assert.All(Boxes, Sub(name) Assert.False(form.Controls(name).Enabled, name))
        Assert.True(form.Controls("btnStartServer").Enabled)
        Assert.False(form.Controls("btnStopServer").Enabled)
    End Sub

    <Fact>
    Public Sub ExitWhileRunningFreesThePortAndClosesTheForm()
        StartServer()
        Click("btnExit")
        Assert.True(form.IsDisposed)
        Using New UdpClient(5060)
        End Using
    End Sub

    Private Sub StartServer()
        form.Show()
        Click("btnStartServer")
    End Sub

    Private Sub Click(name As String)
        CType(form.Controls(name), Button).PerformClick()
    End Sub

    Private Function Texts() As String
        Return String.Join("|", Boxes.Select(Function(name) form.Controls(name).Text))
    End Function

    ' Runs the window's events, Timer1's ticks among them, until done or the time is up.
    Private Sub Pump(done As Func(Of Boolean), Optional milliseconds As Integer = 3000)
        ' The deadline is computed once, so a slow done() cannot stretch the wait much beyond it.
        Dim until As DateTime = DateTime.Now.AddMilliseconds(milliseconds)
        Do While Not done() AndAlso DateTime.Now < until
            Application.DoEvents()
            Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' The Via, the From tag and the Call-ID carry the phone's own port. The Contact host
    ''' phone.invalid:5070 never matches the source, so the server maps it.
    ''' </summary>
    Private Function Register(phone As UdpClient, user As String, expires As Integer, authorization As String) As String
        Dim port As Integer = CType(phone.Client.LocalEndPoint, IPEndPoint).Port
        Dim request As Byte() = Encoding.UTF8.GetBytes(
            "REGISTER sip:127.0.0.1 SIP/2.0" & vbCrLf &
            "Via: SIP/2.0/UDP 127.0.0.1:" & port & ";branch=z9hG4bK" & Guid.NewGuid().ToString("N") & vbCrLf &
            "From: <sip:" & user & "@127.0.0.1>;tag=" & port & vbCrLf &
            "To: <sip:" & user & "@127.0.0.1>" & vbCrLf &
            "Call-ID: " & port & "@127.0.0.1" & vbCrLf &
            "CSeq: 1 REGISTER" & vbCrLf &
            "Contact: <sip:" & user & "@phone.invalid:5070>;expires=" & expires & vbCrLf &
            "User-Agent: TestPhone" & vbCrLf & authorization &
            "Content-Length: 0" & vbCrLf & vbCrLf)
        phone.Send(request, request.Length, "127.0.0.1", 5060)
        ' Receive throws if no reply comes within 3000 ms, which fails the test instead of hanging
        ' it.
        phone.Client.ReceiveTimeout = 3000
        Dim from As IPEndPoint = Nothing
        Return Encoding.UTF8.GetString(phone.Receive(from))
    End Function

    ' Answers the server's digest challenge as a phone does (RFC 2617, MD5, no qop).
    Private Function RegisterWithPassword(phone As UdpClient, user As String, password As String, expires As Integer) As String
        ' The first request draws a fresh nonce; sending it back in the second request passes the
        ' server's check that it issued that nonce.
        Dim challenge As String = Register(phone, user, expires, "")
        Dim realm As String = Regex.Match(challenge, "realm=""([^""]*)""").Groups(1).Value
        Dim nonce As String = Regex.Match(challenge, "nonce=""([^""]*)""").Groups(1).Value
        Dim digest As String = MD5Hex(MD5Hex(user & ":" & realm & ":" & password) & ":" & nonce & ":" & MD5Hex("REGISTER:sip:127.0.0.1"))
        Return Register(phone, user, expires, "Authorization: Digest username=""" & user & """, realm=""" & realm & """, nonce=""" & nonce &
                        """, uri=""sip:127.0.0.1"", response=""" & digest & """, algorithm=MD5" & vbCrLf)
    End Function

    ''' <summary>
    ''' This gives the MD5 of the text's UTF-8 bytes as 32 lowercase hex digits, the form that
    ''' digest responses carry.
    ''' </summary>
    Private Shared Function MD5Hex(text As String) As String
        Using md5 As Security.Cryptography.MD5 = Security.Cryptography.MD5.Create()
            Return BitConverter.ToString(md5.ComputeHash(Encoding.UTF8.GetBytes(text))).Replace("-", "").ToLowerInvariant()
        End Using
    End Function
End Class
