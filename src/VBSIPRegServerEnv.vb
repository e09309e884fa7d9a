' The environment of this server: the SIP SDK's GTAPIEnv, with the window that receives its events.
Public Class VBSIPRegServerEnv
    Inherits GTAPIASM.GTAPIEnv

    Public m_pMainWnd As Form1

    ' Behind a firewall, GT_STUN tells the public address that the clients reach; otherwise the
    ' local address is the one to publish.
    Public Function GetMappedPublicSIPIPAddress() As String
        If GT_Firewall() Then
            Return GT_STUN()
        End If
        Return GTAPIASM.GTAPIEnv.GetLocalIP(0)
    End Function

    ' Hands every queued SDK event to the main window.
    Public Sub ProcessGTAPIEvent()
        Dim ev As Object() = GetGTAPIEvent()
        Do While ev IsNot Nothing
            m_pMainWnd.On_ProxyUserRegistered(ev(0), ev(1), ev(2), ev(3), ev(4), ev(5), ev(6), ev(7), ev(8), ev(9), ev(10), ev(11))
            ev = GetGTAPIEvent()
        Loop
    End Sub
End Class
