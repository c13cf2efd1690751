' Ties this extension's lifecycle to AutoCAD: Initialize runs when the module loads, Terminate
' when it unloads, and CADCommand exposes the command that opens the main window. Initialize
' subscribes to DocumentCreated so that each new document gets font styles applied when the font
' setting is enabled. It then builds or reuses a partial .cuix menu whose file name carries the
' AutoCAD major and minor version, and loads that menu if it is not attached. Terminate detaches
' the partial menu and deletes the file.
Imports CALVOVEL.CAD
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime
Imports Autodesk.AutoCAD.Customization
Imports System.IO
Imports CALVOVEL.CAD.Environment

Namespace CALVOVEL.CAD.Environment
    Public Class CADApp
        Implements IExtensionApplication

        Public Sub Initialize() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Initialize
            AddHandler Core.Application.DocumentManager.DocumentCreated,
                Sub(sender, eventargs)
                    If PlotPresentation.AppState.Analyzer.FontSet.Enable Then
                        eventargs.Document.Editor.WriteMessage("主动关闭分层打印" & StringTable.GetString(1600720051))
                        ' Stays False unless all three font names are non-empty and ApplyFontStyle
                        ' reports success.
                        Dim styleApplied As Boolean
                        If Not PlotPresentation.AppState.Analyzer.FontSet.Enable Then
                            styleApplied = False
                        ElseIf ValueChecks.IsEmpty(PlotPresentation.AppState.Analyzer.FontSet.SHXFont) OrElse
                            ValueChecks.IsEmpty(PlotPresentation.AppState.Analyzer.FontSet.BigFont) OrElse
                            ValueChecks.IsEmpty(PlotPresentation.AppState.Analyzer.FontSet.WindowsFont) Then
                            styleApplied = False
                        Else
                            Using eventargs.Document.LockDocument()
                                Dim styleSetup As New CadHelpers.StyleSetup()
                                styleSetup.Context = New DocumentAccess(eventargs.Document)
                                Try
                                    ' RunAndWait executes ApplyFontStyle and blocks until its
                                    ' Boolean result is available. Regen runs only on True, so the
                                    ' editor redraws with the new styles.
                                    Dim result As Boolean = ControlDialogs.RunAndWait(Of Boolean)(New Func(Of Boolean)(AddressOf styleSetup.ApplyFontStyle), Nothing)
                                    If result Then
                                        eventargs.Document.Editor.Regen()
                                    End If
                                    styleApplied = result
                                Finally
                                    If styleSetup.Context IsNot Nothing Then
                                        styleSetup.Context.Dispose()
                                    End If
                                End Try
                            End Using
                        End If
                        eventargs.Document.Editor.WriteMessage("分层打印是否开启：" & If(styleApplied, "是", "否") & StringTable.GetString(1600720051))
                    End If
                End Sub

            ' FILEDIA 1 makes commands that take file names show dialogs instead of prompting on
            ' the command line.
            Core.Application.SetSystemVariable("FILEDIA", 1)

            '菜单
            Dim partialFilePath As String = System.IO.Path.Combine(ZTUtils.GetSharedDataPath(), String.Format("ZTCADM{0}.{1}.cuix", Core.Application.Version.Major, Core.Application.Version.Minor))
            ' The main customization file is found through the Acadcuiloadlocation system
            ' variable. When it is absent, the partial menu cannot be registered, so Initialize
            ' stops with an exception.
            Dim acadCuiPath As String = String.Concat(Core.Application.GetSystemVariable("Acadcuiloadlocation"), "\acad.cuix")
            If Not IO.File.Exists(acadCuiPath) Then Throw New FileMissingException("未找到acad.cuix文件，加载菜单失败")

            ' If the partial file is already attached, it is unloaded and the main file is reread,
            ' so loadedMenu reflects the state after unloading and the load below can reattach it.
            Dim loadedMenu As Boolean = New CustomizationSection(acadCuiPath).PartialCuiFiles.Contains(partialFilePath)
            If loadedMenu Then
                Application.UnloadPartialMenu(partialFilePath)
                acadCuiPath = String.Concat(Core.Application.GetSystemVariable("Acadcuiloadlocation"), "\acad.cuix")
                If Not IO.File.Exists(acadCuiPath) Then Throw New FileMissingException("未找到acad.cuix文件，加载菜单失败")

                loadedMenu = New CustomizationSection(acadCuiPath).PartialCuiFiles.Contains(partialFilePath)
            End If
            ' The partial file is generated only when missing. It holds one menu group, a single
            ' macro, a pop menu aliased acad and one item pointing at that macro, and is saved to
            ' the versioned path.
            If Not IO.File.Exists(partialFilePath) Then
                Dim customSection As New CustomizationSection
                customSection.MenuGroupName = "CALVOVEL.CAD"
                Dim macroGroup = New MacroGroup("CALVOVEL.CAD", customSection.MenuGroup)
                Dim addMenuItem = New MenuMacro(macroGroup, "Macro_AddMenuItem", "(command ""_menuload"" ""acad.mnu"" )", "add menu item")

                Dim stringCollection = New System.Collections.Specialized.StringCollection
                stringCollection.Add("acad")
                Dim popMenu = New PopMenu("CALVOVEL.CAD.Custom.Menu", stringCollection, "CALVOVEL.CAD.Custom.Menu", customSection.MenuGroup)
                Dim popMenuItem = New PopMenuItem(addMenuItem, "CALVOVEL.CAD", popMenu, -1)

                customSection.SaveAs(partialFilePath)
            End If

            If Not loadedMenu Then
                Application.LoadPartialMenu(partialFilePath)
            End If

            PlotStyleInstaller.InstallStyleFiles()
            WinFormInspectModule.InitCompTool()

        End Sub

        Public Sub Terminate() Implements Autodesk.AutoCAD.Runtime.IExtensionApplication.Terminate
            PlotPresentation.AppState.Analyzer.CloseLayerPrintSetting()

            ' This path must be built exactly as in Initialize, or RemovePartialMenu and Delete
            ' would target a different file.
            Dim partialFilePath As String = System.IO.Path.Combine(ZTUtils.GetSharedDataPath(), String.Format("ZTCADM{0}.{1}.cuix", Core.Application.Version.Major, Core.Application.Version.Minor))
            Dim currentCustomSection As New CustomizationSection(String.Concat(Core.Application.GetSystemVariable("Acadcuiloadlocation"), "\acad.cuix"))
            currentCustomSection.RemovePartialMenu(partialFilePath, "CALVOVEL.CAD")
            ' Saves acad.cuix only when the removal changed it. Deleting the partial file
            ' afterwards makes the next Initialize create it again.
            If currentCustomSection.IsModified Then currentCustomSection.Save()
            System.IO.File.Delete(partialFilePath)
        End Sub

    End Class
End Namespace
Namespace CALVOVEL.CAD.Environment
    Public Class CADCommand
#Region "图纸转PDF"
        ''' <summary>
        ''' 图纸转pdf
        ''' </summary>
        <CommandMethod("CALVOVEL", CommandFlags.Session)>
        <CommandMethod("ZTPlot", CommandFlags.Session)>
        Public Sub ShowMainWindow()
            If PlotPresentation.AppState.GetPreviewing() Then Exit Sub

            Try
                ' Opens the window on first use; if it is already visible, it is set back to the
                ' normal window state.
                If Not WindowManager.IsWindowVisible(Of CALVOVEL.CAD.Windows.WindowMain)() Then
                    WindowManager.ShowWindow(Of CALVOVEL.CAD.Windows.WindowMain)()
                Else
                    WindowManager.GetWindow(Of CALVOVEL.CAD.Windows.WindowMain)().WindowState = System.Windows.WindowState.Normal
                End If
            Catch acadEx As Autodesk.AutoCAD.Runtime.Exception
                Console.WriteLine(acadEx.Message)
                Exit Sub
            End Try
        End Sub
#End Region
    End Class
End Namespace
