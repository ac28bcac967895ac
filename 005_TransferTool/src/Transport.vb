Imports System.Configuration
Imports System.Net
Imports System.Text

''' <summary>
''' The HTTP calls of RASAPIInteract. Nothing here catches errors: a failed connection or a status
''' other than success reaches the caller as a WebException. When the app config sets LocalServer,
''' for example "http://127.0.0.1:8085/", it stands in for the scheme, host and port of every URL;
''' the path and query are kept.
''' </summary>
Public Class Transport

    ' Sends the JSON body and returns the response body.
    Public Function loginPOST(ByVal url As String, ByVal postData As String) As String
        Using client As New WebClient
            client.Encoding = Encoding.UTF8
            client.Headers(HttpRequestHeader.ContentType) = "application/json"
            Return client.UploadString(LocalUrl(url), "POST", postData)
        End Using
    End Function

    ' An empty token sends no Authorization header.
    Public Function httpGET(ByVal url As String, ByVal token As String) As String
        Using client As New WebClient
            client.Encoding = Encoding.UTF8
            If token <> "" Then
                client.Headers(HttpRequestHeader.Authorization) = "Bearer " & token
            End If
            Return client.DownloadString(LocalUrl(url))
        End Using
    End Function

    Friend Shared Function LocalUrl(ByVal url As String) As String
        Dim server As String = ConfigurationManager.AppSettings("LocalServer")
        If String.IsNullOrEmpty(server) Then
            Return url
        End If
        Return server.TrimEnd("/"c) & New Uri(url).PathAndQuery
    End Function

End Class
