' Wraps System.Web's HttpUtility and the Dns class in static helpers that turn failures into
' fallback values. An instance method reads parts of the current ASP.NET request.
Imports System.Web
Imports System.Collections.Specialized
Imports System.Net
Imports System.Text

''' <summary>
''' web请求工具
''' </summary>
Friend NotInheritable Class HttpHelper
    Friend Shared Function DecodeUrl(text As String, textEncoding As Encoding) As String
        ' A Nothing encoding falls back to Encoding.Default, the system code page.
        If textEncoding Is Nothing Then textEncoding = Encoding.[Default]
        Return HttpUtility.UrlDecode(text, textEncoding)
    End Function

    Friend Shared Function EncodeUrl(text As String, textEncoding As Encoding) As String
        If textEncoding Is Nothing Then textEncoding = Encoding.[Default]
        Return HttpUtility.UrlEncode(text, textEncoding)
    End Function

    Friend Shared Function ParseQueryString(text As String) As NameValueCollection
        Dim result As NameValueCollection = Nothing
        Try
            ' If parsing throws, the exception is swallowed and Nothing is returned, so callers
            ' must check the result.
            result = HttpUtility.ParseQueryString(text)
        Catch
        End Try
        Return result
    End Function

    ''' <summary>
    ''' 获取域名
    ''' </summary>
    Friend Shared Function GetHostName(url As String) As String
        Try
            ' A relative or malformed URL makes the Uri constructor throw, and the caller gets an
            ' empty string.
            Return (New Uri(url)).Host
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' 获取域名对应的IP地址
    ''' </summary>
    Friend Shared Function GetHostAddress(url As String) As String
        Try
            ' Only the first resolved address is returned; an empty host name or a lookup failure
            ' yields an empty string.
            Return Dns.GetHostByName(GetHostName(url)).AddressList(0).ToString()
        Catch
            Return String.Empty
        End Try
    End Function

    ''' <summary>
    ''' 获取Url
    ''' </summary>
    Public Function GetRequestPart(type As Integer) As String
        ' 1 gives the full URL, 2 the raw URL as sent, 3 the absolute path, 4 the host, and 5 the
        ' query including its leading "?"; any other value acts like 1. With no current
        ' HttpContext this throws NullReferenceException.
        Select Case type
            Case 1
                Return HttpContext.Current.Request.Url.ToString()
            Case 2
                Return HttpContext.Current.Request.RawUrl
            Case 3
                Return HttpContext.Current.Request.Url.AbsolutePath
            Case 4
                Return HttpContext.Current.Request.Url.Host
            Case 5
                Return HttpContext.Current.Request.Url.Query
            Case Else
                Return HttpContext.Current.Request.Url.ToString()
        End Select

    End Function

End Class
