' Stand-in for AutoCAD's Autodesk.AutoCAD.EditorInput namespace: the command line of a drawing.
' Prompts read their answers from the host's typed input (a point as x,y or x,y,z); messages are
' printed.
Imports System.Collections
Imports System.Globalization
Imports Autodesk.AutoCAD.ApplicationServices
Imports Autodesk.AutoCAD.DatabaseServices
Imports Autodesk.AutoCAD.Geometry

Namespace Autodesk.AutoCAD.EditorInput

    ''' <summary>
    ''' The numbers here differ from AutoCAD's, where OK is 5100, None 5000, Error -5001 and Cancel
    ''' -5002. AutoCAD also has a Keyword status that this stub lacks, so statuses should be
    ''' compared by name, not by stored number.
    ''' </summary>
    Public Enum PromptStatus
        None = 0
        OK = 1
        [Error] = 2
        Cancel = 3
    End Enum

    Public MustInherit Class PromptOptions
        Private _message As String

        Protected Sub New(ByVal message As String)
            _message = message
        End Sub

        Public Property Message As String
            Get
                Return _message
            End Get
            Set(ByVal value As String)
                _message = value
            End Set
        End Property
    End Class

    Public NotInheritable Class PromptPointOptions
        Inherits PromptOptions

        Private _allowNone As Boolean

        Public Sub New(ByVal message As String)
            MyBase.New(message)
        End Sub

        ''' <summary>Whether an empty answer is accepted (as PromptStatus.None).</summary>
        Public Property AllowNone As Boolean
            Get
                Return _allowNone
            End Get
            Set(ByVal value As Boolean)
                _allowNone = value
            End Set
        End Property
    End Class

    Public NotInheritable Class PromptCornerOptions
        Inherits PromptOptions

        ''' <summary>
        ''' In this stub basePoint is ignored and not stored, so GetCorner reads a plain point.
        ''' AutoCAD keeps it as the options' BasePoint and draws the corner rectangle from it.
        ''' </summary>
        Public Sub New(ByVal message As String, ByVal basePoint As Point3d)
            MyBase.New(message)
        End Sub
    End Class

    Public Class PromptResult
        Private ReadOnly _status As PromptStatus

        Friend Sub New(ByVal status As PromptStatus)
            _status = status
        End Sub

        Public ReadOnly Property Status As PromptStatus
            Get
                Return _status
            End Get
        End Property
    End Class

    Public NotInheritable Class PromptPointResult
        Inherits PromptResult

        Private ReadOnly _value As Point3d

        Friend Sub New(ByVal status As PromptStatus, ByVal value As Point3d)
            MyBase.New(status)
            _value = value
        End Sub

        Public ReadOnly Property Value As Point3d
            Get
                Return _value
            End Get
        End Property
    End Class

    Public NotInheritable Class PromptEntityResult
        Inherits PromptResult

        Private ReadOnly _objectId As ObjectId
        Private ReadOnly _pickedPoint As Point3d

        Friend Sub New(ByVal status As PromptStatus, ByVal objectId As ObjectId, ByVal pickedPoint As Point3d)
            MyBase.New(status)
            _objectId = objectId
            _pickedPoint = pickedPoint
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return _objectId
            End Get
        End Property

        Public ReadOnly Property PickedPoint As Point3d
            Get
                Return _pickedPoint
            End Get
        End Property
    End Class

    Public NotInheritable Class SelectedObject
        Private ReadOnly _objectId As ObjectId

        Friend Sub New(ByVal objectId As ObjectId)
            _objectId = objectId
        End Sub

        Public ReadOnly Property ObjectId As ObjectId
            Get
                Return _objectId
            End Get
        End Property
    End Class

    Public NotInheritable Class SelectionSet
        Implements IEnumerable

        Private ReadOnly _items As New List(Of SelectedObject)

        Public Function GetEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
            Return _items.GetEnumerator()
        End Function
    End Class

    Public NotInheritable Class PromptSelectionResult
        Inherits PromptResult

        Private ReadOnly _value As SelectionSet

        Friend Sub New(ByVal status As PromptStatus, ByVal value As SelectionSet)
            MyBase.New(status)
            _value = value
        End Sub

        Public ReadOnly Property Value As SelectionSet
            Get
                Return _value
            End Get
        End Property
    End Class

    Public NotInheritable Class Editor
        Private ReadOnly _document As Document
        Private _ucs As Matrix3d = Matrix3d.Identity
        Private _view As New ViewTableRecord()

        Friend Sub New(ByVal document As Document)
            _document = document
        End Sub

        Public Sub WriteMessage(ByVal message As String, ByVal ParamArray parameter As Object())
            If parameter IsNot Nothing AndAlso parameter.Length > 0 Then message = String.Format(message, parameter)
            HostEnvironment.Output.Write(message)
            HostEnvironment.Output.Flush()
        End Sub

        ''' <summary>Reads "x,y" or "x,y,z"; asks again on anything else. Empty gives None, end of input Cancel.</summary>
        Private Function ReadPoint(ByVal message As String, ByRef point As Point3d) As PromptStatus
            Do
                Dim line As String = HostEnvironment.Prompt(If(message, String.Empty) & " ")
                If line Is Nothing Then Return PromptStatus.Cancel
                line = line.Trim()
                If line.Length = 0 Then Return PromptStatus.None
                Dim parts As String() = line.Split(","c)
                Dim values As New List(Of Double)
                For Each part As String In parts
                    Dim d As Double
                    If Not Double.TryParse(part.Trim(), NumberStyles.Float, CultureInfo.InvariantCulture, d) Then Exit For
                    values.Add(d)
                Next
                If (parts.Length = 2 OrElse parts.Length = 3) AndAlso values.Count = parts.Length Then
                    point = New Point3d(values(0), values(1), If(values.Count = 3, values(2), 0))
                    Return PromptStatus.OK
                End If
                HostEnvironment.Output.WriteLine("Type a point as x,y or x,y,z.")
            Loop
        End Function

        Public Function GetPoint(ByVal options As PromptPointOptions) As PromptPointResult
            Do
                Dim p As Point3d
                Dim status As PromptStatus = ReadPoint(options.Message, p)
                If status = PromptStatus.None AndAlso Not options.AllowNone Then Continue Do
                Return New PromptPointResult(status, p)
            Loop
        End Function

        Public Function GetCorner(ByVal options As PromptCornerOptions) As PromptPointResult
            Dim p As Point3d
            Dim status As PromptStatus = ReadPoint(options.Message, p)
            Return New PromptPointResult(status, p)
        End Function

        ''' <summary>
        ''' Reads a point and picks the entity drawn last whose extents hold it (current space,
        ''' visible, layer on and thawed); a miss asks again.
        ''' </summary>
        Public Function GetEntity(ByVal message As String) As PromptEntityResult
            Do
                Dim p As Point3d
                Dim status As PromptStatus = ReadPoint(message, p)
                If status <> PromptStatus.OK Then Return New PromptEntityResult(status, ObjectId.Null, p)
                Dim hit As ObjectId = FindEntityAt(p)
                If Not hit.IsNull Then Return New PromptEntityResult(PromptStatus.OK, hit, p)
                HostEnvironment.Output.WriteLine("No object at that point.")
            Loop
        End Function

        Private Function FindEntityAt(ByVal p As Point3d) As ObjectId
            Dim db As Database = _document.Database
            Dim space As BlockTableRecord = DirectCast(db.Lookup(db.CurrentSpaceId), BlockTableRecord)
            Dim layers As LayerTable = DirectCast(db.Lookup(db.LayerTableId), LayerTable)
            Dim ids As List(Of ObjectId) = space.EntityIds()
            ids.Reverse()
            For Each id As ObjectId In ids
                Dim ent As Entity = TryCast(db.Lookup(id), Entity)
                If ent Is Nothing OrElse Not ent.Visible Then Continue For
                Dim layer As LayerTableRecord = If(ent.LayerId.IsNull, Nothing, TryCast(db.Lookup(ent.LayerId), LayerTableRecord))
                If layer IsNot Nothing AndAlso (layer.IsOff OrElse layer.IsFrozen) Then Continue For
                Dim box As Extents3d
                Try
                    box = ent.GeometricExtents
                Catch ex As Runtime.Exception
                    Continue For
                End Try
                Const tolerance As Double = 0.000001
                ' In this stub a hit is any point inside the entity's 2D bounding box, within a
                ' fixed tolerance, so a point far from a large entity's actual geometry still
                ' selects it. AutoCAD picks by the screen pick box around the geometry itself.
                If p.X >= box.MinPoint.X - tolerance AndAlso p.X <= box.MaxPoint.X + tolerance AndAlso
                   p.Y >= box.MinPoint.Y - tolerance AndAlso p.Y <= box.MaxPoint.Y + tolerance Then Return id
            Next
            Return ObjectId.Null
        End Function

        ''' <summary>The objects selected before the command started: the console host has no such selection, so Error.</summary>
        Public Function SelectImplied() As PromptSelectionResult
            Return New PromptSelectionResult(PromptStatus.Error, Nothing)
        End Function

        ''' <summary>
        ''' Empty in this stub; in AutoCAD it repaints the drawing window.
        ''' </summary>
        Public Sub UpdateScreen()
        End Sub

        ''' <summary>
        ''' Empty in this stub; in AutoCAD it regenerates the drawing's display from its database.
        ''' </summary>
        Public Sub Regen()
        End Sub

        Public Sub SwitchToPaperSpace()
            _document.Database.TileMode = False
        End Sub

        ''' <summary>Temporary graphics: nothing stays in the drawing, and the console shows none.</summary>
        Public Sub DrawVector(ByVal from As Point3d, ByVal [to] As Point3d, ByVal color As Integer, ByVal drawHighlighted As Boolean)
        End Sub

        Public Property CurrentUserCoordinateSystem As Matrix3d
            Get
                Return _ucs
            End Get
            Set(ByVal value As Matrix3d)
                _ucs = value
            End Set
        End Property

        Public Function GetCurrentView() As ViewTableRecord
            Return _view.Copy()
        End Function

        Public Sub SetCurrentView(ByVal value As ViewTableRecord)
            _view = value.Copy()
        End Sub
    End Class

End Namespace
