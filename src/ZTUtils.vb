' Provides a shared data folder under CommonApplicationData and string settings in the 64-bit view
' of HKCU under Software\company\product. Both registry helpers open the key with CreateSubKey, so
' even a read creates the key when it is absent.
Imports System.IO
Imports System.Security.Cryptography
Imports CALVOVEL.Common.Contracts
Imports CALVOVEL.CAD.Extension
Imports Autodesk.AutoCAD.Customization
Imports Microsoft.Win32
Imports Panuon.UI.Silver

Public Module ZTUtils

    Friend Function GetSharedDataPath() As String
        '资源包数据目录
        Dim folder As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), ProductInfo.CompanyName, ProductInfo.ProductName)
        ' The directory check runs on every call, before the path is returned.
        FileUtilities.EnsureDirectoryExists(folder, True)
        Return folder
    End Function

    Friend Sub SetRegistryValue(ByVal valueName As String, ByVal value As String)
        Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64), mKey As RegistryKey = baseKey.CreateSubKey($"Software\{ProductInfo.CompanyName}\{ProductInfo.ProductName}", RegistryKeyPermissionCheck.ReadWriteSubTree)
            If mKey IsNot Nothing Then
                mKey.SetValue(valueName, value, RegistryValueKind.String)
            Else
                ' Raised when the key can be neither opened nor created.
                Throw New FileMissingException("不能创建注册表！")
            End If
        End Using
    End Sub

    Friend Function GetRegistryValue(ByVal valueName As String) As String
        Using baseKey As RegistryKey = RegistryKey.OpenBaseKey(RegistryHive.CurrentUser, RegistryView.Registry64), mKey As RegistryKey = baseKey.CreateSubKey($"Software\{ProductInfo.CompanyName}\{ProductInfo.ProductName}", RegistryKeyPermissionCheck.ReadWriteSubTree)
            If mKey IsNot Nothing Then
                Dim value As Object = mKey.GetValue(valueName, Nothing)
                ' A missing value and a stored empty string both return String.Empty; a non-string
                ' value such as DWORD 5 comes back as "5" through ToString.
                If value Is Nothing Then Return String.Empty
                Return value.ToString
            Else
                Throw New FileMissingException("不能创建注册表！")
            End If
        End Using
    End Function


End Module
