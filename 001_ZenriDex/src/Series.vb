' Describes one chart series for Newtonsoft.Json, with each property written under the key named
' in its JsonProperty attribute.
Imports Newtonsoft.Json

Public Class Series
    <JsonProperty("data")>
    Public Property Data() As List(Of Double()) = New List(Of Double())
    <JsonProperty("label")>
    Public Property Label() As String = ""
    <JsonProperty("bars")>
    Public Property Bars() As BarData = New BarData
    <JsonProperty("shadowSize")>
    Public Property ShadowSize() As Integer = 0
    <JsonProperty("color")>
    Public Property Color() As String = ""
    <JsonProperty("highlightColor")>
    Public Property HighlightColor() As String = ""
End Class
