' Stand-in for Jayrock.Json.JsonObject (outside library, not served by NuGet): a JSON object read by
' member name. The parsing is Newtonsoft.Json's.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Jayrock.Json
    Public Class JsonObject
        Private ReadOnly m_Object As JObject

        Friend Sub New(Obj As JObject)
            m_Object = Obj
        End Sub

        ''' <summary>
        ''' Nothing when the member is absent or null; a nested object is a JsonObject, an array a
        ''' list of its items.
        ''' </summary>
        Default Public ReadOnly Property Item(Name As String) As Object
            Get
                Return Conversion.JsonConvert.ToValue(m_Object(Name))
            End Get
        End Property

        ''' <summary>
        ''' The object as JSON text on one line.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return m_Object.ToString(Formatting.None)
        End Function
    End Class
End Namespace
