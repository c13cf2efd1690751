' Persists a subclass's public properties as a JSON file and reads them back. Save turns the JSON
' into UTF-8 bytes, DES-encrypts them when a key is set, compresses them and writes the file; Load
' reverses those steps. EnsureDirAndFileName fills in a default directory, file name and key
' before either runs. Load deserializes into a new instance and then copies its properties onto
' the current object.
Imports System.IO
Imports System.Reflection
Imports Newtonsoft.Json

''' <summary>
''' 可序列化的配置抽象基类
''' </summary>
Friend MustInherit Class JsonSettingsBase
	'''<summary>
	'''配置保存目录
	'''</summary>
	Private _confFileDirectory As String

	''' <summary>
	''' 忽略属性的标记类型
	''' </summary>
	Public Shared ReadOnly IgnoreAttributeType As Type = GetType(JsonIgnoreAttribute)

	''' <summary>
	''' 配置文件名格式：程序集名称.Config
	''' </summary>
	Private _confFileName		As String

	''' <summary>
	''' 加密主键
	''' </summary>
	Private _encryptKey As String

	Public Sub SetFileName(value As String)
		Me._confFileName = value
	End Sub

	Public Function GetFileName() As String
		Return Me._confFileName
	End Function

	Public Sub SetDirectory(value As String)
		Me._confFileDirectory = value
	End Sub

	Public Function GetDirectory() As String
		Return Me._confFileDirectory
	End Function

	Public Sub SetEncryptionKey(value As String)
		Me._encryptKey = value
	End Sub

	Public Function GetEncryptionKey() As String
		Return Me._encryptKey
	End Function

	Public Function GetFullPath() As String
		Return Path.Combine(GetDirectory(),GetFileName())
	End Function

	''' <summary>
	''' 读取
	''' </summary>
	Public Function Load() As Boolean
		EnsureDirAndFileName()
		' A missing file returns False and leaves every property unchanged.
		If Not File.Exists(GetFullPath()) Then Return False
		Dim s As Byte() = File.ReadAllBytes(GetFullPath())
		Try
			' If decompression throws, the bytes read from the file are used as they are.
			s = HexConverter.DecompressBytes(s)
		Catch
		End Try
		' The key serves as both the DES key and the IV, and it must match the key Save used.
		If ValueChecks.IsNotEmpty(CObj(GetEncryptionKey())) Then s = Encryptor.DESDecrypt(s, GetEncryptionKey(), GetEncryptionKey())
		' The JSON is read into a new instance of the runtime subclass, because an object cannot
		' replace itself; CopyProperties then copies that instance's values onto Me.
		Dim obj As Object = JsonConvert.DeserializeObject(System.Text.Encoding.UTF8.GetString(s), Me.GetType)
		CopyProperties(obj,Me)
		Return True
	End Function

	''' <summary>
	''' 写入
	''' </summary>
	Public Sub Save()
		EnsureDirAndFileName()
		' Properties marked JsonIgnore are not written, matching what CopyProperties skips on
		' load.
		Dim json As String = JsonConvert.SerializeObject(Me,Formatting.Indented)
		Dim s As Byte()= System.Text.Encoding.UTF8.GetBytes(json)
		If ValueChecks.IsNotEmpty(CObj(GetEncryptionKey())) Then s = Encryptor.DESEncrypt(s, GetEncryptionKey(), GetEncryptionKey())
		' Compression happens after encryption, which is why Load decompresses before it decrypts.
		s = HexConverter.CompressBytes(s)
		File.WriteAllBytes(GetFullPath(), s)
	End Sub

	Private Sub EnsureDirAndFileName()
		' The default directory is "Config" under the application startup path.
		If ValueChecks.IsEmpty(GetDirectory()) Then SetDirectory(Path.Combine(System.Windows.Forms.Application.StartupPath,"Config"))
		FileUtilities.EnsureDirectoryExists(GetDirectory(), True)
		If ValueChecks.IsEmpty(GetFileName()) Then SetFileName(Assembly.GetEntryAssembly().GetName().Name & ".Config")
		' Only a Nothing key is replaced by the built-in default, and any other value that was set
		' is kept.
		If GetEncryptionKey() Is Nothing Then SetEncryptionKey("123456")
	End Sub

	''' <summary>
	''' 复制对象属性值
	''' 原对象和目标对象属性名称相同可直接设置赋值
	''' 原对象属性为目标对象的引用属性，则会将其成员也复制给目标对象的引用属性
	''' </summary>
	''' <param name="source"> 原对象 </param>
	''' <param name="target"> 目标对象 </param>
	Private Sub CopyProperties(source As Object,target As Object)
		If source Is Nothing OrElse target Is Nothing Then Return
		Dim sourceType As Type = source.GetType
		Dim targetType As Type = target.GetType()

		'两类型不相同不允许复制
		If sourceType.FullName <> targetType.FullName Then Throw New InvalidCastException("Invalid Cast From Type "& sourceType.FullName &" To "& targetType.FullName)

		Dim targetValue		As		Object
		Dim sourceProperties	As	PropertyInfo() = sourceType.GetProperties(BindingFlags.Instance Or BindingFlags.[Public])
		Dim targetProperties	As	PropertyInfo() = targetType.GetProperties(BindingFlags.Instance Or BindingFlags.[Public])
		If sourceProperties.Length = 0 OrElse targetProperties.Length = 0 Then Return
		For Each p In sourceProperties
			' Properties that are read-only or write-only are skipped.
			If p.CanWrite AndAlso p.CanRead Then
				'忽略标记不序列化的属性
				If p.GetCustomAttributes(False).Any(Function(ignoreAttr) ignoreAttr.GetType() = IgnoreAttributeType) Then
					Continue For
				End If

				Dim v As Object = p.GetValue(source, Nothing)
				Dim targetProperty As PropertyInfo
				'引用类型（非string）的属性：目标对象的该属性为空时先创建实例
				If p.PropertyType.IsClass AndAlso p.PropertyType <> GetType(String) Then
					' First throws if no property has the same name, which cannot happen here
					' because the two types have the same FullName.
					targetProperty = targetProperties.First(Function(x) x.Name = p.Name)
					targetValue = targetProperty.GetValue(target,Nothing)
					If targetValue Is Nothing
						targetValue = Activator .CreateInstance(p.PropertyType)
						targetProperty.SetValue(target, targetValue ,Nothing)
					End If
				End If
				' The source value is assigned in every case, so the target ends up holding the
				' source's reference and the copy is shallow.
				p.SetValue(target, v, Nothing)
			End If
		Next
	End Sub
End Class
