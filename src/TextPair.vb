''' <summary>
''' Holds two independent strings behind getter and setter pairs; both start as Nothing, and nothing
''' checks one against the other.
''' </summary>
Friend NotInheritable Class TextPair

	Public Function GetFirstText() As String
		Return m_firstText
	End Function

	Public Sub SetFirstText(text As String)
		m_firstText = text
	End Sub

	Private m_firstText As String

	Public Function GetSecondText() As String
		Return m_secondText
	End Function

	Public Sub SetSecondText(text As String)
		m_secondText = text
	End Sub

	Private m_secondText As String
End Class
