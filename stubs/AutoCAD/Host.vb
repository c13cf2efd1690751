' Stand-in for AutoCAD itself: a console program that loads a plug-in and runs its commands.
' Usage: mono AcadHost.exe <plug-in dll>. At "Command:" type a command name (any case), or NEW,
' OPEN <file>, QUIT; end of input is QUIT.
Imports System.Reflection
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.Runtime

Module Host

    Private ReadOnly _applications As New List(Of IExtensionApplication)
    Private ReadOnly _commands As New Dictionary(Of String, MethodInfo)(StringComparer.OrdinalIgnoreCase)

    Function Main(ByVal args As String()) As Integer
        If args.Length < 1 Then
            Console.Error.WriteLine("usage: mono AcadHost.exe <plug-in dll>")
            Return 1
        End If
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveSelf
        Dim out As IO.TextWriter = HostEnvironment.Output
        Dim plugin As Assembly = Assembly.LoadFrom(IO.Path.GetFullPath(args(0)))
        Dim types As Type()
        Try
            types = plugin.GetTypes()
        Catch ex As ReflectionTypeLoadException
            types = ex.Types.Where(Function(t) t IsNot Nothing).ToArray()
        End Try

        For Each t As Type In types
            ' A type or method that needs WPF, which cannot load under Mono, holds no command.
            Dim methods As MethodInfo() = {}
            Dim isApplication As Boolean
            Try
                methods = t.GetMethods(BindingFlags.Instance Or BindingFlags.Static Or BindingFlags.Public)
                isApplication = t.IsClass AndAlso Not t.IsAbstract AndAlso GetType(IExtensionApplication).IsAssignableFrom(t)
            Catch ex As TypeLoadException
            End Try
            For Each method As MethodInfo In methods
                Dim attributes As Object() = {}
                Try
                    attributes = method.GetCustomAttributes(GetType(CommandMethodAttribute), False)
                Catch ex As IO.FileNotFoundException
                End Try
                For Each attribute As CommandMethodAttribute In attributes
                    _commands(attribute.GlobalName) = method
                Next
            Next
            If isApplication Then
                Try
                    Dim app As IExtensionApplication = DirectCast(Activator.CreateInstance(t), IExtensionApplication)
                    _applications.Add(app)
                    app.Initialize()
                Catch ex As System.Exception
                    PrintError(t.FullName & ".Initialize", ex)
                End Try
            End If
        Next

        Do
            Dim line As String = HostEnvironment.Prompt("Command: ")
            If line Is Nothing Then Exit Do
            line = line.Trim()
            If line.Length = 0 Then Continue Do
            Dim space As Integer = line.IndexOf(" "c)
            Dim name As String = If(space < 0, line, line.Substring(0, space))
            Dim rest As String = If(space < 0, String.Empty, line.Substring(space + 1).Trim())
            Select Case name.ToUpperInvariant()
                Case "QUIT", "EXIT"
                    Exit Do
                Case "NEW", "OPEN"
                    ' An error from the plug-in's document handlers is printed and the prompt goes on.
                    Try
                        If name.ToUpperInvariant() = "NEW" Then
                            Core.Application.DocumentManager.AddNew()
                        Else
                            If rest.Length = 0 Then rest = HostEnvironment.Prompt("Drawing file: ")
                            If Not String.IsNullOrEmpty(rest) Then Core.Application.DocumentManager.Open(rest.Trim(""""c), False)
                        End If
                    Catch ex As System.Exception
                        PrintError(name.ToUpperInvariant(), ex)
                    End Try
                Case Else
                    RunCommand(name)
            End Select
        Loop

        For Each app As IExtensionApplication In _applications
            Try
                app.Terminate()
            Catch ex As System.Exception
                PrintError(app.GetType().FullName & ".Terminate", ex)
            End Try
        Next
        out.Flush()
        Return 0
    End Function

    ''' <summary>Runs a command on a new instance of its class; an error is printed and the prompt goes on.</summary>
    Private Sub RunCommand(ByVal name As String)
        Dim method As MethodInfo = Nothing
        If Not _commands.TryGetValue(name, method) Then
            HostEnvironment.Output.WriteLine("No command " & name.ToUpperInvariant() & " here.")
            Return
        End If
        Try
            ' Each call here makes a new instance of the declaring class, so instance fields do
            ' not carry over from one command run to the next. AutoCAD instead keeps one instance
            ' of the class per document.
            Dim target As Object = If(method.IsStatic, Nothing, Activator.CreateInstance(method.DeclaringType))
            method.Invoke(target, Nothing)
        Catch ex As System.Exception
            PrintError(name, ex)
        End Try
    End Sub

    Private Sub PrintError(ByVal where As String, ByVal ex As System.Exception)
        While (TypeOf ex Is TargetInvocationException OrElse TypeOf ex Is TypeInitializationException) AndAlso ex.InnerException IsNot Nothing
            ex = ex.InnerException
        End While
        HostEnvironment.Output.WriteLine("; error in " & where & ": " & ex.GetType().FullName & ": " & ex.Message)
        Dim inner As System.Exception = ex.InnerException
        While inner IsNot Nothing
            HostEnvironment.Output.WriteLine(";   caused by " & inner.GetType().FullName & ": " & inner.Message)
            inner = inner.InnerException
        End While
    End Sub

    ''' <summary>The plug-in names this program's assembly; hand it the one already running.</summary>
    Private Function ResolveSelf(ByVal sender As Object, ByVal e As ResolveEventArgs) As Assembly
        If New AssemblyName(e.Name).Name = GetType(Host).Assembly.GetName().Name Then Return GetType(Host).Assembly
        Return Nothing
    End Function

End Module
