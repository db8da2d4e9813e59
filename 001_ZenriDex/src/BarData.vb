' Holds a bar's fill color and line width as JSON properties.
Imports Newtonsoft.Json

Public Class BarData
    <JsonProperty("fillColor")>
    Public Property FillColor() As String = ""
    <JsonProperty("lineWidth")>
    Public Property LineWidth() As Integer = 0
End Class
