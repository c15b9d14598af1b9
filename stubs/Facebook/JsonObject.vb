''' <summary>
''' Stand-in for the SDK's JSON object: read by name, or by position for the n-th value; ToString
''' gives its JSON.
''' </summary>
Public Class JsonObject
    Inherits Dictionary(Of String, Object)

    Default Public Overloads ReadOnly Property Item(ByVal index As Integer) As Object
        Get
            Return Me.Values.ElementAt(index)
        End Get
    End Property

    Public Overrides Function ToString() As String
        Return Newtonsoft.Json.JsonConvert.SerializeObject(Me)
    End Function
End Class
