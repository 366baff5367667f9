''' <summary>
''' Reads the JSON texts of the ECO/REV service: objects into key and value lists, arrays into
''' element lists. Values come back as text: strings unquoted, numbers in invariant form, nested
''' objects and arrays as compact JSON, null as Nothing.
''' </summary>
Public Class clsJSONParse

    ''' <summary>
    ''' The text to parse, or Nothing if it is Nothing, blank or no valid JSON.
    ''' </summary>
    Public Function Initialize(ByVal json As String) As String
        If p_Parse(json) Is Nothing Then Return Nothing
        Return json
    End Function

    ''' <summary>
    ''' 1 if json is an object, its keys and values then in keys and vals; 0 otherwise, with both
    ''' lists empty.
    ''' </summary>
    Public Function ParseObject(ByVal json As String, ByRef keys() As String, ByRef vals() As String) As Integer
        keys = New String() {}
        vals = New String() {}
        Dim obj As Newtonsoft.Json.Linq.JObject = TryCast(p_Parse(json), Newtonsoft.Json.Linq.JObject)
        If obj Is Nothing Then Return 0
        keys = obj.Properties().Select(Function(p) p.Name).ToArray()
        vals = obj.Properties().Select(Function(p) p_Text(p.Value)).ToArray()
        Return 1
    End Function

    ''' <summary>
    ''' The value of key from the lists ParseObject filled, or Nothing if it is missing or null.
    ''' </summary>
    Public Function ValueFromItem(ByVal key As String, ByVal keys() As String, ByVal vals() As String) As String
        If keys Is Nothing OrElse vals Is Nothing Then Return Nothing
        Dim i As Integer = Array.IndexOf(keys, key)
        If i < 0 OrElse i >= vals.Length Then Return Nothing
        Return vals(i)
    End Function

    Public Function JsonStringIsArray(ByVal json As String) As Boolean
        Return TypeOf p_Parse(json) Is Newtonsoft.Json.Linq.JArray
    End Function

    ''' <summary>
    ''' The number of elements of the array json, each as text in items; 0 if json is no array.
    ''' </summary>
    Public Function ParseArray(ByVal json As String, ByRef items() As String) As Integer
        Dim arr As Newtonsoft.Json.Linq.JArray = TryCast(p_Parse(json), Newtonsoft.Json.Linq.JArray)
        items = If(arr Is Nothing, New String() {}, arr.Select(Function(v) p_Text(v)).ToArray())
        Return items.Length
    End Function

    ''' <summary>
    ''' The parsed text, or Nothing if it is Nothing, blank or no valid JSON; date-like strings stay
    ''' strings.
    ''' </summary>
    Private Function p_Parse(ByVal json As String) As Newtonsoft.Json.Linq.JToken
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        Try
            Return Newtonsoft.Json.JsonConvert.DeserializeObject(Of Newtonsoft.Json.Linq.JToken)(json,
                New Newtonsoft.Json.JsonSerializerSettings With {.DateParseHandling = Newtonsoft.Json.DateParseHandling.None})
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function p_Text(ByVal value As Newtonsoft.Json.Linq.JToken) As String
        If value Is Nothing OrElse value.Type = Newtonsoft.Json.Linq.JTokenType.Null Then Return Nothing
        If value.Type = Newtonsoft.Json.Linq.JTokenType.String Then Return CType(value, Newtonsoft.Json.Linq.JValue).Value.ToString()
        Return value.ToString(Newtonsoft.Json.Formatting.None)
    End Function

End Class
