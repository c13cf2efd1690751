' Part of the AutoCAD stand-in: where the host reads typed input and writes messages, and its
' own folder under the user's home (support folder with acad.cuix, plot styles, plotter
' configurations, plot output).
Imports System.IO

Friend NotInheritable Class HostEnvironment

    Private Sub New()
    End Sub

    ''' <summary>Typed input: commands and the answers to Editor prompts.</summary>
    Friend Shared Property Input As TextReader = Console.In

    Friend Shared Property Output As TextWriter = Console.Out

    Friend Shared ReadOnly Property RootFolder As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.UserProfile), "AcadHost")
        End Get
    End Property

    Friend Shared ReadOnly Property SupportFolder As String
        Get
            Return Ensure("Support")
        End Get
    End Property

    Friend Shared ReadOnly Property PlotStylesFolder As String
        Get
            Return Ensure("Plot Styles")
        End Get
    End Property

    Friend Shared ReadOnly Property PlottersFolder As String
        Get
            Return Ensure("Plotters")
        End Get
    End Property

    Friend Shared ReadOnly Property PlotOutputFolder As String
        Get
            Return Ensure("Plot Output")
        End Get
    End Property

    Friend Shared ReadOnly Property AcadCuiPath As String
        Get
            Return Path.Combine(SupportFolder, "acad.cuix")
        End Get
    End Property

    ''' <summary>Makes the folder, filling a new one with what AutoCAD ships there.</summary>
    Private Shared Function Ensure(ByVal name As String) As String
        Dim folder As String = Path.Combine(RootFolder, name)
        If Not Directory.Exists(folder) Then
            Directory.CreateDirectory(folder)
            Select Case name
                Case "Support"
                    Dim main As New Autodesk.AutoCAD.Customization.CustomizationSection()
                    main.MenuGroupName = "ACAD"
                    main.SaveAs(Path.Combine(folder, "acad.cuix"))
                Case "Plot Styles"
                    File.WriteAllText(Path.Combine(folder, "monochrome.ctb"), "all colours plot black" & Environment.NewLine)
                    File.WriteAllText(Path.Combine(folder, "acad.ctb"), "colours plot as drawn" & Environment.NewLine)
            End Select
        End If
        Return folder
    End Function

    ''' <summary>Paths written the Windows way (backslashes) are read here with this system's separator.</summary>
    Friend Shared Function NormalizePath(ByVal value As String) As String
        If String.IsNullOrEmpty(value) Then Return value
        Return value.Replace("\"c, Path.DirectorySeparatorChar).Replace("/"c, Path.DirectorySeparatorChar)
    End Function

    ''' <summary>Shows a prompt and reads one typed line; Nothing at end of input.</summary>
    Friend Shared Function Prompt(ByVal text As String) As String
        Output.Write(text)
        Output.Flush()
        Dim line As String = Input.ReadLine()
        If line Is Nothing Then
            Output.WriteLine()
        ElseIf Console.IsInputRedirected OrElse Input IsNot Console.In Then
            Output.WriteLine(line)
        End If
        Return line
    End Function
End Class
