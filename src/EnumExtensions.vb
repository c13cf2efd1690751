' Extension helpers that turn enum values into the text of their DescriptionAttribute and back,
' and that read or re-parse an enum member's name. GetDescription and GetDescriptions both go
' through the private GetDescriptionText. That method uses reflection to read the field whose name
' is the value's ToString. ParseDescription works the other way: it scans every value of T and
' compares descriptions.
Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports System.ComponentModel

Friend Module EnumExtensions
    ''' <summary>
    ''' 获取枚举Description特性的值  
    ''' </summary>  
    ''' <param name="pEnum"></param>  
    ''' <returns></returns>  
    '''<remarks></remarks>
    <Extension()> _
    Public Function GetDescription(ByVal pEnum As [Enum]) As String
        Return GetDescriptionText(pEnum)
    End Function

    ''' <summary>  
    ''' 获取枚举值 
    ''' </summary>  
    ''' <typeparam name="T"></typeparam>  
    ''' <param name="pDescription">描述文字</param>  
    ''' <returns></returns> 
    '''<remarks></remarks>
    <Extension()> _
    Public Function ParseDescription(Of T)(ByVal pDescription As String) As T
        For Each v As T In [Enum].GetValues(GetType(T))
            ' For a defined member, ToString gives the member name, so GetField finds that
            ' member's field and its attributes.
            Dim da As DescriptionAttribute() = DirectCast(v.GetType.GetField(v.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
            ' Only the first DescriptionAttribute is compared, and the comparison is exact and
            ' case-sensitive. If two members share a description, the first one returned by
            ' GetValues wins.
            If ValueChecks.IsNotEmpty(da) AndAlso da(0).Description = pDescription Then
                Return v
            End If
        Next
        ' Reached only when no member's description equals pDescription. The message is the
        ' searched text followed by a table string.
        Throw New Exception(pDescription & StringTable.GetString(1600729993))
    End Function

    <Extension()> _
    Public Function GetDescriptions(ByVal pEnum As Type) As List(Of String)
        Dim descriptions = New List(Of String)() '返回值
        For Each v As Object In [Enum].GetValues(pEnum)
            descriptions.Add(GetDescriptionText(v))
        Next
        Return descriptions
    End Function

    Private Function GetDescriptionText(ByVal pEnum As Object) As String
        Dim da As DescriptionAttribute() = DirectCast(pEnum.GetType.GetField(pEnum.ToString()).GetCustomAttributes(GetType(DescriptionAttribute), False), DescriptionAttribute())
        ' The Length is used as a Boolean, so any nonzero count is True. A member without the
        ' attribute gives an empty string rather than its name.
        If da.Length Then
            Return da(0).Description
        Else
            Return String.Empty
        End If
    End Function

    ''' <summary>  
    ''' 根据枚举项的值获取对应的name  
    ''' </summary>  
    ''' <param name="pEnum">枚举类型的值</param>  
    ''' <returns></returns>  
    <Extension()>
    Public Function GetEnumName(ByVal pEnum As System.[Enum]) As String
        Return [Enum].GetName(pEnum.GetType(), pEnum)
    End Function

    <Extension()>
    Public Function ParseEnum(Of T)(ByVal pEnum As System.[Enum]) As T
        ' Round-trips the value through its name text. DirectCast throws unless T is the value's
        ' own enum type.
        Return DirectCast([Enum].Parse(pEnum.GetType, pEnum.ToString), T)
    End Function
End Module
