''' <summary>
''' The companion server's answer to a session request: the account's settings (release name,
''' portal query value, help link) and the update notice.
''' </summary>
Friend NotInheritable Class SessionState
    Public Property Scope As SettingsRecord
    Public Property UserInfo As SessionUserInfo
End Class

''' <summary>
''' The newest release: its version as "x.y.z", its notes and the link of the full package.
''' </summary>
Friend NotInheritable Class SessionUserInfo
    Public Property LatestVersion As String
    Public Property ReleaseNotes As String
    Public Property DownloadUrl As String
End Class
