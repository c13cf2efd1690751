Imports Newtonsoft.Json

Namespace CALVOVEL.CAD.Persistence
    ''' <summary>
    ''' Layer print options stored as JSON. Saved files depend on the keys a to d in JsonProperty; a
    ''' key missing from a file reads as False.
    ''' </summary>
    Public Class LayerPrintSet
        ''' <summary>
        ''' (please don't change the property name,it is use by json. Change it will cause file could not open)
        ''' </summary>
        <JsonProperty("a")>
        Public Property Enable As Boolean
        ''' <summary>
        ''' (please don't change the property name,it is use by json. Change it will cause file could not open)
        ''' </summary>
        <JsonProperty("b")>
        Public Property OpenHiddenLayer As Boolean
        ''' <summary>
        ''' (please don't change the property name,it is use by json. Change it will cause file could not open)
        ''' </summary>
        <JsonProperty("c")>
        Public Property OpenUnPlotLayer As Boolean
        ''' <summary>
        ''' (please don't change the property name,it is use by json. Change it will cause file could not open)
        ''' </summary>
        <JsonProperty("d")>
        Public Property OpenFreezeLayer As Boolean
    End Class
End Namespace
