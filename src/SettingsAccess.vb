''' <summary>
''' Returns the application's default My.Settings instance.
''' </summary>
<DebuggerNonUserCode>
<HideModuleName>
Friend Module SettingsAccess
	Friend Function GetDefaultSettings() As My.Settings
		Return My.Settings.Default
	End Function
End Module
