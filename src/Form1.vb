Partial Public Class Form1
    Inherits Form
    ' The VBSIPRegServerEnv class will interactive with the SIP SDK for .NET and provide
    ' the functions to start the SIP Server, configure the receiving extensions, receive
    ' and process the GTAPI events.
    Public env As VBSIPRegServerEnv

    ' The Form Initialization function
    Private Sub Form1_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        btnStartServer.Enabled = True
        ' Stop starts disabled because env is Nothing until the server is started. Stop and Exit
        ' both depend on this.
        btnStopServer.Enabled = False

        tb101Status.Enabled = False
        tb101At.Enabled = False
        tb102Status.Enabled = False
        tb102At.Enabled = False
        tb103Status.Enabled = False
        tb103At.Enabled = False
        tb104Status.Enabled = False
        tb104At.Enabled = False

        ' The timer stays off until InitSIPServer has created env.
        Timer1.Enabled = False
    End Sub

    ' Start the SIP Server, including
    ' 1) Initialize the SDK Environemnt
    ' 2) Start the SIP Server
    ' 3) Configure and initialize the status of the extensions to be registered on this server
    ' 4) Set the update frequency of the status
    Private Sub btnStartServer_Click(sender As Object, e As EventArgs) Handles btnStartServer.Click
        ' Start the SIP Server
        btnStartServer.Enabled = False
        ' Start is disabled before setup runs, so a second click cannot create a second
        ' environment over the first.
        btnStopServer.Enabled = True

        ' Initialize the SDK Environment, and start the SIP Registration Server
        InitSIPServer()

        ' Enable the text boxes for quickly view the user registration status
        tb101Status.Enabled = True
        tb101At.Enabled = True
        tb102Status.Enabled = True
        tb102At.Enabled = True
        tb103Status.Enabled = True
        tb103At.Enabled = True
        tb104Status.Enabled = True
        tb104At.Enabled = True

        ' Update the status every 200mS
        Timer1.Enabled = True
    End Sub

    ' Stop the SIP Server
    Private Sub btnStopServer_Click(sender As Object, e As EventArgs) Handles btnStopServer.Click
        ' The timer is stopped before FreeSIPServer sets env to Nothing. A tick after that point
        ' would call ProcessGTAPIEvent on Nothing.
        Timer1.Enabled = False
        btnStartServer.Enabled = True
        btnStopServer.Enabled = False

        ' Stop the SIP Server
        FreeSIPServer()

        ' Disable the text boxes, and the user does not need to care about the extension status now.
        tb101Status.Enabled = False
        tb101At.Enabled = False
        tb102Status.Enabled = False
        tb102At.Enabled = False
        tb103Status.Enabled = False
        tb103At.Enabled = False
        tb104Status.Enabled = False
        tb104At.Enabled = False
    End Sub

    ' Exit this sample application. If the server is still running, stop the server first, and then exit
    Private Sub btnExit_Click(sender As Object, e As EventArgs) Handles btnExit.Click
        ' The Stop button's enabled state is the only "server running" flag. FreeSIPServer must
        ' not run when env is already Nothing.
        If btnStopServer.Enabled Then
            Timer1.Enabled = False
            btnStartServer.Enabled = True
            btnStopServer.Enabled = False

            FreeSIPServer()
        End If

        Close()
    End Sub

    ' The timer function. Call the GTAPI to fetch event and process it. Also update the UI on the extension status
    Private Sub Timer1_Tick(sender As Object, e As EventArgs) Handles Timer1.Tick
        ' This tick is the only place events get processed. The designer sets the interval to 200
        ' ms, and env is valid only while the timer is enabled.
        env.ProcessGTAPIEvent()
    End Sub

    Public Sub InitSIPServer()
        ' Initialize the SDK Environment
        env = New VBSIPRegServerEnv()
        env.m_pMainWnd = Me

        ' CreateEnv comes first because every later call on env, including SetMainWnd, goes
        ' through the environment it creates.
        env.CreateEnv()                                 ' Create the SDK Environment
        ' Set the Window handle to receive the GTAPI event callback/SDK Events callback
        env.SetMainWnd(Handle.ToInt32)

        ' Set the parameters to start the Server
        env.CFG_SetValue("gtsrv.sip.server.model", "1")                 ' model = 1, Call Server. model = 2, Proxy Server. We want to start a Call Server here.
        env.CFG_SetValue("gtsrv.sip.ip.port", "5060")                   ' The UDP port for the SIP Server to listen. If your SIP messages use TCP, set the tcp port here
        ' Together with the end port, this gives an RTP range of 8400 to 8800, which is 401 ports.
        env.CFG_SetValue("gtsrv.sip.rtpstartrange", "8400")             ' Set the start port for RTP channel to communicate with the endpoint which registered to this server
        env.CFG_SetValue("gtsrv.sip.rtpendrange", "8800")               ' Set the end port
        env.CFG_SetValue("gtsrv.log.level", "4")                        ' Set the Log Level, if you want to enable log, set this value to be greater than 0. From 1 to 5, 5 is the most detail level shows the details about SIP Messages.
        env.CFG_SetValue("gtsrv.log.filename", Application.StartupPath + "\VBSIPRegServer-log.txt")      ' Set the log file location, hear is the same to your application directory.

        ' System now can register 4 phone extension(endpoint) to this server. These extensions are something like SIP boards on a FXS/FXO/IP-PBX system.
        ' These extensions will be numbered start from 0 by the SDK.
        ' We are able to receive the extension status from the On_ProxyUserRegistered event.
        env.CFG_SetValue("gtsrv.sip.boardnum.per.server", "1")          ' represent total 1 board(s). Board start from No. 0
        ' One board times one span times four channels gives four extensions, numbered 0 to 3.
        ' This matches the four accounts added below.
        env.CFG_SetValue("gtsrv.sip.spannum.per.board", "1")            ' represent 1 spans on a board. SPAN start from No. 0
        env.CFG_SetValue("gtsrv.sip.channum.per.span", "4")             ' represent 4 extensions on a span. Extension (channel) from 0 to 3

        ' Set the Preferred vocoder for receiving channel.
        env.CFG_SetValue("gtsrv.sip.prefered.codec", "3,0,8")           ' Make G729 as the most preferred, PCMU and PCMA as the low preferred codec

        ' Call the GTAPI to start SDK Environment and start the SIP registration server
        env.CFG_SetValue("gtsrv.net.port", "8934")

        env.SetAppName("VBSIPRegServer")                                ' Set the application name

        ' Server settings are all written before StartServer. The proxy-site settings below are
        ' written after it and before InitProxySites. A failed start is only reported and the
        ' setup continues.
        If Not env.StartServer() Then
            MessageBox.Show("StartServer failed! Please make sure the SIP port is not being using by another application.")
        End If

        ' Initialize Proxy Sites --->
        env.CFG_SetValue("gtsrv.sip.proxy.sites.num", "1")

        ' Setup the domain name of the users 
        ' The domain name of the users should configure as your public IP address ($publicip$),
        ' your local IP address ($localip$), and the domain names your end users associate with.

        ' Setup the users' domain
        '   The following sample code will provide the public ip/local ip and a domain name as the SIP URL domain the end user will associate with.
        '   E.g.
        '       On your end point, associate the number 1002 in that domain
        '       Then you can call from another extension, like 1001, to 1002 at that domain to reach extension 1002
        '   NOTE:
        '       NOTE 1: Setup the domain name as the SIP URL Domain Name on your end point
        '       NOTE 2: Setup the DNS of the domain name to associate with the $publicip$.
        '               DDNS or fixed IP address can be used here too.
        ' Step 1: create a string to include the $publicip$,  $localip$ and the domain name to the site1.domain configuration.
        '         You also can only use local IP or public IP, then the asscoicate end point should setup the SIP URL domain name as your local or public IP.
        ' Step 2: Because the loc_id and the username used to register may not equal on the end point,
        '         So we need to map our registration information to the global sipid, then we call map registration information to global sipid
        '         Setup site1.map.reg.source as  1 it means set loc_id as globid
        ' Step 3: Check and send NAK to Re-INVITE attemp if there is no registration information
        '         If the callee hasn't been registed yet, user can configure the server to send a NAK to client (mostly the caller is SIP PBX)
        '         instread ringing back or any other message the client expectd, and we call this feature "Check User Status".
        '         The SIP PBX may reschedule the call to another PBX after receive the NAK message.
        '         If the callee has resgisted, this server will accept this call and setup the media channles
        '         Configure sipserver to check user status

        Dim myip As String = ""

        ' Step 1: create a string to include the $publicip$,  $localip$ and the domain name to the site1.domain configuration.
        '         You can also use local IP or public IP, then the asscoicate end point should setup the SIP URL domain name as your local or public IP.
        myip = env.GetMappedPublicSIPIPAddress() + ";"  ' The GetMappedPublicSIPIPAddress will call the GTAPI function GT_Firewall() and GT_STUN() to get the realtime public IP.
                                                        ' If the application is deployed in a private network behind a firewall, calling GT_STUN will provide an accurate
                                                        ' public IP for the client to access this server.
        myip = myip + GTAPIASM.GTAPIEnv.GetLocalIP(0) + ";" ' Get the local IP of this server (the first IP on this server)
        myip = myip + "sipdomain.example" ' If you have a domain name which points to the public IP of this server, then you can put the domain here. The clients can make call to
                                          ' 1001 or another_site_name at that domain when the other_sitename set domain in the site config as that domain.
        env.CFG_SetValue("gtsrv.sip.proxy.site1.domain", myip) ' The config key gtsrv.sip.proxy.site1.domain will be used to setup the URI Domain of the extensions registered on this SIP server.
                                                               ' The extensions regsitered on this server will use the information from this config to register as 1001@xxx where the @xxx is the
                                                               ' domain configured in this config key. By default, the xxx is the IP address of this server
        ' Step 2: Set the source globalid if the callee or caller didn't register into this server.
        '         Because the loc_id and the username used to register may not equal on the end point,
        '         So we need to map our registration information to the global sipid, then we call map registration information to global sipid
        '         Setup site1.map.reg.source as  1 it means set loc_id as globid
        '         User can hook OnProxyCheckUserSt function here, and assign the existing account from the globid
        '         0 No default, user shall hook the OnProxyCheckUserSt to get the real globid value
        '         1 loc_id (URI) as globid (sip:5@192.168.20.3) for register/INVITE module
        env.CFG_SetValue("gtsrv.sip.proxy.site1.map.reg.source", "1")
        ' Step 3: Check and send NAK to Re-INVITE attemp if there is no registration information
        '         If the callee hasn't been registed yet, user can configure the server to send a NAK to client (mostly the caller is SIP PBX)
        '         instread ringing back or any other message the client expectd, and we call this feature "Check User Status".
        '         The SIP PBX may reschedule the call to another PBX after receive the NAK message.
        '         If the callee has resgisted, this server will accept this call and setup the media channles
        '         Configure sipserver to check user status
        '            0. no CheckUsrSt will be token at all
        '            1. CheckUsrSt will be don in SIP module
        '            2. CheckUsrSt will be done in OnProxyCheckUsrSt  callback function
        env.CFG_SetValue("gtsrv.sip.proxy.site1.check.user.status", "1")
        ' Now start SIP proxy sites
        env.InitProxySites()

        ' You have 4 acounts for register
        ' The username are "101", "102", "103", "104"
        ' The password is the UserPassword setting ("password" unless app.config sets another) for all these 4 accounts

        ' Add Info for User 101 --->
        env.ProxySetUserInfo(0, "101", My.Settings.UserPassword, 0, 0, "", "", "", 0, "", 0, "", "")
        ' Add Info for User 102 --->
        env.ProxySetUserInfo(0, "102", My.Settings.UserPassword, 0, 0, "", "", "", 0, "", 0, "", "")
        ' Add Info for User 103 --->
        env.ProxySetUserInfo(0, "103", My.Settings.UserPassword, 0, 0, "", "", "", 0, "", 0, "", "")
        ' Add Info for User 104 --->
        env.ProxySetUserInfo(0, "104", My.Settings.UserPassword, 0, 0, "", "", "", 0, "", 0, "", "")
    End Sub

    ''' <summary>
    ''' Teardown runs in the reverse order of setup: proxy sites, then the server, then the
    ''' environment.
    ''' </summary>
    Public Sub FreeSIPServer()
        env.FreeProxySites()
        env.StopServer()     ' Stop the SIP Registration Server
        env.DestroyEnv()     ' Destroy the SDK Environment

        ' Clearing env means the next Start always builds a fresh environment rather than reusing
        ' a destroyed one.
        env = Nothing         ' Set the environment object to be nothing
    End Sub

    ' This is a callback function. When the SDK receive the registration message, this callback will be called to let
    ' application handle this event. 
    Public Sub On_ProxyUserRegistered(pid As UInt32, username As String, tnow As UInt64, exp_sec As UInt32, org_contact As String, mapped_contact As String, _
                                      szUAName As String, _
                                      UANatType As Integer, _
                                      from_id As String, _
                                      to_id As String, _
                                      src_ip As String, _
                                      src_port As UInt16)

        Dim at As String = ""
        Dim str As String = ""

        ' Online needs both a nonzero time and a nonzero expiry. Offline needs only a zero expiry.
        ' If the time is 0 but the expiry is not, both strings stay empty, so the boxes are
        ' cleared to blank instead of showing a state.
        If tnow > 0 And exp_sec > 0 Then
            at = "Online"
            ' Fields are joined with single spaces, so an empty field leaves a double space. For
            ' example, contacts "a" and "b" with an empty agent name and from id "c" give "a b
            ' c".
            str = org_contact + " " + mapped_contact + " " + szUAName + " " + from_id
        ElseIf exp_sec = 0 Then
            at = "Offline"
            str = ""
        End If

        ' Matching is exact and case-sensitive against the four configured accounts. Any other
        ' username changes nothing on the form.
        If username = "101" Then
            tb101Status.Text = at
            tb101At.Text = str
        End If
        If username = "102" Then
            tb102Status.Text = at
            tb102At.Text = str
        End If
        If username = "103" Then
            tb103Status.Text = at
            tb103At.Text = str
        End If
        If username = "104" Then
            tb104Status.Text = at
            tb104At.Text = str
        End If
    End Sub

End Class
