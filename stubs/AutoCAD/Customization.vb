' Stand-in for AutoCAD's Autodesk.AutoCAD.Customization namespace. A customization file here is
' plain text, one entry a line, fields split by tabs:
'   MENUGROUP name | PARTIAL path | MACROGROUP name | MACRO group name command tag |
'   POPMENU name tag alias,alias | ITEM popmenu macro name
Imports System.Collections
Imports System.IO
Imports System.Collections.Specialized

Namespace Autodesk.AutoCAD.Customization

    ''' <summary>The partial menu files a main customization file lists.</summary>
    Public NotInheritable Class PartialCuiFileCollection
        Implements IEnumerable(Of String)

        Friend ReadOnly Items As New List(Of String)

        Public Function Contains(ByVal fileName As String) As Boolean
            Dim wanted As String = HostEnvironment.NormalizePath(fileName)
            Return Items.Any(Function(f) String.Equals(f, wanted, StringComparison.OrdinalIgnoreCase))
        End Function

        Public Function GetEnumerator() As IEnumerator(Of String) Implements IEnumerable(Of String).GetEnumerator
            Return Items.GetEnumerator()
        End Function

        Private Function GetEnumeratorCore() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class MenuGroup
        Private ReadOnly _section As CustomizationSection
        Friend Name As String = String.Empty
        Friend ReadOnly MacroGroups As New List(Of MacroGroup)
        Friend ReadOnly PopMenus As New List(Of PopMenu)

        Friend Sub New(ByVal section As CustomizationSection)
            _section = section
        End Sub

        Friend Sub Changed()
            _section.MarkModified()
        End Sub
    End Class

    Public NotInheritable Class MacroGroup
        Friend ReadOnly Name As String
        Friend ReadOnly Macros As New List(Of MenuMacro)

        Public Sub New(ByVal name As String, ByVal parentGroup As MenuGroup)
            Me.Name = name
            parentGroup.MacroGroups.Add(Me)
            parentGroup.Changed()
        End Sub
    End Class

    Public NotInheritable Class MenuMacro
        Friend ReadOnly Name As String
        Friend ReadOnly Command As String
        Friend ReadOnly Tag As String

        Public Sub New(ByVal parentGroup As MacroGroup, ByVal name As String, ByVal command As String, ByVal tag As String)
            Me.Name = name
            Me.Command = command
            Me.Tag = tag
            parentGroup.Macros.Add(Me)
        End Sub
    End Class

    Public NotInheritable Class PopMenu
        Friend ReadOnly Name As String
        Friend ReadOnly Tag As String
        Friend ReadOnly Aliases As New List(Of String)
        Friend ReadOnly Items As New List(Of PopMenuItem)

        Public Sub New(ByVal name As String, ByVal aliasList As StringCollection, ByVal tag As String, ByVal parentGroup As MenuGroup)
            Me.Name = name
            Me.Tag = tag
            If aliasList IsNot Nothing Then Aliases.AddRange(aliasList.Cast(Of String)())
            parentGroup.PopMenus.Add(Me)
            parentGroup.Changed()
        End Sub
    End Class

    Public NotInheritable Class PopMenuItem
        Friend ReadOnly MacroName As String
        Friend ReadOnly Name As String

        ''' <summary>Index -1 appends the item.</summary>
        Public Sub New(ByVal menuMacro As MenuMacro, ByVal name As String, ByVal parentMenu As PopMenu, ByVal index As Integer)
            MacroName = If(menuMacro Is Nothing, String.Empty, menuMacro.Name)
            Me.Name = name
            If index < 0 OrElse index > parentMenu.Items.Count Then parentMenu.Items.Add(Me) Else parentMenu.Items.Insert(index, Me)
        End Sub
    End Class

    ''' <summary>One customization file: its menu group and (for a main file) its partial files.</summary>
    Public NotInheritable Class CustomizationSection
        Private ReadOnly _menuGroup As MenuGroup
        Private ReadOnly _partials As New PartialCuiFileCollection()
        Private _fileName As String = String.Empty
        Private _modified As Boolean

        Public Sub New()
            _menuGroup = New MenuGroup(Me)
        End Sub

        ''' <summary>Reads a file in the stand-in's format; a missing file throws.</summary>
        Public Sub New(ByVal fileName As String)
            Me.New()
            _fileName = HostEnvironment.NormalizePath(fileName)
            Dim macros As New Dictionary(Of String, MenuMacro)
            Dim menus As New Dictionary(Of String, PopMenu)
            ' Lines are handled in file order, so a MACRO line needs its MACROGROUP line above it
            ' (First throws otherwise), and an ITEM line needs its POPMENU line above it (the
            ' dictionary lookup throws otherwise). An ITEM line that names no known macro gets an
            ' empty macro name. AutoCAD's own constructor instead opens a .cuix file as a zipped
            ' package of XML.
            For Each line As String In File.ReadAllLines(_fileName)
                Dim f As String() = line.Split(ControlChars.Tab)
                Select Case f(0)
                    Case "MENUGROUP"
                        _menuGroup.Name = f(1)
                    Case "PARTIAL"
                        _partials.Items.Add(f(1))
                    Case "MACROGROUP"
                        Dim group As New MacroGroup(f(1), _menuGroup)
                    Case "MACRO"
                        Dim group As MacroGroup = _menuGroup.MacroGroups.First(Function(g) g.Name = f(1))
                        macros(f(2)) = New MenuMacro(group, f(2), f(3), f(4))
                    Case "POPMENU"
                        Dim aliases As New StringCollection()
                        aliases.AddRange(f(3).Split(New Char() {","c}, StringSplitOptions.RemoveEmptyEntries))
                        menus(f(1)) = New PopMenu(f(1), aliases, f(2), _menuGroup)
                    Case "ITEM"
                        Dim macro As MenuMacro = Nothing
                        macros.TryGetValue(f(2), macro)
                        Dim item As New PopMenuItem(macro, f(3), menus(f(1)), -1)
                End Select
            Next
            _modified = False
        End Sub

        Public ReadOnly Property MenuGroup As MenuGroup
            Get
                Return _menuGroup
            End Get
        End Property

        Public Property MenuGroupName As String
            Get
                Return _menuGroup.Name
            End Get
            Set(ByVal value As String)
                _menuGroup.Name = value
                _modified = True
            End Set
        End Property

        Public ReadOnly Property PartialCuiFiles As PartialCuiFileCollection
            Get
                Return _partials
            End Get
        End Property

        Public ReadOnly Property IsModified As Boolean
            Get
                Return _modified
            End Get
        End Property

        Friend Sub MarkModified()
            _modified = True
        End Sub

        Friend Sub AddPartialMenu(ByVal fileName As String)
            If _partials.Contains(fileName) Then Return
            _partials.Items.Add(HostEnvironment.NormalizePath(fileName))
            _modified = True
        End Sub

        ''' <summary>Drops a partial file from the list; False when it was not listed.</summary>
        Public Function RemovePartialMenu(ByVal fileName As String, ByVal menuGroupName As String) As Boolean
            Dim wanted As String = HostEnvironment.NormalizePath(fileName)
            Dim removed As Integer = _partials.Items.RemoveAll(Function(f) String.Equals(f, wanted, StringComparison.OrdinalIgnoreCase))
            If removed > 0 Then _modified = True
            Return removed > 0
        End Function

        Public Function SaveAs(ByVal fileName As String) As Boolean
            _fileName = HostEnvironment.NormalizePath(fileName)
            Return Save()
        End Function

        Public Function Save() As Boolean
            ' The lines are written in the order MENUGROUP, PARTIAL, each MACROGROUP with its
            ' MACRO lines, then each POPMENU with its ITEM lines, which is the order the reading
            ' constructor needs. The file is plain text even when its name ends in .cuix, whereas
            ' AutoCAD saves a .cuix file as a zipped XML package.
            Dim lines As New List(Of String) From {"MENUGROUP" & vbTab & _menuGroup.Name}
            For Each p As String In _partials.Items
                lines.Add("PARTIAL" & vbTab & p)
            Next
            For Each group As MacroGroup In _menuGroup.MacroGroups
                lines.Add("MACROGROUP" & vbTab & group.Name)
                For Each m As MenuMacro In group.Macros
                    lines.Add(String.Join(vbTab, "MACRO", group.Name, m.Name, m.Command, m.Tag))
                Next
            Next
            For Each menu As PopMenu In _menuGroup.PopMenus
                lines.Add(String.Join(vbTab, "POPMENU", menu.Name, menu.Tag, String.Join(",", menu.Aliases)))
                For Each item As PopMenuItem In menu.Items
                    lines.Add(String.Join(vbTab, "ITEM", menu.Name, item.MacroName, item.Name))
                Next
            Next
            File.WriteAllLines(_fileName, lines)
            _modified = False
            Return True
        End Function
    End Class

End Namespace
