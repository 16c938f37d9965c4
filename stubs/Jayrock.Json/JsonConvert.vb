' Stand-in for Jayrock.Json.Conversion.JsonConvert (outside library, not served by NuGet): Import of
' JSON text, untyped or into a type's public properties. The parsing is Newtonsoft.Json's, which also
' takes member names without quotes.
Imports Newtonsoft.Json
Imports Newtonsoft.Json.Linq

Namespace Jayrock.Json.Conversion
    Public NotInheritable Class JsonConvert
        Private Shared ReadOnly Settings As New JsonSerializerSettings With {.DateParseHandling = DateParseHandling.None}

        ''' <summary>
        ''' A JsonObject for an object, a list for an array, the plain value otherwise.
        ''' </summary>
        Public Shared Function Import(Text As String) As Object
            Return ToValue(Newtonsoft.Json.JsonConvert.DeserializeObject(Of JToken)(Text, Settings))
        End Function

        ''' <summary>
        ''' A new instance of Type whose public properties are filled from the members of the same
        ''' name.
        ''' </summary>
        Public Shared Function Import(Type As Type, Text As String) As Object
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Text, Type, Settings)
        End Function

        Friend Shared Function ToValue(Token As JToken) As Object
            Select Case True
                Case Token Is Nothing
                    Return Nothing
                Case TypeOf Token Is JObject
                    Return New JsonObject(CType(Token, JObject))
                Case TypeOf Token Is JArray
                    Return Token.Select(Function(Child) ToValue(Child)).ToList()
                Case Else
                    Return CType(Token, JValue).Value
            End Select
        End Function
    End Class
End Namespace
