''' <summary>
''' Gathers template descriptors from folders configured in the host application and from the active
''' document's folder into an in-memory list, then exposes that list through ICollection.
''' Construction runs LoadTemplates, which clears the list and passes each folder in turn to
''' AddTemplatesFrom, which classifies each file via IsProjectTemplate. Because a name already
''' present is skipped, the first folder to supply a name wins. The collection members forward
''' directly to the list.
''' </summary>
Friend NotInheritable Class TemplateCollection
  Implements ICollection(Of ItemDescriptor)

  Public Sub New()
    LoadTemplates()
  End Sub

  Private Sub LoadTemplates()
    _items.Clear()
    ' Walks a chain of late-bound property gets on the host application's COM object, the last one
    ' taking a single string argument; the result must be enumerable and yield one folder path
    ' string per item.
    Dim folders As Object = CallByName(CallByName(CallByName(CallByName(Autodesk.AutoCAD.ApplicationServices.Application.AcadApplication, StringTable.GetString(1600720768), CallType.Get), StringTable.GetString(1600720786), CallType.Get), StringTable.GetString(1600720798), CallType.Get), StringTable.GetString(1600720816), CallType.Get, StringTable.GetString(1600720828))
    For Each folder As Object In CType(folders, IEnumerable)
      AddTemplatesFrom(CStr(folder))
    Next
    ' Any failure to reach the active document or its directory is swallowed, leaving only
    ' templates found in the configured folders.
    Try
      Using access As DocumentAccess = DocumentAccess.FromActiveDocument()
        AddTemplatesFrom(access.GetDirectoryPath())
      End Using
    Catch
    End Try
  End Sub

  Private Sub AddTemplatesFrom(ByVal folder As String)
    ' Missing or invalid folder paths are skipped rather than raising.
    If Not IO.Directory.Exists(folder) Then Return
    Dim mdtFiles As String() = IO.Directory.GetFiles(folder, StringTable.GetString(1600719940), IO.SearchOption.TopDirectoryOnly)
    For Each str As String In mdtFiles
      ' Names are upper-cased before being compared with existing items' Name, and a file is added
      ' only when no existing item's Name equals that upper-cased name.
      Dim fileNameNoExt As String = IO.Path.GetFileNameWithoutExtension(str).ToUpper()
      If _items.FirstOrDefault(Function(t) t.Name = fileNameNoExt) Is Nothing Then
        _items.Add(New ItemDescriptor(fileNameNoExt, folder, IsProjectTemplate(str)))
      End If
    Next
  End Sub

  Private Function IsProjectTemplate(ByVal path As String) As Boolean
    ' Only the first line is read, lower-cased and searched for a string-table marker; an empty
    ' file gives False. An open failure propagates unless it happens while scanning the active
    ' document's folder, where the Try in LoadTemplates absorbs it.
    Using fileStream = New IO.FileStream(path, IO.FileMode.Open, IO.FileAccess.Read)
      Using reader As New IO.StreamReader(fileStream)
        Dim header = reader.ReadLine()
        If header IsNot Nothing AndAlso header.ToLower().Contains(StringTable.GetString(1600719952)) Then
          Return True
        End If
      End Using
    End Using
    Return False
  End Function

  Friend Sub Add(item As ItemDescriptor) Implements ICollection(Of ItemDescriptor).Add
    _items.Add(item)
  End Sub

  Friend Sub Clear() Implements ICollection(Of ItemDescriptor).Clear
    _items.Clear()
  End Sub

  Public Function Contains(item As ItemDescriptor) As Boolean Implements ICollection(Of ItemDescriptor).Contains
    Return _items.Contains(item)
  End Function

  Public Sub CopyTo(array() As ItemDescriptor, arrayIndex As Integer) Implements ICollection(Of ItemDescriptor).CopyTo
    _items.CopyTo(array, arrayIndex)
  End Sub

  Public ReadOnly Property Count As Integer Implements ICollection(Of ItemDescriptor).Count
    Get
      Return _items.Count
    End Get
  End Property

  Private ReadOnly Property IsReadOnly As Boolean Implements ICollection(Of ItemDescriptor).IsReadOnly
    Get
      Return False
    End Get
  End Property

  Friend Function Remove(item As ItemDescriptor) As Boolean Implements ICollection(Of ItemDescriptor).Remove
    Return _items.Remove(item)
  End Function

  Public Function GetEnumerator() As IEnumerator(Of ItemDescriptor) Implements IEnumerable(Of ItemDescriptor).GetEnumerator
    Return _items.GetEnumerator()
  End Function

  Private Function GetNonGenericEnumerator() As IEnumerator Implements IEnumerable.GetEnumerator
    Return _items.GetEnumerator()
  End Function

  ''' <summary>
  ''' Backing list shared by the loader and every ICollection member; its order follows the order in
  ''' which folders were scanned.
  ''' </summary>
  Private _items As New List(Of ItemDescriptor)
End Class
