''' <summary>
''' Reads and writes typed settings kept as attributes on named child nodes of a property-node
''' document tied to a file. The numbered getter and setter pairs all address one section node and
''' differ only in the attribute key, converting text to Integer or Boolean on the way through
''' ReadSetting and WriteSetting. GetValue, SetValue and GetAllValues instead walk the children of a
''' separate entries node, where each child carries a name attribute and a value attribute, and
''' infer a value's type from its text.
''' </summary>
Friend NotInheritable Class ConfigStore
  Inherits DocumentFile

  ''' <summary>
  ''' The file name goes straight to the DocumentFile base; nothing is read or checked here.
  ''' </summary>
  Public Sub New(ByVal fileName As String)
    MyBase.New(fileName)
  End Sub

  Public Function GetText1() As String
    Return ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725892))
  End Function

  Public Sub SetText1(ByVal value As String)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725892), value)
  End Sub

  Public Function GetText2() As String
    Return ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725924))
  End Function

  Public Sub SetText2(ByVal value As String)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725924), value)
  End Sub

  Public Function GetText3() As String
    Return ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725059))
  End Function

  Public Sub SetText3(ByVal value As String)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725059), value)
  End Sub

  Public Function GetText4() As String
    Return ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725085))
  End Function

  Public Sub SetText4(ByVal value As String)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725085), value)
  End Sub

  ''' <summary>
  ''' Integer.Parse throws when ReadSetting returns Nothing because the document body, section or
  ''' key is missing, or when the stored text is not a valid Int32.
  ''' </summary>
  Public Function GetInteger1() As Integer
    Return Integer.Parse(ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725111)))
  End Function

  Public Sub SetInteger1(ByVal value As Integer)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725111), value.ToString())
  End Sub

  Public Function GetText5() As String
    Return ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725001))
  End Function

  Public Sub SetText5(ByVal value As String)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725001), value)
  End Sub

  Public Function GetText6() As String
    Return ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725026))
  End Function

  Public Sub SetText6(ByVal value As String)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725026), value)
  End Sub


  Public Function GetText7() As String
    Return ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725186))
  End Function

  Public Sub SetText7(ByVal value As String)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725186), value)
  End Sub

  Public Function GetText8() As String
    Return ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725217))
  End Function

  Public Sub SetText8(ByVal value As String)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725217), value)
  End Sub

  Public Function GetText9() As String
    Return ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600726732))
  End Function

  Public Sub SetText9(ByVal value As String)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600726732), value)
  End Sub

  ''' <summary>
  ''' Boolean.Parse ignores case, so the upper-case text written by SetFlag1 reads back; like the
  ''' integer getters it throws when the attribute is absent.
  ''' </summary>
  Public Function GetFlag1() As Boolean
    Return Boolean.Parse(ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725127)))
  End Function

  Public Sub SetFlag1(ByVal value As Boolean)
    ' Booleans are stored upper-cased, e.g. True is written as "TRUE".
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725127), value.ToString().ToUpper())
  End Sub

  Public Function GetFlag2() As Boolean
    Return Boolean.Parse(ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725143)))
  End Function

  Public Sub SetFlag2(ByVal value As Boolean)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725143), value.ToString().ToUpper())
  End Sub

  Public Function GetInteger2() As Integer
    Return Integer.Parse(ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725167)))
  End Function

  Public Sub SetInteger2(ByVal value As Integer)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725167), value.ToString())
  End Sub

  Public Function GetFlag3() As Boolean
    Return Boolean.Parse(ReadSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725317)))
  End Function

  Public Sub SetFlag3(ByVal value As Boolean)
    WriteSetting(StringTable.GetString(1600726721), StringTable.GetString(1600725317), value.ToString().ToUpper())
  End Sub

  ''' <summary>
  ''' Returns the boxed value with its inferred type (Boolean, Integer, Double or String), or
  ''' Nothing when no entry matches.
  ''' </summary>
  Public Overloads Function GetValue(ByVal name As String) As Object
    Return GetValue(Of Object)(name)
  End Function

  ''' <summary>
  ''' Scans the entries node in order and converts the first child whose name attribute equals name
  ''' ignoring case and that also has a value attribute; later duplicates are never reached. With no
  ''' match the result is Nothing, which for a value type such as Integer means 0.
  ''' </summary>
  Public Overloads Function GetValue(Of T)(ByVal name As String) As T
    ' Both structural checks throw InvalidOperationException with GetName() prefixed to the
    ' message, whereas ReadSetting returns Nothing in the same situations.
    If Not HasChildren() Then
      Throw New InvalidOperationException(GetName() & StringTable.GetString(1600725340))
    End If
    Dim entries As PropertyNode = Me.Item(StringTable.GetString(1600725366))
    If entries Is Nothing Then
      Throw New InvalidOperationException(GetName() & StringTable.GetString(1600725251))
    End If
    Using enumerator = entries.GetEnumerator()
      While enumerator.MoveNext()
        Dim c As PropertyNode = enumerator.Current
        Dim s As String = Nothing
        If c.GetAttributes().TryGetValue(StringTable.GetString(1600726484), s) Then
          Dim obj As Object
          Dim n As Integer
          Dim v As String = Nothing
          ' A child lacking the value attribute is skipped even when its name matches, and the
          ' search moves on to the next child.
          If c.GetAttributes().TryGetValue(StringTable.GetString(1600725277), v) AndAlso s.Equals(name, StringComparison.OrdinalIgnoreCase) Then
            obj = Nothing
            ' Inference order: text equal to either of two string-table constants becomes a
            ' Boolean, then digits only becomes Integer, then anything Double accepts, else the
            ' raw string.
            If v.Equals(StringTable.GetString(1600725289), StringComparison.OrdinalIgnoreCase) Then
              obj = Boolean.Parse(v)
            ElseIf v.Equals(StringTable.GetString(1600725300), StringComparison.OrdinalIgnoreCase) Then
              obj = Boolean.Parse(v)
            ElseIf v.All(AddressOf Char.IsDigit) AndAlso Integer.TryParse(v, n) Then

              ' Only unsigned digit runs that fit Int32 reach here: "42" gives Integer 42, while
              ' "-5" (sign) and "99999999999" (overflow) fall through to Double; "" passes All but
              ' fails both parses and stays a String.
              obj = n
            Else
              Dim d As Double
              ' Double.TryParse follows the current culture's number format, so text such as "3.5"
              ' can convert differently from one machine to another.
              If Double.TryParse(v, d) Then
                obj = d
              Else
                obj = v
              End If
            End If
            Dim obj2 As Object = obj
            If obj Is Nothing Then
              Dim tD As T = Nothing
              obj2 = tD
            End If
            ' DirectCast requires T to match the boxed type exactly: asking for Integer when the
            ' text was "-5" (boxed Double) throws InvalidCastException, so callers must choose T
            ' by the inference rules above.
            Return DirectCast(obj2, T)
          End If
        End If
      End While
    End Using
    Return Nothing
  End Function

  ''' <summary>
  ''' Overwrites the value attribute with value.ToString() on every child whose name matches
  ''' ignoring case, not only the first; children without a value attribute are left alone, and
  ''' nothing is created when no name matches.
  ''' </summary>
  Public Sub SetValue(ByVal name As String, ByVal value As Object)
    If Not HasChildren() Then
      Throw New InvalidOperationException(GetName() & StringTable.GetString(1600725340))
    End If
    Dim entries As PropertyNode = Me.Item(StringTable.GetString(1600725366))
    If entries Is Nothing Then
      Throw New InvalidOperationException(GetName() & StringTable.GetString(1600725251))
    End If
    Using enumerator = entries.GetEnumerator()
      While enumerator.MoveNext()
        Dim c As PropertyNode = enumerator.Current
        Dim n As String = Nothing
        If c.GetAttributes().TryGetValue(StringTable.GetString(1600726484), n) Then
          Dim v As String = Nothing
          If c.GetAttributes().TryGetValue(StringTable.GetString(1600725277), v) AndAlso n.Equals(name, StringComparison.OrdinalIgnoreCase) Then
            c.SetAttribute(StringTable.GetString(1600725277), value.ToString())
          End If
        End If
      End While
    End Using
  End Sub

  ''' <summary>
  ''' Returns Nothing for a missing document body, section node or key instead of throwing; the
  ''' typed getters hand that Nothing straight to their Parse calls.
  ''' </summary>
  Private Function ReadSetting(ByVal nodeName As String, ByVal key As String) As String
    If Not HasChildren() Then
      Return Nothing
    End If
    Dim node As PropertyNode = Me.Item(nodeName)
    If node Is Nothing Then
      Return Nothing
    End If
    If Not node.GetAttributes().ContainsKey(key) Then
      Return Nothing
    End If
    Return node.GetAttributes()(key)
  End Function

  ''' <summary>
  ''' Silently does nothing when the document body or section node is missing, so a setter call on
  ''' an incomplete file leaves no trace.
  ''' </summary>
  Private Sub WriteSetting(ByVal nodeName As String, ByVal key As String, ByVal value As String)
    If Not HasChildren() Then
      Return
    End If
    Dim node As PropertyNode = Me.Item(nodeName)
    If node Is Nothing Then
      Return
    End If
    node.GetAttributes()(key) = value
  End Sub

  ''' <summary>
  ''' Builds a case-insensitive name-to-value map with the same type inference as GetValue. A single
  ''' entry missing its name or value attribute makes the whole result Nothing, and two names
  ''' differing only in case make Dictionary.Add throw ArgumentException.
  ''' </summary>
  Private Function GetAllValues() As IDictionary(Of String, Object)
    If Not HasChildren() Then
      Return Nothing
    End If
    Dim entries As PropertyNode = Me.Item(StringTable.GetString(1600725366))
    If entries Is Nothing Then
      Return Nothing
    End If
    Dim d As New Dictionary(Of String, Object)(entries.GetChildren().Count, StringComparer.OrdinalIgnoreCase)
    For Each i As PropertyNode In entries
      Dim key As String = Nothing
      If Not i.GetAttributes().TryGetValue(StringTable.GetString(1600726484), key) Then
        Return Nothing
      End If
      Dim s As String = Nothing
      If Not i.GetAttributes().TryGetValue(StringTable.GetString(1600725277), s) Then
        Return Nothing
      End If
      Dim value As Object = Nothing
      Dim n As Integer
      ' Both Boolean constants are tested in one condition here, giving the same outcome per text
      ' as GetValue; for example "007" becomes Integer 7.
      If s.Equals(StringTable.GetString(1600725289), StringComparison.OrdinalIgnoreCase) OrElse s.Equals(StringTable.GetString(1600725300), StringComparison.OrdinalIgnoreCase) Then
        value = Boolean.Parse(s)
      ElseIf s.All(AddressOf Char.IsDigit) AndAlso Integer.TryParse(s, n) Then

        value = n
      Else
        Dim d2 As Double
        If Double.TryParse(s, d2) Then
          value = d2
        Else
          value = s
        End If
      End If
      d.Add(key, value)
    Next
    Return d
  End Function
End Class
