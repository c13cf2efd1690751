' Holds a font setup made of a file name, a big font and a Windows font, and ResolveFontFlags
' checks each one against a TemplateCollection and two named FontFamilyList instances. The result
' is a DisplayParts value with one flag for each name that was not found, so zero means all three
' resolved.
Partial Friend NotInheritable Class FontSettings2
	Private _bigFont As String
	'''<summary>
	'''文件名称
	'''</summary>
	Private _FileName As String
	'''<summary>
	'''Windows字体
	'''</summary>
	Private _WindowsFont As String

	''' <summary>
	''' These are the list names that ResolveFontFlags passes to FontFamilyList.GetOrCreate,
	''' resolved once when the class is first used.
	''' </summary>
	Public Shared ReadOnly ShapeFontName As String = StringTable.GetString(1600720097)
	Public Shared ReadOnly BigFontName As String = StringTable.GetString(1600720109)

	Public Function GetBigFont() As String
		Return Me._bigFont
	End Function

	Public Sub SetBigFont(value As String)
		Me._bigFont = value
	End Sub

	Public Property FileName As String
		Get
			Return Me._FileName
		End Get
		Set(value As String)
			Me._FileName = value
		End Set
	End Property
	Public Property WindowsFont As String
		Get
			Return Me._WindowsFont
		End Get
		Set(value As String)
			' Every leading "@" is removed, so "@Name" is stored as "Name"; a Nothing value throws
			' here.
			Me._WindowsFont = value.TrimStart("@"c)
		End Set
	End Property

	Friend Function ResolveFontFlags() As DisplayParts
		Dim result As DisplayParts
		Dim templates As TemplateCollection = New TemplateCollection()
		Dim shapeFonts As FontFamilyList = FontFamilyList.GetOrCreate(ShapeFontName)
		Dim bigFonts As FontFamilyList = FontFamilyList.GetOrCreate(BigFontName)
		' Only enabled items can match the big font, and it is compared as upper case against
		' item.Name exactly as stored.
		If templates.FirstOrDefault(Function(item As ItemDescriptor) item.IsEnabled() AndAlso item.Name = GetBigFont().ToUpper()) Is Nothing Then
			result = result Or DisplayParts.MissingFont
		End If
		' The file name is matched only against items that are not enabled, which is the opposite
		' filter from the big font check.
		If templates.FirstOrDefault(Function(item As ItemDescriptor) Not item.IsEnabled() AndAlso item.Name = FileName.ToUpper()) Is Nothing Then
			result = result Or DisplayParts.MissingFile
		End If
		' The Windows font is missing only when neither list has it; both sides are upper-cased,
		' so the match ignores case.
		If shapeFonts.FirstOrDefault(Function(font As ControlSpec) font.Name.ToUpper() = WindowsFont.ToUpper()) Is Nothing AndAlso bigFonts.FirstOrDefault(Function(font As ControlSpec) font.Name.ToUpper() = WindowsFont.ToUpper()) Is Nothing Then
			result = result Or DisplayParts.MissingWindowsFont
		End If
		Return result
	End Function
End Class
