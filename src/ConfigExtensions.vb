' Reads and writes a configuration document made of a fixed-length header and, from byte 60,
' zlib-compressed text, and turns that text into a tree of PropertyNode objects. LoadDocument
' decodes the header into a PrinterDescriptor, inflates the rest, makes the document its own
' context and hands the text to ParseInto. ParseInto builds attributes from key=value lines and
' child nodes from brace blocks cut out by ExtractBlock. SaveDocument goes the other way through
' SerializeNode, while AddChild and RemoveNodesWithValues edit the tree in place.
Imports System.IO
Imports ICSharpCode.SharpZipLib.Zip.Compression.Streams

Friend Module ConfigExtensions
    ''' <summary>
    ''' LoadDocument sets this to the document it is loading before ParseInto runs, so it stays set
    ''' even if parsing then throws.
    ''' </summary>
    Public CurrentDocument As DocumentFile

    <System.Runtime.CompilerServices.Extension> _
    Public Sub LoadDocument(configFile As DocumentFile, stream As Stream)
        If stream Is Nothing Then
            Throw New ArgumentNullException("stream")
        End If

        If configFile Is Nothing Then
            Throw New ArgumentNullException("config")
        End If

        Try

            Dim data As Byte() = New Byte(PrinterDescriptor.HeaderLength - 1) {}

            'Jump zip head
            stream.Read(data, 0, data.Length)
            ' The header bytes are decoded with Encoding.Default, the same encoding SaveDocument
            ' and the text body use.
            Dim head As String = System.Text.Encoding.[Default].GetString(data)

            configFile.Header = New PrinterDescriptor(head) ' to Header 

            ' This is an absolute seek, so the stream must support seeking; the twelve bytes
            ' between the header and offset 60 are never read.
            stream.Seek(60, SeekOrigin.Begin) ' to Data area

            Dim str As String

            ' Disposing the inflater also closes the caller's stream, because IsStreamOwner is
            ' left at its default of True.
            Using inflater As New InflaterInputStream(stream)
                str = New StreamReader(inflater, System.Text.Encoding.[Default]).ReadToEnd()
            End Using

            ' The document is its own context, and ParseInto copies the parent's context into each
            ' child, so every node in the tree points back to this document.
            configFile.SetContext(configFile)

            CurrentDocument = configFile

            ParseInto(configFile, str)

        Catch
            Throw
        End Try

    End Sub

    ''' <summary>
    ''' Writes a document the way LoadDocument reads it: the 48-byte header, twelve bytes that
    ''' LoadDocument skips (Adler-32 of the text, its length, the compressed length), then from
    ''' byte 60 the node text deflated. The flag's meaning is not known; it changes nothing.
    ''' </summary>
    <System.Runtime.CompilerServices.Extension> _
    Public Sub SaveDocument(configFile As DocumentFile, stream As Stream, flag As Boolean)
        If stream Is Nothing Then
            Throw New ArgumentNullException("stream")
        End If

        If configFile Is Nothing Then
            Throw New ArgumentNullException("config")
        End If

        ' The whole tree is serialised from indent 0 and encoded with Encoding.Default, so
        ' LoadDocument decodes it with the same code page.
        Dim text As Byte() = System.Text.Encoding.[Default].GetBytes(SerializeNode(configFile, 0))
        Dim packed As Byte()
        Using buffer As New MemoryStream()
            Using deflater As New DeflaterOutputStream(buffer)
                ' Disposing the deflater finishes the compressed data into buffer; IsStreamOwner
                ' False keeps that from closing buffer too.
                deflater.IsStreamOwner = False
                deflater.Write(text, 0, text.Length)
            End Using
            ' ToArray runs after the deflater is disposed, so packed holds the final deflate
            ' block.
            packed = buffer.ToArray()
        End Using

        ' Without a header, zero bytes of the header length are written so the data still lines up
        ' with the offset LoadDocument seeks to.
        Dim head As Byte() = If(configFile.Header Is Nothing, New Byte(PrinterDescriptor.HeaderLength - 1) {}, configFile.Header.ToBytes())
        Dim checksum As New ICSharpCode.SharpZipLib.Checksum.Adler32()
        checksum.Update(text)
        stream.Write(head, 0, head.Length)
        ' The three four-byte fields use BitConverter, so they are written in the platform's byte
        ' order.
        stream.Write(BitConverter.GetBytes(CUInt(checksum.Value)), 0, 4)
        stream.Write(BitConverter.GetBytes(text.Length), 0, 4)
        stream.Write(BitConverter.GetBytes(packed.Length), 0, 4)
        stream.Write(packed, 0, packed.Length)
    End Sub

    <System.Runtime.CompilerServices.Extension> _
    Public Sub ParseInto(configItem As PropertyNode, text As String)
        ' TypeOf on Nothing is False, so this throws for any null configItem.
        If configItem Is Nothing AndAlso Not TypeOf configItem Is DocumentFile Then
            Throw New ArgumentNullException("configItem")
        End If

        If text Is Nothing Then
            Throw New ArgumentNullException("text")
        End If

        ' RemoveEmptyEntries drops blank lines and the empty piece between CR and LF, so indices
        ' count only non-empty lines; ExtractBlock's endIndex relies on this.
        Dim lines As String() = text.Split(New [Char]() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries)

        Dim line As String
        Dim p As Integer

        For p = 0 To lines.Length - 1
            line = lines(p)

            ' "=" is tested before "{", so a line holding both, such as a={x, is read as an
            ' attribute.
            If line.Contains("="c) Then
                ' KeyValuePair
                Dim item As KeyValuePair(Of String, String) = ParseToKeyValuePair(line)

                ' A key that repeats keeps its last value.
                If Not configItem.GetAttributes().ContainsKey(item.Key) Then
                    configItem.GetAttributes().Add(item.Key, item.Value)
                Else
                    configItem.GetAttributes()(item.Key) = item.Value
                End If
            ElseIf line.Contains("{"c) Then ' config section
                Dim index As Integer
                Dim subConfigItem As New PropertyNode(ExtractBlock(lines, p, index))
                ' The trailing '{' and any space before it are removed, so "layout {" gives the
                ' name "layout".
                subConfigItem.SetName(line.Trim().TrimEnd("{"c).TrimEnd())
                subConfigItem.SetParent(configItem)
                subConfigItem.SetContext(configItem.GetContext())
                configItem.GetChildren().Add(subConfigItem)
                p = index - 1
            End If
            ' no need to deal with "}"
        Next
    End Sub

    Public Function ExtractBlock(text As String) As String
        Dim endIndex As Integer
        Return ExtractBlock(text.Split(New [Char]() {ControlChars.Cr, ControlChars.Lf}, StringSplitOptions.RemoveEmptyEntries), 0, endIndex)
    End Function

    Private Function ExtractBlock(lines As String(), startIndex As Integer, <System.Runtime.InteropServices.Out()> ByRef endIndex As Integer) As String
        Dim line As String
        Dim depth As Integer = 1 ' including start item
        Dim builder As New System.Text.StringBuilder()
        endIndex = startIndex + 1

        ' A line with "{" counts as an opening even if it also has "}". If there are too few
        ' closing lines, lines(endIndex) runs past the array and throws IndexOutOfRangeException.
        While (depth <> 0)
            line = lines(endIndex)
            endIndex += 1

            If line.Contains("{"c) Then
                ' child node
                depth += 1
            ElseIf line.Contains("}"c) Then
                depth -= 1
            End If

            ' Nested lines are kept but the closing line of the outer block is not. From "a {",
            ' "x=1", "b {", "y=2", "}", "}" the result is "x=1", "b {", "y=2", "}".
            If depth <> 0 Then
                ' save subtext
                builder.AppendLine(line)
            End If
        End While

        Return builder.ToString()
    End Function

    ''' <summary>
    ''' To KeyValuePair(string, string)
    ''' </summary>
    ''' <param name="line"></param>
    ''' <returns></returns>
    Private Function ParseToKeyValuePair(line As String) As KeyValuePair(Of String, String)
        ' Quote in pair.
        'ex: background-color="range/background-color" ;
        Dim items = line.TrimEnd(ControlChars.Cr, ControlChars.Lf).Split("="c)

        ' items(1) always exists because the caller checked for "=". Only a quote right after "="
        ' is stripped, so the example gives key background-color.string and value
        ' range/background-color" ; with its closing quote kept.
        If items(1).StartsWith(ControlChars.Quote) Then
            items(0) &= ".string" ' contents are string.
            items(1) = items(1).TrimStart(ControlChars.Quote)
        End If

        Dim builder As New Text.StringBuilder()
        Dim p As Integer

        ' The pieces after the first "=" are joined again, so a=b=c gives key a and value b=c.
        For p = 1 To items.Length - 1
            builder.Append("=" & items(p))
        Next

        ' Substring(1) drops the "=" the loop put in front of the first piece.
        Dim value As String = builder.ToString().Substring(1, builder.Length - 1).Trim()
        Dim pair As New KeyValuePair(Of String, String)(items(0).Trim(), value)
        Return pair
    End Function

    <System.Runtime.CompilerServices.Extension> _
    Friend Function SerializeNode(node As PropertyNode, indent As Integer) As String
        If node Is Nothing Then
            Throw New ArgumentNullException(StringTable.GetString(1600726342))
        End If

        Dim builder As New System.Text.StringBuilder()
        Dim spaces As New String(" "c, indent)

        For Each pair As KeyValuePair(Of String, String) In node.GetAttributes()
            builder.AppendFormat(StringTable.GetString(1600726353), spaces, FormatPair(pair))
        Next

        For Each child As PropertyNode In node.GetChildren()
            builder.AppendFormat(StringTable.GetString(1600726367), spaces, child.GetName(), StringTable.GetString(1600726770))
            builder.Append(SerializeNode(child, indent + 1))
            builder.AppendFormat(StringTable.GetString(1600726353), spaces, StringTable.GetString(1600726384))
        Next

        Return builder.ToString()
    End Function

    Private Function FormatPair(pair As KeyValuePair(Of String, String)) As String
        Return (pair.Key & "=" & pair.Value).Replace(StringTable.GetString(1600726392), StringTable.GetString(1600726276))
    End Function

    <System.Runtime.CompilerServices.Extension> _
    Public Function AddChild(parent As PropertyNode, name As String, content As String) As PropertyNode
        Dim child As New PropertyNode()
        child.SetName(name)
        child.SetParent(parent)
        child.SetContext(parent.GetContext())

        ' Null or empty content gives a child with no attributes or children.
        If Not String.IsNullOrEmpty(content) Then
            Dim block As String = ExtractBlock(content)
            ParseInto(child, block)
        End If

        parent.GetChildren().Add(child)
        Return child
    End Function

    <System.Runtime.CompilerServices.Extension> _
    Public Sub RemoveNodesWithValues(parent As PropertyNode, values As String())
        ' Matches are gathered first and removed afterwards, so the children collection is not
        ' changed while For Each is walking it.
        Dim toRemove As New List(Of PropertyNode)()

        For Each child As PropertyNode In parent.GetChildren()
            For Each pair As KeyValuePair(Of String, String) In child.GetAttributes()
                ' Only direct children are checked, with an exact match of any attribute value.
                ' Exit For stops at the first match, so each child is listed once.
                If values.Contains(pair.Value) Then
                    toRemove.Add(child)
                    Exit For
                End If
            Next
        Next

        If toRemove.Count <> 0 Then
            For Each node As PropertyNode In toRemove
                parent.GetChildren().Remove(node)
            Next
        End If
    End Sub
End Module
