Imports Microsoft.Win32

''' <summary>
''' Reads the service's settings from the registry key HKEY_LOCAL_MACHINE\SOFTWARE\SollaVo. A
''' missing key or value reads as "".
''' </summary>
Module modRegistry

    Public Const strRegSchluessel As String = "SOFTWARE\SollaVo"

    Private Function RegWertLesen(ByVal strName As String) As String
        Using rkSollaVo As RegistryKey = Registry.LocalMachine.OpenSubKey(strRegSchluessel)
            If rkSollaVo Is Nothing Then
                Return ""
            End If
            Return CStr(rkSollaVo.GetValue(strName, ""))
        End Using
    End Function

    ''' <summary>
    ''' The data folder that holds RENBEDOR3.fgd and FSVWB.fgd, without a trailing backslash.
    ''' </summary>
    Public Function RegDatenlesen() As String
        Return RegWertLesen("Datenpfad")
    End Function

    ''' <summary>
    ''' The minute of the daily update as four digits in 24-hour form (HHmm), e.g. 0630.
    ''' </summary>
    Public Function RegDatenlesenUpdateTime() As String
        Return RegWertLesen("UpdateZeit")
    End Function

    ''' <summary>
    ''' Fills the strSYSProxy* globals and intSYSProxyAuthType. ProxyAuthType 0 sends no
    ''' credentials.
    ''' </summary>
    Public Sub GetProxydaten()
        strSYSProxyServer = RegWertLesen("ProxyServer")
        strSYSProxyUser = RegWertLesen("ProxyUser")
        strSYSProxyPassword = RegWertLesen("ProxyPassword")
        strSYSProxyDomain = RegWertLesen("ProxyDomain")
        intSYSProxyAuthType = CShort(Val(RegWertLesen("ProxyAuthType")))
    End Sub

    ''' <summary>
    ''' The web proxy of the proxy settings, for the RENBEDOR service and the file downloads. Without
    ''' a proxy server the system's default proxy applies.
    ''' </summary>
    Public Function GetWebProxy() As Net.IWebProxy
        Dim wpProxy As Net.WebProxy

        If strSYSProxyServer = "" Then
            Return Net.WebRequest.DefaultWebProxy
        End If

        wpProxy = New Net.WebProxy(strSYSProxyServer, True)
        If intSYSProxyAuthType <> 0 Then
            wpProxy.Credentials = New Net.NetworkCredential(strSYSProxyUser, strSYSProxyPassword, strSYSProxyDomain)
        End If
        Return wpProxy
    End Function
End Module
