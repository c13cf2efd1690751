' Holds the result of one HTTP request: status, headers, cookies, the body as text and as raw
' bytes, the base URI and a throttle status. GetRedirectUrl uses the headers and the base URI to
' build an absolute redirect target.
Imports System.Net

Friend NotInheritable Class HttpResponseInfo
    Private _throttleStatus As String
    Private _cookies As CookieCollection
    Private _content As String
    Private _rawBody As Byte()
    Private _header As WebHeaderCollection
    Private _statusDescription As String
    Private _statusCode As HttpStatusCode
    Private _baseUri As String

    Public Function GetThrottleStatus() As String
        Return _throttleStatus
    End Function

    Public Sub SetThrottleStatus(value As String)
        _throttleStatus = value
    End Sub

    Public Function GetCookies() As CookieCollection
        Return _cookies
    End Function

    Public Sub SetCookies(value As CookieCollection)
        _cookies = value
    End Sub

    Public Function GetContent() As String
        Return _content
    End Function

    Public Sub SetContent(value As String)
        _content = value
    End Sub

    Public Function GetRawBody() As Byte()
        Return _rawBody
    End Function

    Public Sub SetRawBody(value As Byte())
        _rawBody = value
    End Sub

    Public Property Header As WebHeaderCollection
        Get
            Return _header
        End Get
        Set(value As WebHeaderCollection)
            _header = value
        End Set
    End Property

    Public Function GetStatusDescription() As String
        Return _statusDescription
    End Function

    Public Sub SetStatusDescription(value As String)
        _statusDescription = value
    End Sub

    Public Function GetStatusCode() As HttpStatusCode
        Return _statusCode
    End Function

    Public Sub SetStatusCode(value As HttpStatusCode)
        _statusCode = value
    End Sub

    Public Function GetBaseUri() As String
        Return _baseUri
    End Function

    Public Sub SetBaseUri(value As String)
        _baseUri = value
    End Sub

    Public Function GetRedirectUrl() As String
        Try
            If Not Me.Header Is Nothing AndAlso Me.Header.Count > 0 Then
                ' The key test is a case-insensitive substring match, so a key such as
                ' Content-Location also passes. The lookup below is for location only, and if it
                ' finds nothing, Trim throws into the Catch.
                If Me.Header.AllKeys.Any(Function(a) a.ToLower().Contains("location")) Then
                    Dim uri = Me.Header("location").Trim()
                    Dim uriLower = uri.ToLower()

                    If Not String.IsNullOrWhiteSpace(uriLower) Then
                        ' A relative target is resolved against GetBaseUri. With a base path of
                        ' /a/b and a location of c, the result is /a/c on the same host.
                        If Not (uriLower.StartsWith("http://")) AndAlso Not (uriLower.StartsWith("https://")) Then
                            uri = New Uri(New Uri(GetBaseUri()), uri).AbsoluteUri
                        End If
                    End If

                    ' A Location made only of whitespace comes back as the empty string.
                    Return uri
                End If
            End If
        Catch
        End Try

        ' This is reached when there are no headers or no Location key, and when any step throws,
        ' for example on a missing or invalid base URI.
        Return String.Empty
    End Function
End Class
