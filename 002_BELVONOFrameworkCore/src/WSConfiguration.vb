' Reads proxy settings from the application's appSettings. RequiresConfiguration reports whether a
' proxy address is present. GetServiceProxy builds a WebProxy from that address and adds the
' current user's default credentials when authentication is requested. Both read the same
' ProxyAddress key, so they agree on whether a proxy exists.
Imports System.Configuration
Imports System.Net

Public Module WSConfiguration
    
    Private Const _proxyAddressSetting As String = "ProxyAddress"
    Private Const _authenticateSetting As String = "ProxyAuthenticate"

    ''' <summary>
    ''' Checks the configuration for the proxy address and authentication requirements.
    ''' </summary>
    ''' <returns>True of setting is found, else false</returns>
    Public Function RequiresConfiguration() As Boolean
        Dim address As String = ConfigurationManager.AppSettings(_proxyAddressSetting)
        ' A missing key and an empty value both count as not configured.
        If (address Is Nothing OrElse address.Length = 0) Then
            Return False
        End If
        Return True
    End Function

    Public Function GetServiceProxy() As IWebProxy
        Dim proxy As WebProxy = Nothing
        Dim proxyAddress As String = ConfigurationManager.AppSettings(_proxyAddressSetting)
        Dim authenticate As String = ConfigurationManager.AppSettings(_authenticateSetting)

        If Not proxyAddress Is Nothing AndAlso proxyAddress.Length <> 0 Then
            ' The proxy is built with bypass-on-local set, so local addresses skip it; an address
            ' that is not a valid URI makes the WebProxy constructor throw, and the exception is
            ' rethrown to the caller.
            Try
                'construct proxy
                proxy = New WebProxy(proxyAddress, True)

                'add authentication request if necessary. 
                If Not (authenticate Is Nothing) Then
                    authenticate = authenticate.ToLower()
                    ' After lowering, only yes or 1 turns credentials on, so Yes and YES match
                    ' too, while true or on do not.
                    If authenticate = "yes" Or authenticate = "1" Then
                        'configure proxy authentication
                        proxy.Credentials = CredentialCache.DefaultCredentials
                    End If
                End If
            Catch ex As Exception
                Throw
            Finally
            End Try
        End If
        ' Nothing when no address is configured.
        Return proxy
    End Function

End Module
