' Builds an HttpWebRequest from an HttpParameter, sends it, and copies the outcome into an
' HttpResponseInfo. Execute reads and decodes the body, while ExecuteWithResponse keeps only the
' status, description, headers and throttle header. Each call first runs PrepareRequest, which
' sets every request option and writes any body, then calls GetResponse. The request, the response
' and the response encoding are instance fields that each call overwrites, so one instance serves
' one request at a time. Failures come back as messages inside the HttpResponseInfo instead of
' being thrown.
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Security
Imports System.Security.Cryptography.X509Certificates
Imports System.Text
Imports System.Text.RegularExpressions

Friend NotInheritable Class HttpRequestSender
	''' <summary>
	''' Buffer size in bytes that CopyTo uses when reading the response stream.
	''' </summary>
	Private Const _defaultBufferSize As Int32 = 10240
	Private _ipEndPoint As IPEndPoint
	Private _httpWebRequest As HttpWebRequest
	Private _httpWebResponse As HttpWebResponse
	''' <summary>
	''' PrepareRequest replaces this with the parameter's response encoding; when that is Nothing,
	''' DetectResponseEncoding chooses one.
	''' </summary>
	Private _responseEncoding As Encoding = Encoding.Default
	''' <summary>
	''' Used to encode the request body unless the parameter supplies its own encoding.
	''' </summary>
	Private _requestEncoding As Encoding = Encoding.Default

	Friend Function Execute(httpParameter As HttpParameter) As HttpResponseInfo
		Dim response As HttpResponseInfo = New HttpResponseInfo()

		Try
			' A bad URI, an unreadable certificate file, a malformed proxy port or a failed body
			' write all end here, giving a response that carries the message but no status code.
			PrepareRequest(httpParameter)
		Catch ex As Exception
			response = New HttpResponseInfo()
			response.SetThrottleStatus(String.Empty)
			response.Header = Nothing
			response.SetContent(ex.Message)
			response.SetStatusDescription(StringTable.GetString(1600732926) & ex.Message)
			Return response
		End Try

		Try
			_httpWebResponse = CType(_httpWebRequest.GetResponse(), HttpWebResponse)
			' The Using block disposes the response after FillResponse has read its headers and
			' body.
			Using webResponse As HttpWebResponse = _httpWebResponse
				FillResponse(httpParameter,response)
			End Using
		Catch exp As WebException
			' Return the error response
			If exp.Response IsNot Nothing Then
				_httpWebResponse = CType(exp.Response, HttpWebResponse)
				Using webResponse As HttpWebResponse = _httpWebResponse
					FillResponse(httpParameter,response)
				End Using
			Else
				response.SetContent(exp.Message)
			End If
		Catch ex As Exception
			response.SetContent(ex.Message)
		End Try
		' Lower-casing also applies to the error messages stored as content.
		If httpParameter.GetResultToLower() Then response.SetContent(response.GetContent().ToLower())
		Return response
	End Function

	Friend Function ExecuteWithResponse(httpParameter As HttpParameter) As HttpResponseInfo
		Dim response As HttpResponseInfo = New HttpResponseInfo()
		Try
			PrepareRequest(httpParameter)
		Catch ex As Exception
			Dim errorResponse As HttpResponseInfo = New HttpResponseInfo()
			errorResponse.SetThrottleStatus(If(_httpWebResponse IsNot Nothing AndAlso _httpWebResponse.Headers("x-throttle-status" ) IsNot Nothing,_httpWebResponse.Headers("x-throttle-status" ),String.Empty))
			errorResponse.Header = Nothing
			errorResponse.SetContent(ex.Message)
			errorResponse.SetStatusDescription(StringTable.GetString(1600732926) & ex.Message)
			Return errorResponse
		End Try

		Try
			_httpWebResponse = CType(_httpWebRequest.GetResponse(), HttpWebResponse)
			Using webResponse As HttpWebResponse = _httpWebResponse
				' A fresh result is returned with no content, so the lower-casing at the end of
				' the method only affects cases where no HTTP response exists.
				Dim result As HttpResponseInfo = New HttpResponseInfo()
				result.SetThrottleStatus(If(_httpWebResponse.Headers("x-throttle-status" ) IsNot Nothing,_httpWebResponse.Headers("x-throttle-status" ),String.Empty))
				result.Header = _httpWebResponse.Headers
				result.SetStatusCode(_httpWebResponse.StatusCode)
				result.SetStatusDescription(_httpWebResponse.StatusDescription)
				Return result
			End Using
		Catch exp As WebException
			''返回错误的相应
			If exp.Response Is Nothing Then
				response.SetContent(exp.Message)
			Else
				_httpWebResponse = CType(exp.Response, HttpWebResponse)
				Using webResponse As HttpWebResponse = _httpWebResponse
					Dim result As HttpResponseInfo = New HttpResponseInfo()
					result.SetThrottleStatus(If(_httpWebResponse.Headers("x-throttle-status" ) IsNot Nothing,_httpWebResponse.Headers("x-throttle-status" ),String.Empty))
					result.Header = _httpWebResponse.Headers
					result.SetStatusCode(_httpWebResponse.StatusCode)
					result.SetStatusDescription(_httpWebResponse.StatusDescription)
					Return result
				End Using
			End If
		Catch ex As Exception
			response.SetContent(ex.Message)
		End Try
		If httpParameter.GetResultToLower() Then response.SetContent(response.GetContent().ToLower())
		Return response
	End Function

	Private Sub FillResponse(httpParameter As HttpParameter,response As HttpResponseInfo)
		If _httpWebResponse IsNot Nothing Then
			response.SetStatusCode(_httpWebResponse.StatusCode)
			' ResponseUri is the final address, after any redirects were followed.
			response.SetBaseUri(_httpWebResponse.ResponseUri.ToString())
			response.SetStatusDescription(_httpWebResponse.StatusDescription)
			response.Header = _httpWebResponse.Headers
			If _httpWebResponse.Cookies IsNot Nothing Then response.SetCookies(_httpWebResponse.Cookies)
			' Left at the HttpResponseInfo default when the server sends no x-throttle-status
			' header.
			If _httpWebResponse.Headers("x-throttle-status" ) IsNot Nothing Then response.SetThrottleStatus(_httpWebResponse.Headers("x-throttle-status" ))
			Dim byteResult As Byte() = ReadResponseBytes()
			' An empty body gives an empty string instead of Nothing, which keeps the later
			' ToLower call working, and encoding detection is skipped.
			If byteResult IsNot Nothing AndAlso byteResult.Length <> 0 Then
				DetectResponseEncoding(httpParameter,response,byteResult)
				response.SetContent(_responseEncoding.GetString(byteResult))
			Else
				response.SetContent(String.Empty)
			End If
		End If
	End Sub

	''' <summary>
	''' decoding 转码
	''' </summary>
	''' <param name="httpParameter"></param>
	''' <param name="response"></param>
	''' <param name="rawResponseData"></param>
	''' <remarks></remarks>
	Private Sub DetectResponseEncoding(httpParameter As HttpParameter,response As HttpResponseInfo,rawResponseData As Byte())
		' With ByteArray decoding, the raw bytes are kept in addition to the decoded string.
		If httpParameter.GetDecodingType() = HttpDecodingType.ByteArray Then response.SetRawBody(rawResponseData)
		' An encoding given in the parameter wins, and detection runs only when none was set.
		If _responseEncoding IsNot Nothing Then Return
		' The bytes are decoded with the system default code page only to search for a meta
		' charset, whose name is capture group 1.
		Dim metaMatch As Match = Regex.Match(Encoding.Default.GetString(rawResponseData), RegexPatterns.MetaCharset, RegexOptions.IgnoreCase)
		Dim metaEncoding As String = String.Empty
		If metaMatch IsNot Nothing Then
			' When there is no match, group 1 is empty, which leaves metaEncoding empty.
			If metaMatch.Groups.Count > 0 Then metaEncoding = metaMatch.Groups(1).Value.ToLower().Trim()
		End If

		Dim responseCharset As String = String.Empty
		' The header charset is normalised, so "utf 8" becomes "utf-8".
		If Not String.IsNullOrWhiteSpace(_httpWebResponse.CharacterSet) Then responseCharset = _httpWebResponse.CharacterSet.Trim().Replace("utf " , "utf-" )
		' A meta charset longer than two characters takes priority over the header charset; for
		' example, "utf_8" becomes "utf-8" and "unicode" becomes "Unicodeinternal".
		If metaEncoding.Length > 2 Then
			Try
				_responseEncoding = System.Text.Encoding.GetEncoding(metaEncoding.Replace("utf " , "utf-" ).Replace("utf_" , "utf-" ).Replace("unicode" , "Unicodeinternal" ).Trim())
			Catch
				If String.IsNullOrEmpty(responseCharset) Then
					_responseEncoding = Encoding.UTF8
				Else
					_responseEncoding = System.Text.Encoding.GetEncoding(responseCharset)
				End If
			End Try
		Else
			If String.IsNullOrEmpty(responseCharset) Then
				_responseEncoding = Encoding.UTF8
			Else
				_responseEncoding = System.Text.Encoding.GetEncoding(responseCharset)
			End If
		End If
	End Sub

	Private Function ReadResponseBytes() As Byte()
		Dim byteResult As Byte() = Nothing
		Using buffer As MemoryStream = New MemoryStream()
			'响应流对象
			Dim responseStream As Stream

			'压缩
			If _httpWebResponse.ContentEncoding IsNot Nothing AndAlso _httpWebResponse.ContentEncoding.Equals("gzip" , StringComparison.InvariantCultureIgnoreCase) Then
				responseStream = New GZipStream(_httpWebResponse.GetResponseStream(), CompressionMode.Decompress)
				responseStream.CopyTo(buffer,_defaultBufferSize)
			Else
				responseStream = _httpWebResponse.GetResponseStream()
				responseStream.CopyTo(buffer,_defaultBufferSize)
			End If
			' ToArray copies the buffer, so an empty body yields a zero-length array.
			byteResult = buffer.ToArray()
		End Using

		Return byteResult
	End Function

	''' <summary>
	''' 创建要求的Web请求。所有的请求统一在这里组织
	''' </summary>
	''' <param name="httpParameter"></param>
	''' <remarks></remarks>
	Private Sub PrepareRequest(httpParameter As HttpParameter)
		' ServicePointManager is process-wide, so this callback applies to every request in the
		' process, accepting only certificates with no SSL policy errors.
		System.Net.ServicePointManager .ServerCertificateValidationCallback  = New RemoteCertificateValidationCallback ( AddressOf ValidateCertificate )
		'请求必须 从此Request 开始
		_httpWebRequest = CType(WebRequest .Create(httpParameter.GetTargetUri()), HttpWebRequest)
		If httpParameter.GetEffectTargetUriPort() IsNot Nothing Then
			_ipEndPoint = httpParameter.GetEffectTargetUriPort()
			' BindLocalEndPoint returns _ipEndPoint, so outgoing connections bind to the endpoint
			' that the parameter supplies.
			_httpWebRequest.ServicePoint .BindIPEndPointDelegate = New  System.Net.BindIPEndPoint (  AddressOf BindLocalEndPoint )
		End If
		_httpWebRequest.AutomaticDecompression = httpParameter.GetAutomaticDecompression()
		PrepareClientCertificate(httpParameter)
		PrepareX509Certificate2(httpParameter)
		If httpParameter.Header IsNot Nothing Then
			If httpParameter.Header.Count > 0 Then
				For Each key As String In httpParameter.Header.AllKeys
					' WebHeaderCollection.Add throws for restricted headers such as Content-Type,
					' and the exception surfaces through the caller's catch for PrepareRequest.
					_httpWebRequest.Headers .Add(key,httpParameter.Header.Item(key))
				Next
			End If
		End If
		SetWebProxy(httpParameter)
		' The protocol version is applied only when the parameter supplies one.
		If httpParameter.GetProtocolVersion()  <> Nothing Then _httpWebRequest.ProtocolVersion  = httpParameter.GetProtocolVersion()
		_httpWebRequest.ServicePoint .Expect100Continue  = httpParameter.GetExpect100Continue()
		_httpWebRequest.Method  = httpParameter.GetMethod()
		_httpWebRequest.Timeout  = httpParameter.GetTimeout()
		_httpWebRequest.KeepAlive  = httpParameter.GetKeepAlive()
		_httpWebRequest.ReadWriteTimeout  = httpParameter.GetReadWriteTimeout()
		If Not String.IsNullOrWhiteSpace(httpParameter.GetHost()) Then _httpWebRequest.Host  = httpParameter.GetHost()
		If httpParameter.GetIfModifiedSince().HasValue Then _httpWebRequest.IfModifiedSince  = Convert .ToDateTime(httpParameter.GetIfModifiedSince())
		_httpWebRequest.Accept  = httpParameter.GetAccept()
		_httpWebRequest.ContentType  = httpParameter.GetContentType()
		_httpWebRequest.UserAgent  = httpParameter.GetUserAgent()
		_responseEncoding  = httpParameter.GetResponseEncoding()
		_httpWebRequest.Credentials  = httpParameter.GetCredentials()
		' Runs after the custom headers, so a Cookie header set from GetCookieNameValue replaces
		' one copied from httpParameter.Header.
		PrepareCookie(httpParameter)
		_httpWebRequest.Referer  = httpParameter.GetReferer()
		_httpWebRequest.AllowAutoRedirect  = httpParameter.GetAllowAutoRedirect()
		If httpParameter.GetMaximumAutomaticRedirections()  > 0 Then _httpWebRequest.MaximumAutomaticRedirections  = httpParameter.GetMaximumAutomaticRedirections()
		' The body is written last among the request settings, because getting the request stream
		' starts the request and the headers can no longer change after that.
		WriteRequestBody(httpParameter)
		' A limit of zero or less leaves the ServicePoint's own limit in place.
		If httpParameter.GetConnectionLimit()  > 0 Then _httpWebRequest.ServicePoint .ConnectionLimit  = httpParameter.GetConnectionLimit()
	End Sub

	''' <summary>
	''' 准备客户端证书
	''' </summary>
	''' <param name="httpParameter"></param>
	''' <remarks></remarks>
	Private Sub PrepareClientCertificate(httpParameter As HttpParameter)
		'如果证书文件路径不为空，创建一个客户证书对象，并将其加入到请求对象中。
		If Not String.IsNullOrWhiteSpace(httpParameter.GetX509CertificatePath()) Then
			If Not String.IsNullOrWhiteSpace(httpParameter.GetX509CertificatePwd()) Then
				' The certificate is loaded from the file path, and the password is used only when
				' it is not blank.
				_httpWebRequest.ClientCertificates.Add(New X509Certificate(httpParameter.GetX509CertificatePath(),httpParameter.GetX509CertificatePwd()))
			Else
				_httpWebRequest.ClientCertificates.Add(New X509Certificate(httpParameter.GetX509CertificatePath()))
			End If
		End If
	End Sub

	''' <summary>
	''' 将证书集合中的证书加入请求
	''' </summary>
	''' <param name="httpParameter"></param>
	''' <remarks></remarks>
	Private Sub PrepareX509Certificate2(httpParameter As HttpParameter)
		If httpParameter.GetX509Certificate2Collection()  IsNot Nothing AndAlso httpParameter.GetX509Certificate2Collection().Count > 0 Then
			Dim certificate As X509Certificate
			For Each certificate In httpParameter.GetX509Certificate2Collection()
				_httpWebRequest.ClientCertificates.Add(certificate)
			Next
		End If
	End Sub

	Private Sub PrepareCookie(httpParameter As HttpParameter)
		If Not String.IsNullOrEmpty(httpParameter.GetCookieNameValue()) Then _httpWebRequest.Headers(HttpRequestHeader.Cookie) = httpParameter.GetCookieNameValue()
		' AutoCookieContainer gives each request a new container seeded with the collected
		' cookies, which lets FillResponse read response.Cookies.
		If httpParameter.GetCookieMode() = HttpCookieMode.AutoCookieContainer Then
			_httpWebRequest.CookieContainer = New CookieContainer()
			If httpParameter.GetCollectionCookie() IsNot Nothing AndAlso httpParameter.GetCollectionCookie().Count > 0 Then
				_httpWebRequest.CookieContainer.Add(httpParameter.GetCollectionCookie())
			End If
		End If
	End Sub

	''' <summary>
	''' 设定提交数据，Encoding的设定必须在ContentLength的设定之前
	''' </summary>
	''' <param name="httpParameter"></param>
	''' <remarks></remarks>
	Private Sub WriteRequestBody(httpParameter As HttpParameter)
		' Any method whose name contains "get" sends no body.
		If Not _httpWebRequest.Method.Trim().ToLower().Contains("get" ) Then
			If httpParameter.GetEncoding() IsNot Nothing Then
				_requestEncoding = httpParameter.GetEncoding()
			End If
			Dim dataSource As Byte() = Nothing
			' The body source is chosen in order: parameter bytes, then a file whose path is
			' GetParameters, then GetParameters as text.
			If httpParameter.GetHighHttpDataSource() = HighHttpDataSource.ParameterBytes AndAlso httpParameter.GetParameterBytes() IsNot Nothing AndAlso httpParameter.GetParameterBytes().Length <> 0 Then
				dataSource = httpParameter.GetParameterBytes()
			ElseIf httpParameter.GetHighHttpDataSource() = HighHttpDataSource.DataFile AndAlso Not String.IsNullOrWhiteSpace(httpParameter.GetParameters()) Then
				Dim s As System.IO.StreamReader = New System.IO.StreamReader(httpParameter.GetParameters(), _requestEncoding)
				dataSource = _requestEncoding.GetBytes(s.ReadToEnd())
				s.Close()
			ElseIf Not String.IsNullOrWhiteSpace(httpParameter.GetParameters()) Then
				dataSource = _requestEncoding.GetBytes(httpParameter.GetParameters())
			End If
			If dataSource IsNot Nothing Then
				' ContentLength has to be set before GetRequestStream is called.
				_httpWebRequest.ContentLength = dataSource.Length
				Using requestStream As Stream = _httpWebRequest.GetRequestStream()
					requestStream.Write(dataSource,0,dataSource.Length)
				End Using
			End If
		End If
	End Sub

	''' <summary>
	''' 设置请求代理
	''' </summary>
	''' <param name="httpParameter">请求参数</param><remarks>用于捕获和调试</remarks>
	Private Sub SetWebProxy(httpParameter As HttpParameter)
		Dim isBrowserProxy As Boolean = False
		' A "browser:" proxy string leaves the request's Proxy untouched.
		If Not String.IsNullOrWhiteSpace(httpParameter.GetWebProxyString()) Then isBrowserProxy = httpParameter.GetWebProxyString().ToLower().Contains("browser:" )
		If Not String.IsNullOrWhiteSpace(httpParameter.GetWebProxyString()) AndAlso Not isBrowserProxy Then
			If httpParameter.GetWebProxyString().Contains(":" ) Then
				' For example, "proxyhost:8080" gives host "proxyhost" and port 8080; a port that
				' is not numeric throws FormatException.
				Dim hostAndPort As String() = httpParameter.GetWebProxyString().Split(":"c)
				Dim proxy As WebProxy = New WebProxy(hostAndPort(0).Trim(),Convert.ToInt32(hostAndPort(1).Trim()))
				proxy.Credentials = New NetworkCredential(httpParameter.GetWebProxyUserName()  ,httpParameter.GetWebProxyPassWord() )
				_httpWebRequest.Proxy = proxy
			Else
				' Without a colon, the whole string is the proxy address, with BypassOnLocal set
				' to False.
				Dim proxy As WebProxy = New WebProxy(httpParameter.GetWebProxyString(),False)
				proxy.Credentials = New NetworkCredential(httpParameter.GetWebProxyUserName()  ,httpParameter.GetWebProxyPassWord() )
				_httpWebRequest.Proxy = proxy
			End If
		Else
			' With no proxy string, the parameter's WebProxy object is used, and Nothing means no
			' proxy.
			If Not isBrowserProxy Then _httpWebRequest.Proxy = httpParameter.GetWebProxy()
		End If
	End Sub

	Private Function ValidateCertificate(sender As Object,certificate As X509Certificate, chain As X509Chain,sslPolicyErrors As SslPolicyErrors) As Boolean
		Return sslPolicyErrors = SslPolicyErrors.None
	End Function

	Public Function BindLocalEndPoint(servicePoint As ServicePoint,remoteEndPoint As IPEndPoint, retryCount As Int32) As IPEndPoint
		' The remote endpoint and the retry count are ignored, and every connection attempt gets
		' the same local endpoint.
		Return _ipEndPoint
	End Function
End Class
