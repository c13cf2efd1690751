' Converts between cookie header text and System.Net cookie collections. NormalizeCookieString
' splits the text on two separators, keeps entries that pass several substring tests and are not
' repeated, and joins the reformatted entries with one separator. ParseCookies splits that
' normalized text into name/value cookies, and FormatCookies writes a collection back out as text.
Imports System.Net

''' <summary>
''' 工具类
''' </summary>
Friend Module CookieHelper
    ''' <summary>
    ''' 规范cookie格式 
    ''' 例：
    ''' 1、cookie=value;cookie=value;
    ''' 2、cookie=value
    ''' 3、cookie
    ''' 4、cookie= 
    ''' 都规范为-> XX=OOO;OOO=XXX
    ''' </summary>
    Friend Function NormalizeCookieString(cookie As String) As String
        If String.IsNullOrWhiteSpace(cookie) Then Return String.Empty
        Dim result As New List(Of String)()
        Dim temp As String = String.Empty
        For Each line As String In cookie.Split(New String() {StringTable.GetString(1600720336), StringTable.GetString(1600720828)}, StringSplitOptions.RemoveEmptyEntries)
            ' The tests run on a lower-cased, trimmed copy with two substrings removed, but the
            ' untouched original line is what gets formatted into the result.
            temp = line.ToLower().Trim().Replace(StringTable.GetString(1600720051), String.Empty).Replace(StringTable.GetString(1600729595), String.Empty)
            If Not String.IsNullOrWhiteSpace(temp) Then
                If temp.Contains(StringTable.GetString(1600726198)) AndAlso Not temp.Contains(StringTable.GetString(1600729475)) AndAlso Not temp.Contains(StringTable.GetString(1600729487)) AndAlso Not temp.Contains(StringTable.GetString(1600729502)) AndAlso Not result.Contains(line) Then
                    result.Add(String.Format(StringTable.GetString(1600729516), line))
                End If
            End If
        Next
        Return String.Join(StringTable.GetString(1600720828), result)
    End Function

    ''' <summary>
    ''' cookie 字符串转成 net.cookie
    ''' </summary>
    Friend Function ParseCookies(cookie As String) As CookieCollection
        ' Null or blank input gives Nothing here, whereas FormatCookies turns Nothing into an
        ' empty string.
        If String.IsNullOrWhiteSpace(cookie) Then Return Nothing

        Dim result As New CookieCollection()
        cookie = NormalizeCookieString(cookie)
        For Each line As String In cookie.Split(New String() {StringTable.GetString(1600720828)}, StringSplitOptions.RemoveEmptyEntries)
            Dim kv() As String = line.Split(New String() {StringTable.GetString(1600726198)}, StringSplitOptions.RemoveEmptyEntries)
            ' Only pieces that split into exactly two non-empty parts become cookies; an entry
            ' with nothing after the separator, or with the separator appearing again in the
            ' value, is dropped.
            If kv.Length = 2 Then
                result.Add(New Cookie() With
                {
                    .Name = kv(0).Trim(),
                    .Value = kv(1).Trim()
                })
            End If
        Next
        Return result
    End Function

    ''' <summary>
    ''' cookie net.cookiecollection 转成cookie 字符串
    ''' </summary>
    Friend Function FormatCookies(cookies As CookieCollection) As String
        If cookies Is Nothing Then Return String.Empty
        Dim result As String = String.Empty
        For Each ck As Cookie In cookies
            ' Each cookie is appended with the same format string; an empty collection gives an
            ' empty string.
            result += String.Format(StringTable.GetString(1600729527), ck.Name, ck.Value)
        Next
        Return result
    End Function

End Module
