Imports System.Net
Imports System.Security.Cryptography.X509Certificates
Imports System.Text

''' <summary>
''' How HttpRequestSender hands the response body back: as text only, or also as the raw bytes.
''' </summary>
Friend Enum HttpDecodingType
    [Default]
    ByteArray
End Enum

''' <summary>
''' Where the body of a non-GET request comes from: the parameter text, the parameter bytes, or the
''' file named by the parameter text.
''' </summary>
Friend Enum HighHttpDataSource
    [Default]
    ParameterBytes
    DataFile
End Enum

''' <summary>
''' Whether a request gets a cookie container (filled from the cookie collection).
''' </summary>
Friend Enum HttpCookieMode
    [Default]
    AutoCookieContainer
End Enum

''' <summary>
''' Settings of one request for HttpRequestSender. Every value but the address has a default that
''' makes a plain GET.
''' </summary>
Friend NotInheritable Class HttpParameter
    Private ReadOnly _targetUri As String

    Public Sub New(targetUri As String)
        _targetUri = targetUri
    End Sub

    Public Property Header As WebHeaderCollection

    Public Function GetTargetUri() As String
        Return _targetUri
    End Function

    Public Function GetMethod() As String
        Return "GET"
    End Function

    Public Function GetAccept() As String
        Return "*/*"
    End Function

    Public Function GetAllowAutoRedirect() As Boolean
        Return True
    End Function

    Public Function GetAutomaticDecompression() As DecompressionMethods
        Return DecompressionMethods.GZip Or DecompressionMethods.Deflate
    End Function

    Public Function GetCollectionCookie() As CookieCollection
        Return Nothing
    End Function

    Public Function GetConnectionLimit() As Integer
        Return 0
    End Function

    Public Function GetContentType() As String
        Return Nothing
    End Function

    Public Function GetCookieMode() As HttpCookieMode
        Return HttpCookieMode.Default
    End Function

    Public Function GetCookieNameValue() As String
        Return Nothing
    End Function

    Public Function GetCredentials() As ICredentials
        Return Nothing
    End Function

    Public Function GetDecodingType() As HttpDecodingType
        Return HttpDecodingType.Default
    End Function

    Public Function GetEffectTargetUriPort() As IPEndPoint
        Return Nothing
    End Function

    Public Function GetEncoding() As Encoding
        Return Nothing
    End Function

    Public Function GetExpect100Continue() As Boolean
        Return False
    End Function

    Public Function GetHighHttpDataSource() As HighHttpDataSource
        Return HighHttpDataSource.Default
    End Function

    Public Function GetHost() As String
        Return Nothing
    End Function

    Public Function GetIfModifiedSince() As DateTime?
        Return Nothing
    End Function

    Public Function GetKeepAlive() As Boolean
        Return True
    End Function

    Public Function GetMaximumAutomaticRedirections() As Integer
        Return 0
    End Function

    Public Function GetParameterBytes() As Byte()
        Return Nothing
    End Function

    Public Function GetParameters() As String
        Return Nothing
    End Function

    Public Function GetProtocolVersion() As Version
        Return Nothing
    End Function

    Public Function GetReadWriteTimeout() As Integer
        Return 300000
    End Function

    Public Function GetReferer() As String
        Return Nothing
    End Function

    Public Function GetResultToLower() As Boolean
        Return False
    End Function

    Public Function GetTimeout() As Integer
        Return 100000
    End Function

    ''' <summary>
    ''' Nothing: the response's own charset decides.
    ''' </summary>
    Public Function GetResponseEncoding() As Encoding
        Return Nothing
    End Function

    Public Function GetUserAgent() As String
        Return Nothing
    End Function

    Public Function GetWebProxy() As IWebProxy
        Return WebRequest.DefaultWebProxy
    End Function

    Public Function GetWebProxyString() As String
        Return Nothing
    End Function

    Public Function GetWebProxyUserName() As String
        Return Nothing
    End Function

    Public Function GetWebProxyPassWord() As String
        Return Nothing
    End Function

    Public Function GetX509Certificate2Collection() As X509CertificateCollection
        Return Nothing
    End Function

    Public Function GetX509CertificatePath() As String
        Return Nothing
    End Function

    Public Function GetX509CertificatePwd() As String
        Return Nothing
    End Function
End Class
