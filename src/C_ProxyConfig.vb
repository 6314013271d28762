''' <summary>
''' Proxy settings for C_Posnet.DoTran. A new config says getUseProxy False, and every string is "".
''' </summary>
Public Class C_ProxyConfig

    ''' <summary>
    ''' Nothing is checked here: each setter keeps its value as given, including Nothing or a
    ''' malformed URL, until it is read back.
    ''' </summary>
    Private useProxy As Boolean = False
    Private proxyUrl As String = ""
    Private proxyUser As String = ""
    Private proxyPassword As String = ""

    Public Sub setUseProxy(ByVal useProxy As Boolean)
        ' Me is needed because the parameter has the same name as the field. Without it, the line
        ' would assign the parameter and leave the field False.
        Me.useProxy = useProxy
    End Sub
    Public Function getUseProxy() As Boolean
        Return useProxy
    End Function

    Public Sub setProxyUrl(ByVal url As String)
        proxyUrl = url
    End Sub
    Public Function getProxyUrl() As String
        Return proxyUrl
    End Function

    Public Sub setProxyUser(ByVal user As String)
        proxyUser = user
    End Sub
    Public Function getProxyUser() As String
        Return proxyUser
    End Function

    Public Sub setProxyPassword(ByVal password As String)
        proxyPassword = password
    End Sub
    Public Function getProxyPassword() As String
        Return proxyPassword
    End Function

End Class
