' Swaps fonts in a drawing's text styles for those chosen in FontSettings2 and builds a
' DisplayLabel that lists each swap. If ResolveFontFlags reports any display part, the label is
' returned at once and no style is touched. Otherwise shape-font styles get their big-font and
' shape files replaced unless a TemplateCollection entry matches. TrueType styles get their face
' replaced unless it appears in the shape-font or big-font family lists. The transaction is
' committed only when something changed.
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.GraphicsInterface

Friend NotInheritable Class TextStyleFontUpdater

    Public Shared Function UpdateTextStyleFont(textStyles As TextStyleEnumerator2, settings As FontSettings2) As DisplayLabel
        Dim parts As FontSettings2.DisplayParts = settings.ResolveFontFlags()
        Dim result As New DisplayLabel()
        result.SetFlags(parts)
        result.SetSettings(settings)
        If parts > 0 Then
            Return result
        End If

        Dim templates As New TemplateCollection()
        Dim shapeFonts As FontFamilyList = FontFamilyList.GetOrCreate(FontSettings2.ShapeFontName)
        Dim bigFonts As FontFamilyList = FontFamilyList.GetOrCreate(FontSettings2.BigFontName)
        Dim changed As Boolean = False

        For Each record As TextStyleTableRecord In textStyles
            If record Is Nothing Then Continue For
            ' An empty TypeFace marks a shape-font style, whose fonts are named by file rather
            ' than by face.
            If record.Font.TypeFace = String.Empty Then
                ' The file name is upper-cased but item.Name is not, so a template only matches
                ' when its name is stored in upper case. Enabled entries are checked against
                ' big-font files, disabled ones against shape files.
                If templates.FirstOrDefault(Function(item As ItemDescriptor) item.IsEnabled() AndAlso item.Name = record.BigFontFileName.ToUpper()) Is Nothing Then
                    result.SetTitle(result.GetTitle() & StringTable.GetString(1600719966) & record.Name & StringTable.GetString(1600719981) & record.BigFontFileName & StringTable.GetString(1600719874) & settings.GetBigFont() & StringTable.GetString(1600719895))
                    record.BigFontFileName = settings.GetBigFont()
                    changed = True
                End If
                If templates.FirstOrDefault(Function(item As ItemDescriptor) Not item.IsEnabled() AndAlso item.Name = record.FileName.ToUpper()) Is Nothing Then
                    result.SetTitle(result.GetTitle() & StringTable.GetString(1600719966) & record.Name & StringTable.GetString(1600719903) & record.FileName & StringTable.GetString(1600719874) & settings.FileName & StringTable.GetString(1600719895))
                    record.FileName = settings.FileName
                    changed = True
                End If
            Else
                ' The prefix tested here is put back in front of the replacement face. Leading '@'
                ' characters are trimmed before the case-insensitive lookup.
                Dim isVertical As Boolean = record.Font.TypeFace.StartsWith(StringTable.GetString(1600719928))
                Dim typeFaceName As String = record.Font.TypeFace.TrimStart(New Char() {"@"c})
                If shapeFonts.FirstOrDefault(Function(spec As ControlSpec) spec.Name.ToUpper() = typeFaceName.ToUpper()) Is Nothing AndAlso bigFonts.FirstOrDefault(Function(spec As ControlSpec) spec.Name.ToUpper() = typeFaceName.ToUpper()) Is Nothing Then
                    Dim fontName As String = settings.WindowsFont
                    If isVertical Then
                        fontName = StringTable.GetString(1600719928) & fontName
                    End If
                    result.SetTitle(result.GetTitle() & StringTable.GetString(1600719966) & record.Name & StringTable.GetString(1600720064) & record.Font.TypeFace & StringTable.GetString(1600719874) & fontName & StringTable.GetString(1600719895))
                    ' Only the face name changes; bold, italic, character set and pitch-and-family
                    ' carry over from the old font.
                    record.Font = New FontDescriptor(fontName, record.Font.Bold, record.Font.Italic, record.Font.CharacterSet, record.Font.PitchAndFamily)
                    changed = True
                End If
            End If
        Next

        ' With no change, the transaction is left uncommitted.
        If changed Then
            textStyles.GetTransaction().Commit()
        End If
        Return result
    End Function
End Class
