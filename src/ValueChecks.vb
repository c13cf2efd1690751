Imports System.Text.RegularExpressions
Imports System.Runtime.CompilerServices

Friend Module ValueChecks
    <Extension>
    Public Function MatchesDefaultPattern(value As String) As Boolean
        ' A Nothing value returns False through MatchesRegex.
        Return MatchesRegex(value, StringTable.GetString(1600730014))
    End Function

    ''' <summary>
    ''' 判断是否在该范围内
    ''' </summary>
    ''' <typeparam name="T"></typeparam>
    ''' <param name="value"></param>
    ''' <param name="min"></param>
    ''' <param name="max"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function IsInRange(Of T As IComparable)(value As T, min As T, max As T) As Boolean
        ' Both bounds are inclusive. If T is a reference type, a Nothing value throws here.
        If value.CompareTo(min) < 0 Then
            Return False
        End If
        Return value.CompareTo(max) <= 0
    End Function

    <Extension()>
    Public Function ContainedIn(Of T)(value As T, array As T()) As Boolean
        Return array.Contains(value)
    End Function

    ''' <summary>
    ''' 判断Value里是否包含array里的元素
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="array"></param>
    ''' <returns></returns>
    <Extension()>
    Public Function ContainsAny(value As String, array As String()) As Boolean
        ' An empty array gives False. An empty string in the array matches every value.
        Return array.Any(AddressOf value.Contains)
    End Function

    ''' <summary>
    ''' 判断是否为空串
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    <Extension>
    Public Function IsEmpty(value As Object) As Boolean
        ' Whitespace-only text is not empty here.
        If value Is Nothing OrElse value Is DBNull.Value OrElse value.ToString() = String.Empty Then Return True
        Return False
    End Function

    ''' <summary>
    ''' 判断是否为空串
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    <Extension>
    Public Function IsEmpty(value As Guid?) As Boolean
        If value Is Nothing OrElse value = Guid.Empty Then Return True
        Return False
    End Function

    <Extension>
    Public Function IsEmpty(value As Guid) As Boolean
        If value = Guid.Empty Then Return True
        Return False
    End Function

    ''' <summary>
    ''' 判断是否不为空串
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    <Extension>
    Public Function IsNotEmpty(value As Object) As Boolean
        ' DBNull.Value.ToString() is String.Empty, so DBNull also gives False here. Whitespace
        ' counts as not empty.
        If value Is Nothing OrElse value.ToString() = String.Empty Then Return False
        Return True
    End Function

    <Extension>
    Public Function IsNotEmpty(values As IEnumerable(Of Object)) As Boolean
        ' Any stops at the first element, so a sequence holding only Nothing still counts as not
        ' empty.
        If values Is Nothing OrElse Not values.Any() Then Return False
        Return True
    End Function

    ''' <summary>
    ''' IsNotEmpty for a sequence of any element type: not Nothing and has items.
    ''' </summary>
    <Extension>
    Public Function HasItems(Of T)(values As IEnumerable(Of T)) As Boolean
        Return values IsNot Nothing AndAlso IsNotEmpty(values.Cast(Of Object)())
    End Function

    <Extension>
    Public Function IsNullOrEqualsText(value As Object) As Boolean
        If value Is Nothing Then
            Return True
        End If
        ' DBNull is compared through its empty ToString rather than treated as Nothing.
        Return value.ToString() = StringTable.GetString(1600720352)
    End Function

    <Extension>
    Public Function HasRegexMatch(value As Object) As Boolean
        If value Is Nothing Then
            Return False
        End If
        Return Regex.IsMatch(value.ToString(), StringTable.GetString(1600729212))
    End Function

    <Extension>
    Public Function LacksRegexMatch(value As Object) As Boolean
        ' This is the exact negation of HasRegexMatch, including for Nothing. Change both patterns
        ' together.
        If value Is Nothing Then
            Return True
        End If
        Return Not Regex.IsMatch(value.ToString(), StringTable.GetString(1600729212))
    End Function

    ''' <summary>
    ''' 判断是否为Double
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    <Extension>
    Public Function IsNumeric(value As Object) As Boolean
        If value Is Nothing Then Return False
        Dim p As Double = 0
        ' Parsing uses the current culture, so the accepted decimal separator depends on machine
        ' settings.
        Return Double.TryParse(value.ToString(), p)
    End Function

    ''' <summary>
    ''' 判断是否为日期
    ''' </summary>
    ''' <param name="value"></param>
    ''' <returns></returns>
    <Extension>
    Public Function IsDateTime(value As Object) As Boolean
        If value Is Nothing Then Return False
        Dim x As Date
        Return Date.TryParse(value.ToString(), x)
    End Function

    <Extension>
    Public Function MatchesPatternOne(value As Object) As Boolean
        If value Is Nothing Then
            Return False
        End If
        Return Regex.IsMatch(value.ToString(), StringTable.GetString(1600729096))
    End Function

    <Extension>
    Public Function MatchesPatternTwo(value As Object) As Boolean
        If value Is Nothing Then
            Return False
        End If
        Return Regex.IsMatch(value.ToString(), StringTable.GetString(1600729140))
    End Function

    <Extension>
    Public Function MatchesPatternThree(value As Object) As Boolean
        If value Is Nothing Then
            Return False
        End If
        Return Regex.IsMatch(value.ToString(), StringTable.GetString(1600729241))
    End Function

    <Extension>
    Public Function MatchesPatternFour(value As Object) As Boolean
        If value Is Nothing Then
            Return False
        End If
        Return Regex.IsMatch(value.ToString(), StringTable.GetString(1600729409))
    End Function

    <Extension>
    Public Function MatchesPatternFive(value As Object) As Boolean
        If value Is Nothing Then
            Return False
        End If
        Return Regex.IsMatch(value.ToString(), StringTable.GetString(1600729452))
    End Function

    ''' <summary>
    ''' 判断正则表达式
    ''' </summary>
    ''' <param name="value"></param>
    ''' <param name="reg">正则表达式</param>
    ''' <returns></returns>
    <Extension>
    Public Function MatchesRegex(value As Object, reg As String) As Boolean
        If value Is Nothing Then
            Return False
        End If
        ' The pattern is parsed again on every call. An invalid pattern throws ArgumentException.
        Dim r = New Regex(reg)
        Return r.IsMatch(value.ToString())
    End Function

    <Extension>
    Public Function IsTrue(value As Object) As Boolean
        ' Convert.ToBoolean returns False for Nothing, accepts "True" or "False" in any case,
        ' treats non-zero numbers as True, and throws for other text or for DBNull.
        Return Convert.ToBoolean(value)
    End Function

    <Extension>
    Public Function IsFalse(value As Object) As Boolean
        ' Nothing converts to False, so this returns True for Nothing.
        Return Not Convert.ToBoolean(value)
    End Function

    <Extension()>
    Public Function IsWithinTolerance(value As Double, tolerance As Double, center As Double) As Boolean
        ' Passes when center - tolerance <= value <= center + tolerance, with both ends included.
        ' Example: value 10.4, center 10, tolerance 0.5 gives True.
        If center + tolerance >= value Then
            Return (center - tolerance <= value)
        End If
        Return False
    End Function

End Module
