' Stand-in for AutoCAD's Autodesk.AutoCAD.ApplicationServices namespace (+ .Core): the
' application, its documents, system variables and partial-menu loading.
Imports Autodesk.AutoCAD.DatabaseServices
Imports System.Collections
Imports Autodesk.AutoCAD.EditorInput
Imports AcRx = Autodesk.AutoCAD.Runtime

Namespace Autodesk.AutoCAD.ApplicationServices

    ''' <summary>Held while a document is written from outside a command; may be taken again while held.</summary>
    Public NotInheritable Class DocumentLock
        Implements IDisposable

        Private ReadOnly _document As Document
        Private _released As Boolean

        Friend Sub New(ByVal document As Document)
            _document = document
            _document.LockCount += 1
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            If _released Then Return
            _released = True
            _document.LockCount -= 1
        End Sub
    End Class

    ''' <summary>An open drawing: its database (in memory) and its editor.</summary>
    Public NotInheritable Class Document
        Private ReadOnly _name As String
        Private ReadOnly _database As Database
        Private ReadOnly _editor As Editor
        Friend LockCount As Integer

        Friend Sub New(ByVal name As String, ByVal fileName As String)
            _name = name
            _database = New Database(True, False)
            _database.SetFilename(fileName)
            _editor = New Editor(Me)
        End Sub

        Public ReadOnly Property Name As String
            Get
                Return _name
            End Get
        End Property

        Public ReadOnly Property Database As Database
            Get
                Return _database
            End Get
        End Property

        Public ReadOnly Property Editor As Editor
            Get
                Return _editor
            End Get
        End Property

        Public ReadOnly Property TransactionManager As TransactionManager
            Get
                Return _database.TransactionManager
            End Get
        End Property

        Public Function LockDocument() As DocumentLock
            Return New DocumentLock(Me)
        End Function

        ''' <summary>Closes the drawing without saving.</summary>
        Public Sub CloseAndDiscard()
            Core.Application.DocumentManager.Remove(Me)
        End Sub
    End Class

    Public NotInheritable Class DocumentCollectionEventArgs
        Inherits EventArgs

        Private ReadOnly _document As Document

        Friend Sub New(ByVal document As Document)
            _document = document
        End Sub

        Public ReadOnly Property Document As Document
            Get
                Return _document
            End Get
        End Property
    End Class

    Public Delegate Sub DocumentCollectionEventHandler(ByVal sender As Object, ByVal e As DocumentCollectionEventArgs)

    ''' <summary>The open drawings; the host starts with one new drawing.</summary>
    Public NotInheritable Class DocumentCollection
        Implements IEnumerable

        Private ReadOnly _documents As New List(Of Document)
        Private _active As Document
        Private _newCount As Integer

        Public Event DocumentCreated As DocumentCollectionEventHandler
        Public Event DocumentActivated As DocumentCollectionEventHandler

        Friend Sub New()
            AddNew()
        End Sub

        Public Property MdiActiveDocument As Document
            Get
                Return _active
            End Get
            Set(ByVal value As Document)
                If value Is _active Then Return
                If Not _documents.Contains(value) Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "document is not open")
                _active = value
                RaiseEvent DocumentActivated(Me, New DocumentCollectionEventArgs(value))
            End Set
        End Property

        ''' <summary>A new, empty drawing (DrawingN.dwg), made current.</summary>
        Friend Function AddNew() As Document
            _newCount += 1
            Return Add(New Document("Drawing" & _newCount & ".dwg", String.Empty))
        End Function

        ''' <summary>
        ''' The drawing of that name, made current; an open one is activated, else a new one starts
        ''' empty (no DWG is read).
        ''' </summary>
        Public Function Open(ByVal fileName As String, ByVal forReadOnly As Boolean) As Document
            Dim existing As Document = _documents.FirstOrDefault(Function(d) String.Equals(d.Name, fileName, StringComparison.OrdinalIgnoreCase))
            If existing IsNot Nothing Then
                MdiActiveDocument = existing
                Return existing
            End If
            ' forReadOnly is ignored: the new drawing can always be written, whereas AutoCAD opens
            ' the file read-only when it is True.
            Return Add(New Document(fileName, fileName))
        End Function

        Private Function Add(ByVal document As Document) As Document
            _documents.Add(document)
            RaiseEvent DocumentCreated(Me, New DocumentCollectionEventArgs(document))
            MdiActiveDocument = document
            Return document
        End Function

        Friend Sub Remove(ByVal document As Document)
            _documents.Remove(document)
            If _active Is document Then
                _active = Nothing
                If _documents.Count > 0 Then MdiActiveDocument = _documents(_documents.Count - 1)
            End If
        End Sub

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _documents.ToList().GetEnumerator()
        End Function
    End Class

    ''' <summary>Application-wide members that live outside Core.</summary>
    Public NotInheritable Class Application
        Private Shared ReadOnly _comApplication As New Object()
        Private Shared ReadOnly _loadedMenus As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)

        Private Sub New()
        End Sub

        ''' <summary>The COM application object; the stand-in's exposes no members.</summary>
        Public Shared ReadOnly Property AcadApplication As Object
            Get
                Return _comApplication
            End Get
        End Property

        ''' <summary>Lists the menu file in acad.cuix and loads its menu group.</summary>
        Public Shared Sub LoadPartialMenu(ByVal fileName As String)
            Dim path As String = HostEnvironment.NormalizePath(fileName)
            If Not IO.File.Exists(path) Then
                HostEnvironment.Output.WriteLine("Menu file not found: " & fileName)
                Return
            End If
            Dim menuFile As New Customization.CustomizationSection(path)
            Dim main As New Customization.CustomizationSection(HostEnvironment.AcadCuiPath)
            main.AddPartialMenu(path)
            If main.IsModified Then main.Save()
            _loadedMenus(path) = menuFile.MenuGroupName
            HostEnvironment.Output.WriteLine("Menu " & menuFile.MenuGroupName & " loaded from " & path)
        End Sub

        ''' <summary>Takes the menu file out of acad.cuix; False when it was not listed.</summary>
        Public Shared Function UnloadPartialMenu(ByVal fileName As String) As Boolean
            Dim path As String = HostEnvironment.NormalizePath(fileName)
            Dim main As New Customization.CustomizationSection(HostEnvironment.AcadCuiPath)
            Dim groupName As String = Nothing
            _loadedMenus.TryGetValue(path, groupName)
            Dim removed As Boolean = main.RemovePartialMenu(path, groupName)
            If main.IsModified Then main.Save()
            _loadedMenus.Remove(path)
            If removed Then HostEnvironment.Output.WriteLine("Menu " & If(groupName, IO.Path.GetFileNameWithoutExtension(path)) & " unloaded")
            Return removed
        End Function
    End Class

    Namespace Core
        ''' <summary>The running application: documents, system variables, version, main window.</summary>
        Public NotInheritable Class Application
            Private Shared _documentManager As DocumentCollection
            Private Shared ReadOnly _mainWindow As New Windows.Window()
            Private Shared ReadOnly _variables As New Dictionary(Of String, Object)(StringComparer.OrdinalIgnoreCase) From {
                {"FILEDIA", CShort(1)}
            }

            Private Sub New()
            End Sub

            Public Shared ReadOnly Property DocumentManager As DocumentCollection
                Get
                    If _documentManager Is Nothing Then _documentManager = New DocumentCollection()
                    Return _documentManager
                End Get
            End Property

            ''' <summary>The release the stand-in presents itself as (24.1).</summary>
            Public Shared ReadOnly Property Version As Version
                Get
                    Return New Version(24, 1)
                End Get
            End Property

            Public Shared ReadOnly Property MainWindow As Windows.Window
                Get
                    Return _mainWindow
                End Get
            End Property

            ''' <summary>Reads a system variable; an unknown name throws as AutoCAD's does.</summary>
            Public Shared Function GetSystemVariable(ByVal name As String) As Object
                If String.Equals(name, "Acadcuiloadlocation", StringComparison.OrdinalIgnoreCase) Then Return IO.Path.GetDirectoryName(HostEnvironment.AcadCuiPath)
                If String.Equals(name, "TILEMODE", StringComparison.OrdinalIgnoreCase) Then Return CShort(If(ActiveDatabase().TileMode, 1, 0))
                Dim value As Object = Nothing
                ' Only FILEDIA, TILEMODE and Acadcuiloadlocation are known to this stub. Any other
                ' system variable that AutoCAD provides throws here instead of returning its
                ' value.
                If Not _variables.TryGetValue(If(name, String.Empty), value) Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "unknown system variable " & name)
                Return value
            End Function

            Public Shared Sub SetSystemVariable(ByVal name As String, ByVal value As Object)
                If String.Equals(name, "TILEMODE", StringComparison.OrdinalIgnoreCase) Then
                    ActiveDatabase().TileMode = CInt(value) <> 0
                    Return
                End If
                If Not _variables.ContainsKey(If(name, String.Empty)) Then Throw New AcRx.Exception(AcRx.ErrorStatus.InvalidInput, "unknown system variable " & name)
                ' The value is stored as given, with no check of its type or range, whereas
                ' AutoCAD rejects a value that does not fit the variable.
                _variables(name) = value
            End Sub

            Private Shared Function ActiveDatabase() As Database
                If DocumentManager.MdiActiveDocument Is Nothing Then Throw New AcRx.Exception(AcRx.ErrorStatus.NoDocument)
                Return DocumentManager.MdiActiveDocument.Database
            End Function

            ''' <summary>Shows a WPF window beside the application (needs WPF, which Mono lacks).</summary>
            Public Shared Sub ShowModelessWindow(ByVal window As System.Windows.Window)
                window.Show()
            End Sub
        End Class
    End Namespace

End Namespace
