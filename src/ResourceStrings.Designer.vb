Imports System.Drawing

<Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0")> _
Friend NotInheritable Class ResourceStrings

    Private Shared _resourceManager As Global.System.Resources.ResourceManager

    Private Shared _resourceCulture As Global.System.Globalization.CultureInfo

    Friend Shared Function ResourceManager() As Global.System.Resources.ResourceManager
        If Object.ReferenceEquals(_resourceManager, Nothing) Then
            Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager(StringTable.GetString(1600735092), GetType(ResourceStrings).Assembly)
            _resourceManager = temp
        End If
        Return _resourceManager
    End Function

    Friend Shared Function GetCulture() As Global.System.Globalization.CultureInfo
        Return _resourceCulture
    End Function


    Friend Shared Sub SetCulture(ByVal value As Global.System.Globalization.CultureInfo)
        _resourceCulture = value
    End Sub

    ''' <summary>
    '''   查找 System.Drawing.Bitmap 类型的本地化资源。
    ''' </summary>
    Friend Shared Function GetBitmap() As Bitmap
        Return CType(ResourceManager().GetObject(StringTable.GetString(1600735103), _resourceCulture), Bitmap)
    End Function


    Friend Shared Function GetIcon() As Icon
        Return CType(ResourceManager().GetObject(StringTable.GetString(1600734985), _resourceCulture), Icon)
    End Function

    ''' <summary>
    '''   查找 System.Drawing.Icon 类型的本地化资源。
    ''' </summary>
    Friend Shared Function GetSecondaryIcon() As Icon
        Return CType(ResourceManager().GetObject(StringTable.GetString(1600734997), _resourceCulture), Icon)
    End Function

End Class
