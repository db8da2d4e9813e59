' Holds one line width, serialized by Newtonsoft.Json under the "lineWidth" key, starting at zero.
Imports Newtonsoft.Json

Public Class LineData
    <JsonProperty("lineWidth")>
    Public Property LineWidth As Integer
    Public Sub New()
        LineWidth = 0
    End Sub
End Class
