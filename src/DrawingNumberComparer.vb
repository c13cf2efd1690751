' Orders title blocks by drawing number or, when built with DwgInfoType.DrawTitle, by drawing
' title. Compare pulls each run of digits out of both strings and compares the runs as numbers.
' Before that, Chinese numeral characters become digits and a trailing A, B or C becomes -01, -02
' or -03. Only when one side has no digits does it fall back to ordinal text order.
Imports System.Numerics
Imports System.Text.RegularExpressions
Imports CALVOVEL.Common.Contracts.CAD.Enums

''' <summary>
''' 按图号/图名排序的比较器
''' </summary>
Friend NotInheritable Class DrawingNumberComparer(Of T As ITitleBlock)
    Implements IComparer(Of T)

    Private ReadOnly sortType As DwgInfoType

    Public Sub New(sortType As DwgInfoType)
        Me.sortType = sortType
    End Sub

    Public Function Compare(x As T, y As T) As Integer Implements IComparer(Of T).Compare
        Try
            ' A null item or null field sorts as an empty string, which has no numbers and so goes
            ' to the ordinal fallback.
            Dim x_Value As String = If(x?.DrawNo, String.Empty)
            If sortType = DwgInfoType.DrawTitle Then
                x_Value = If(x?.DrawTitle, String.Empty)
            End If

            Dim y_Value As String = If(y?.DrawNo, String.Empty)
            If sortType = DwgInfoType.DrawTitle Then
                y_Value = If(y?.DrawTitle, String.Empty)
            End If

            Dim x_Numbers As List(Of BigInteger) = GetNumbers(x_Value)
            Dim y_Numbers As List(Of BigInteger) = GetNumbers(y_Value)
            Dim length As Integer

            ' Numeric order beats text order: "A-2" against "A-10" gives [2] and [10], so -1,
            ' where ordinal order would put "A-10" first.
            If x_Numbers.Count <> 0 AndAlso y_Numbers.Count <> 0 Then
                length = Math.Min(x_Numbers.Count, y_Numbers.Count)

                For i As Integer = 0 To length - 1
                    If x_Numbers(i) <> y_Numbers(i) Then
                        If x_Numbers(i) > y_Numbers(i) Then
                            Return 1
                        ElseIf x_Numbers(i) < y_Numbers(i) Then
                            Return -1
                        End If
                    End If
                Next
                ' Only the shared prefix is compared, so [12] and [12, 1] count as equal although
                ' the strings differ.
                Return 0
            End If

            Return String.CompareOrdinal(x_Value, y_Value)
        Catch e As Exception
            Console.WriteLine(e)
            ' Any exception is written to the console and the pair is treated as x before y.
            Return -1
        End Try
    End Function

    Private Function GetNumbers(str As String) As List(Of BigInteger)
        Dim chineseR As New Regex("[零一二三四五六七八九十百千万亿]")

        ' Each Chinese numeral character is replaced by the value ParseChineseNumber gives for it
        ' alone; other characters stay text.
        For Each c In chineseR.Matches(str)
            Dim key = CType(c, Match).Groups(0).Value
            Dim value = ParseChineseNumber(key)
            str = str.Replace(key, value.ToString())
        Next

        '如果以A结尾,按照1A处理,零件表的序号/图号可能出现这样的问题
        If str.EndsWith("A") Then
            str = str.Substring(0, str.Length - 1) & "-01"
        End If
        If str.EndsWith("B") Then
            str = str.Substring(0, str.Length - 1) & "-02"
        End If
        If str.EndsWith("C") Then
            str = str.Substring(0, str.Length - 1) & "-03"
        End If

        Dim r As New Regex("\d+")
        Dim ms = r.Matches(str)
        Dim ints As New List(Of BigInteger)()
        For Each m As Match In ms
            ' BigInteger keeps long digit runs from overflowing; leading zeros drop, so "007"
            ' parses as 7. Each digit is read by its value, so full-width digits count too.
            ints.Add(BigInteger.Parse(String.Concat(m.Groups(0).Value.Select(Function(ch) CInt(Char.GetNumericValue(ch))))))
        Next
        Return ints
    End Function

    Protected Function ChineseDigitValue(c As Char) As Long
        Select Case c
            Case "二"c
                Return 2
            Case "三"c
                Return 3
            Case "九"c
                Return 9
            Case "四"c
                Return 4
            Case "五"c
                Return 5
            Case "六"c
                Return 6
            Case "八"c
                Return 8
            Case "一"c
                Return 1
            Case "七"c
                Return 7
            Case "零"c
                Return 0
        End Select

        Return -1
    End Function

    Protected Function ChineseUnitValue(c As Char) As Long
        Select Case c
            Case "十"c
                Return 10
            Case "百"c
                Return 100
            Case "千"c
                Return 1000
            Case "万"c
                Return 10000
            Case "亿"c
                Return 100000000
        End Select

        ' Non-unit characters return 1, which ParseChineseNumber treats as a digit position
        ' because 1 never exceeds its starting multipliers.
        Return 1
    End Function

    Public Function ParseChineseNumber(str As String) As Long
        ' Zeros add nothing to the value, so they are stripped before the scan; "零" alone becomes
        ' empty and parses to 0.
        str = Regex.Replace(str, "[零]+", String.Empty)

        Dim i As Integer
        Dim int As Long = 0, c As Long = 1, tmp As Long = 1, m As Long = 1
        ' Scans right to left: m holds the largest unit seen so far, c a smaller unit inside it,
        ' and each digit adds digit × m × c. For "三百二十", 十 sets m=10, 二 adds 20, 百 raises m to 100
        ' and 三 adds 300, giving 320.
        For i = str.Length - 1 To 0 Step -1
            tmp = ChineseUnitValue(str(i))
            If tmp > m Then
                m = tmp

                c = 1

                ' A unit in first place has no digit before it, so it counts once: "十五" gives 5
                ' plus 10 = 15.
                If i = 0 Then
                    int += m * c
                End If
            ElseIf tmp > c Then
                c = tmp
            Else
                int += m * c * ChineseDigitValue(str(i))
            End If
        Next
        Return int
    End Function
End Class
