Namespace CALVOVEL.CAD.Extension
    ''' <summary>
    ''' The product's names: window titles, the data folder and the registry key are made from them.
    ''' </summary>
    Public NotInheritable Class ProductInfo
        Public Shared Name As String = "ZTPlot"
        Public Shared CompanyName As String = "CALVOVEL"
        Public Shared ProductName As String = "ZTPlot"
    End Class

    Public Module StringExtensions
        Public Function IsNullOrEmpty(ByVal value As String) As Boolean
            Return String.IsNullOrEmpty(value)
        End Function
    End Module
End Namespace
