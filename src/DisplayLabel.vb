''' <summary>
''' Builds the display text for a font setting. A flags value chooses which of the settings' big
''' font, file name and Windows font appear, and ToString falls back to the title when no flag is
''' set. The constructor installs a new FontSettings2, so BuildDescription can read settings before
''' SetSettings is ever called.
''' </summary>
Friend NotInheritable Class DisplayLabel
    Private _flags As FontSettings2.DisplayParts
    Private _settings As FontSettings2
    Private _title As String = String.Empty

    Public Sub New()
        SetSettings(New FontSettings2())
    End Sub

    Friend Function GetFlags() As FontSettings2.DisplayParts
        Return _flags
    End Function

    Friend Sub SetFlags(flags As FontSettings2.DisplayParts)
        _flags = flags
    End Sub

    Friend Function GetSettings() As FontSettings2
        Return _settings
    End Function

    Friend Sub SetSettings(settings As FontSettings2)
        _settings = settings
    End Sub

    Public Function IsEmpty() As Boolean
        Return GetFlags() = FontSettings2.DisplayParts.None
    End Function

    Public Function BuildDescription() As String
        Dim text As String = String.Empty
        ' Parts are added in a fixed order: font name, file name, then Windows font. Each flag is
        ' tested by masking, so any combination works; for example, FontName Or WindowsFont gives
        ' the big font followed by the Windows font.
        If (GetFlags() And FontSettings2.DisplayParts.FontName) > 0 Then
            text = text & "" & GetSettings().GetBigFont() & ""
        End If
        If (GetFlags() And FontSettings2.DisplayParts.FileName) > 0 Then
            ' The separator goes only between parts and never before the first one.
            If text <> String.Empty Then
                text &= ""
            End If
            text = text & "" & GetSettings().FileName & ""
        End If
        If (GetFlags() And FontSettings2.DisplayParts.WindowsFont) > 0 Then
            If text <> String.Empty Then
                text &= ""
            End If
            text = text & "" & GetSettings().WindowsFont & ""
        End If
        Return text
    End Function

    Friend Sub SetTitle(title As String)
        _title = title
    End Sub

    Public Function GetTitle() As String
        Return _title
    End Function

    Public Overrides Function ToString() As String
        Dim title, result As String
        ' The title is used only when no flag is set, so a label with any flag set ignores its
        ' title.
        If IsEmpty() Then
            title = GetTitle()
            If Not title.EndsWith("") Then
                title &= ""
            End If
            result = title & ""
        Else
            Dim description As String = BuildDescription()
            If Not description.EndsWith("") Then
                description &= ""
            End If
            result = description & ""
        End If
        Return result
    End Function
End Class
