' Ties a property-node document to a file on disk. The path is stored first, then ReadFile opens
' it read-only, with ReadWrite sharing so other writers do not block it, and passes the stream to
' ConfigExtensions.LoadDocument. SaveToFile writes the document back through
' ConfigExtensions.SaveDocument.
Imports System.IO

Friend MustInherit Class DocumentFile
	Inherits PropertyNode

	''' <summary>A document built in code, read from no file.</summary>
	Protected Sub New()
	End Sub

	''' <summary>
	''' The file is read inside the constructor, so an empty or missing path makes construction fail
	''' with the exceptions ReadFile raises.
	''' </summary>
	Protected Sub New(filePath As String)
		SetFilePath(filePath)
		ReadFile()
	End Sub

	Public Property Header As PrinterDescriptor
		Get
			Return m_header
		End Get
		Friend Set(value As PrinterDescriptor)
			m_header = value
		End Set
	End Property

	Private m_header As PrinterDescriptor

	Public Function GetFileName() As String
		Return m_fileName
	End Function

	Public Sub SetFileName(fileName As String)
		m_fileName = fileName
	End Sub

	Private m_fileName As String

	Public Function GetFilePath() As String
		Return m_filePath
	End Function

	Public Sub SetFilePath(filePath As String)
		m_filePath = filePath
	End Sub

	Private m_filePath As String

	Public Sub LoadFromFile(fileName As String)
		SetFilePath(fileName)
		ReadFile()
	End Sub

	Private Sub ReadFile()
		If String.IsNullOrEmpty(GetFilePath()) = True Then Throw New ArgumentNullException("Header.fn is null or Empty")
		If File.Exists(GetFilePath()) = False Then Throw New FileNotFoundException("Header.fn file is not exist", GetFilePath())

		' Any failure while opening or parsing is rethrown as FileNotFoundException, carrying only
		' the original message text.
		Try
			' The file name is set before the stream opens, so it is updated even when loading
			' then fails.
			SetFileName(Path.GetFileName(GetFilePath()))

			Using stream As FileStream = New FileStream(GetFilePath(), FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
				ConfigExtensions.LoadDocument(Me, stream)
				stream.Close()
			End Using
		Catch ex As Exception
			Throw New FileNotFoundException("read stream has error:" & ex.Message)
		End Try
	End Sub

	Public Sub SaveToFile(filePath As String, flag As Boolean)
		' An empty argument keeps the stored path, and FileMode.Create then overwrites any
		' existing file.
		If String.IsNullOrEmpty(filePath) = False Then SetFilePath(filePath)
		If String.IsNullOrEmpty(GetFilePath()) = True Then Throw New ArgumentNullException("Header.fn is null or Empty")

		Using stream As FileStream = New FileStream(GetFilePath(), FileMode.Create, FileAccess.Write, FileShare.ReadWrite)
			ConfigExtensions.SaveDocument(Me, stream, flag)
			stream.Close()
		End Using
	End Sub

	Public Overrides Function ToString() As String
		Return Path.GetFileName(GetFileName())
	End Function
End Class
