' Fills the window's settings controls from the saved analyzer state and handles the two title-bar
' links. Initdata copies the save-folder settings into the checkbox and text box. BindComboBoxData
' runs LoadFontNames on a background task through an AsyncActionRunner, and LoadFontNames switches
' back to the dispatcher to fill both font combos and select the stored fonts. The link handlers
' open a page taken from the current session scope when one is present and fall back to fixed
' pages otherwise.
Imports System.Windows
Imports System.Windows.Controls
Imports PlotPresentation

Namespace CALVOVEL.CAD.Windows
Partial Class WindowMain
    Private Sub Initdata()
        _useDefaultFolderCheck.IsChecked = AppState.Analyzer.SaveSet.IsLastSaveDir
        ' The folder text is filled only when the default-folder option is off; otherwise the text
        ' box keeps whatever it already shows.
        If Not AppState.Analyzer.SaveSet.IsLastSaveDir Then
            _outputFolderText.Text = AppState.Analyzer.SaveSet.LastSaveDir
        End If
    End Sub

    Private Sub BindComboBoxData()
        Dim runner As New ControlDialogs.AsyncActionRunner()
        runner.Work = AddressOf LoadFontNames
        runner.Owner = Me
        ' The busy and completion callbacks have empty bodies, so nothing on screen changes while
        ' fonts load; BusyChanged is still invoked with False before the task starts.
        runner.BusyChanged = Sub(busy As Boolean)
                             End Sub
        runner.Completed = Sub(success As Boolean)
                           End Sub
        runner.Caption = "正在加载字体"
        runner.[Error] = Nothing
        runner.BusyChanged?.Invoke(False)
        ' RunAction runs on a thread-pool thread once Start is called, and DispatchCompletion is
        ' chained with ContinueWith without options, so it runs after RunAction whether it
        ' finishes normally or throws.
        Dim loadTask As New Task(New Action(AddressOf runner.RunAction))
        loadTask.ContinueWith(New Action(Of Task)(AddressOf runner.DispatchCompletion))
        loadTask.Start()
    End Sub

    Private Sub LoadFontNames()
        Dim fonts As New TemplateCollection()
        ' Entries where IsEnabled is False feed the SHX list and enabled entries feed the big-font
        ' list; both lists are built on the worker thread.
        Dim shxFonts As List(Of String) = fonts.Where(Function(x) Not x.IsEnabled()).Select(Function(x) x.Name).ToList()
        Dim bigFonts As List(Of String) = fonts.Where(Function(x) x.IsEnabled()).Select(Function(x) x.Name).ToList()
        ' Controls may only be touched on the UI thread, so filling and selecting are marshalled
        ' with Dispatcher.Invoke, which blocks the worker until they finish.
        Dispatcher.Invoke(New Action(
            Sub()
                FillComboBox(_bigFontCombo, bigFonts)
                FillComboBox(_shxFontCombo, shxFonts)
                ' IndexOf returns -1 when the stored font is not in the list, which leaves that
                ' combo with no selection.
                _bigFontCombo.SelectedIndex = bigFonts.IndexOf(AppState.Analyzer.FontSet.BigFont)
                _shxFontCombo.SelectedIndex = shxFonts.IndexOf(AppState.Analyzer.FontSet.SHXFont)
            End Sub))
    End Sub

    ''' <summary>
    ''' Each string gets a new ComboBoxItem, and ItemsSource is replaced as a whole; ChoosedFonts
    ''' later reads the Content of these items.
    ''' </summary>
    Friend Shared Sub FillComboBox(cbx As ComboBox, list As List(Of String))
        Dim item As String
        Dim items As List(Of ComboBoxItem) = New List(Of ComboBoxItem)
        For Each item In list
            items.Add(New ComboBoxItem With {.Content = item})
        Next
        cbx.ItemsSource = items
    End Sub

    Private Sub OpenCustomsite(sender As Object, e As RoutedEventArgs)
        If _session IsNot Nothing Then
            ' The portal query is appended to the portal page address. Without it the plain home
            ' page opens.
            If _session.Scope IsNot Nothing AndAlso ValueChecks.IsNotEmpty(CObj(_session.Scope.PortalQuery)) Then
                Process.Start("https://portal.example/#/home?o=" & _session.Scope?.PortalQuery)
                Return
            End If
        End If
        Process.Start("https://portal.example/")

    End Sub

    Private Sub OpenHelpdocument(sender As Object, e As RoutedEventArgs)
        If _session IsNot Nothing Then
            ' The help link opens only when it is an http or https link; otherwise the help page
            ' opens.
            If _session.Scope IsNot Nothing AndAlso ValueChecks.IsNotEmpty(CObj(_session.Scope.HelpUrl)) AndAlso IsWebUrl(_session.Scope.HelpUrl) Then
                Process.Start(_session.Scope.HelpUrl)
                Return
            End If
        End If
        Process.Start("https://portal.example/#/help")

    End Sub

    ''' <summary>
    ''' Only absolute http or https URIs pass; relative paths, other schemes such as file, and
    ''' unparsable strings return False.
    ''' </summary>
    Private Shared Function IsWebUrl(value As String) As Boolean
        Dim link As Uri = Nothing
        Return Uri.TryCreate(value, UriKind.Absolute, link) AndAlso (link.Scheme = Uri.UriSchemeHttp OrElse link.Scheme = Uri.UriSchemeHttps)
    End Function

End Class
End Namespace
