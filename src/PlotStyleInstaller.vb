''' <summary>
''' Maps the host application's version to a style resource name and writes two embedded style files
''' into the AutoCAD plot-styles folder. It also works out that folder's paths and caches them. All
''' three public paths find the root the same way: they take the first color-dependent plot-style
''' path that contains a marker string and cut it just past that marker. MeasurementRecord, also in
''' this file, is a plain holder for times, a status and a size.
''' </summary>
Friend NotInheritable Class PlotStyleInstaller
    ''' <summary>
    ''' Keys are "Major", a separator, then "Minor", built the way InstallStyleFiles builds them.
    ''' Values are resource names.
    ''' </summary>
    Private Shared ReadOnly _styleFiles As New Dictionary(Of String, String)

    ''' <summary>
    ''' Both cached paths are empty until computed, and either getter fills both at once.
    ''' </summary>
    Private Shared _styleSubdirectory As String = String.Empty
    Private Shared _styleDirectory As String = String.Empty
    ''' <summary>
    ''' Fills fifteen entries. Dictionary.Add throws on a duplicate key, so every version key must
    ''' be distinct.
    ''' </summary>
    Shared Sub New()
        _styleFiles.Add(StringTable.GetString(1600722269), StringTable.GetString(1600722280))
        _styleFiles.Add(StringTable.GetString(1600722291), StringTable.GetString(1600722302))
        _styleFiles.Add(StringTable.GetString(1600722185), StringTable.GetString(1600722196))
        _styleFiles.Add(StringTable.GetString(1600722207), StringTable.GetString(1600722218))
        _styleFiles.Add(StringTable.GetString(1600722229), StringTable.GetString(1600722368))
        _styleFiles.Add(StringTable.GetString(1600722379), StringTable.GetString(1600722390))
        _styleFiles.Add(StringTable.GetString(1600722401), StringTable.GetString(1600722412))
        _styleFiles.Add(StringTable.GetString(1600722423), StringTable.GetString(1600722306))
        _styleFiles.Add(StringTable.GetString(1600722317), StringTable.GetString(1600722328))
        _styleFiles.Add(StringTable.GetString(1600722339), StringTable.GetString(1600722350))
        _styleFiles.Add(StringTable.GetString(1600722361), StringTable.GetString(1600721476))
        _styleFiles.Add(StringTable.GetString(1600721487), StringTable.GetString(1600721498))
        _styleFiles.Add(StringTable.GetString(1600721509), StringTable.GetString(1600721520))
        _styleFiles.Add(StringTable.GetString(1600721531), StringTable.GetString(1600721414))
        _styleFiles.Add(StringTable.GetString(1600721425), StringTable.GetString(1600721436))
    End Sub

    ''' <summary>
    ''' Versions that are not mapped get a default table string instead of an exception.
    ''' </summary>
    Friend Shared Function LookupStyleFile(ByVal version As String) As String
        If _styleFiles.Keys.Contains(version) Then
            Return _styleFiles(version)
        End If
        Return StringTable.GetString(1600721447)
    End Function

    Friend Shared Function InstallStyleFiles() As Boolean
        Dim styleRoot As String
        Try
            ' The current host version is turned into a lookup key with the same shape as the
            ' dictionary keys.
            Dim version = String.Concat(Autodesk.AutoCAD.ApplicationServices.Core.Application.Version.Major, StringTable.GetString(1600718201), Autodesk.AutoCAD.ApplicationServices.Core.Application.Version.Minor)
            If _styleFiles.Keys.Contains(version) Then

                Dim styleResource = _styleFiles(version)
                Dim firstStyle As Byte() = Nothing
                Dim secondStyle As Byte() = Nothing
                ' Only nine resource names load the byte arrays. Versions mapped to the first six
                ' values leave both arrays Nothing, and the method returns False.
                Select Case styleResource
                    Case StringTable.GetString(1600722412), StringTable.GetString(1600722306), StringTable.GetString(1600722328), StringTable.GetString(1600722350), StringTable.GetString(1600721476), StringTable.GetString(1600721498), StringTable.GetString(1600721520), StringTable.GetString(1600721414), StringTable.GetString(1600721436)
                        firstStyle = ImageResources.GetFirstBytes()
                        secondStyle = ImageResources.GetSecondBytes()
                End Select
                If (firstStyle Is Nothing) OrElse (secondStyle Is Nothing) Then
                    Return False
                End If

                Dim plotStyles As List(Of String) = Autodesk.AutoCAD.PlottingServices.PlotConfigManager.ColorDependentPlotStyles.Cast(Of String)().ToList()
                ' The marker is searched in a lowercase copy, so the match ignores case.
                Dim firstPath As String = plotStyles.FirstOrDefault(Function(pDirectory As String) Not String.IsNullOrEmpty(pDirectory) AndAlso pDirectory.ToLower().Contains(StringTable.GetString(1600722258)))
                If ValueChecks.IsNotEmpty(firstPath) Then
                    Dim ind = firstPath.ToLower().IndexOf(StringTable.GetString(1600722258))
                    ' Keeps the original-cased text up to four characters past where the marker
                    ' starts. For example, a marker at index 10 keeps the first 14 characters.
                    styleRoot = firstPath.Substring(0, ind + 4)
                Else
                    ' When no path matches, the count and the joined list are logged to help
                    ' diagnose the problem.
                    PlotPresentation.AppState.GetLogger().Info(StringTable.GetString(1600721468) & plotStyles.Count & StringTable.GetString(1600721647) & ArrayHelper.JoinItems(plotStyles), 0)
                    styleRoot = String.Empty
                End If

                If ValueChecks.IsNotEmpty(styleRoot) Then
                    ' The first file goes into the style directory and the second into its
                    ' subdirectory. Both names start with the product name. WriteAllBytes
                    ' overwrites existing files, and a missing directory throws into the Catch
                    ' below.
                    Dim firstTarget = System.IO.Path.Combine(styleRoot, StringTable.GetString(1600721546), CALVOVEL.Common.Contracts.Constants.ProductName & StringTable.GetString(1600721561))
                    Dim secondTarget = System.IO.Path.Combine(styleRoot, StringTable.GetString(1600721546), StringTable.GetString(1600721572), CALVOVEL.Common.Contracts.Constants.ProductName & StringTable.GetString(1600721588))
                    System.IO.File.WriteAllBytes(firstTarget, firstStyle)
                    System.IO.File.WriteAllBytes(secondTarget, secondStyle)

                    ' True only after both files have been written.
                    Return True
                End If
            Else
                PlotPresentation.AppState.GetLogger().Info(StringTable.GetString(1600721599) & version, 0)
            End If
        Catch ex As Exception
            ' Any failure is logged and falls through to False, so callers never see an exception.
            PlotPresentation.AppState.GetLogger().Error(StringTable.GetString(1600721764), ex, 0)
        End Try
        Return False
    End Function


    ''' <summary>
    ''' Computed lazily. If no path matches, the root is empty and Path.Combine returns just the
    ''' relative folder names. Those are not empty, so the lookup is never retried.
    ''' </summary>
    Friend Shared Function GetStyleDirectory() As String
        If ValueChecks.IsEmpty(_styleDirectory) Then
            Dim plotStyles As List(Of String) = Autodesk.AutoCAD.PlottingServices.PlotConfigManager.ColorDependentPlotStyles.Cast(Of String)().ToList()
            Dim firstPath As String = plotStyles.FirstOrDefault(Function(pDirectory As String) Not String.IsNullOrEmpty(pDirectory) AndAlso pDirectory.ToLower().Contains(StringTable.GetString(1600722258)))
            Dim styleRoot As String
            If ValueChecks.IsNotEmpty(firstPath) Then
                Dim ind = firstPath.ToLower().IndexOf(StringTable.GetString(1600722258))
                styleRoot = firstPath.Substring(0, ind + 4)
            Else
                PlotPresentation.AppState.GetLogger().Info(StringTable.GetString(1600721468) & plotStyles.Count & StringTable.GetString(1600721647) & ArrayHelper.JoinItems(plotStyles), 0)
                styleRoot = String.Empty
            End If
            _styleDirectory = System.IO.Path.Combine(styleRoot, StringTable.GetString(1600721546))
            _styleSubdirectory = System.IO.Path.Combine(styleRoot, StringTable.GetString(1600721546), StringTable.GetString(1600721572))
        End If
        Return _styleDirectory
    End Function


    ''' <summary>
    ''' Uses the same lookup as GetStyleDirectory and fills both fields, so calling either getter
    ''' first gives the same cached pair.
    ''' </summary>
    Friend Shared Function GetStyleSubdirectory() As String
        If ValueChecks.IsEmpty(_styleSubdirectory) Then
            Dim plotStyles As List(Of String) = Autodesk.AutoCAD.PlottingServices.PlotConfigManager.ColorDependentPlotStyles.Cast(Of String)().ToList()
            Dim firstPath As String = plotStyles.FirstOrDefault(Function(pDirectory As String) Not String.IsNullOrEmpty(pDirectory) AndAlso pDirectory.ToLower().Contains(StringTable.GetString(1600722258)))
            Dim styleRoot As String
            If ValueChecks.IsNotEmpty(firstPath) Then
                Dim ind = firstPath.ToLower().IndexOf(StringTable.GetString(1600722258))
                styleRoot = firstPath.Substring(0, ind + 4)
            Else
                PlotPresentation.AppState.GetLogger().Info(StringTable.GetString(1600721468) & plotStyles.Count & StringTable.GetString(1600721647) & ArrayHelper.JoinItems(plotStyles), 0)
                styleRoot = String.Empty
            End If
            _styleDirectory = System.IO.Path.Combine(styleRoot, StringTable.GetString(1600721546))
            _styleSubdirectory = System.IO.Path.Combine(styleRoot, StringTable.GetString(1600721546), StringTable.GetString(1600721572))
        End If
        Return _styleSubdirectory
    End Function
End Class

''' <summary>
''' Plain data holder. The start, end and status values are public fields, while width and height go
''' through get/set methods with no validation.
''' </summary>
Friend NotInheritable Class MeasurementRecord
    Public StartTime As Long
    Public Status As Int32
    Public EndTime As Long
    Private _width As Double
    Private _height As Double

    Public Function GetWidth() As Double
        Return _width
    End Function

    Public Sub SetWidth(ByVal value As Double)
        _width = value
    End Sub

    Public Function GetHeight() As Double
        Return _height
    End Function

    Public Sub SetHeight(ByVal value As Double)
        _height = value
    End Sub
End Class
