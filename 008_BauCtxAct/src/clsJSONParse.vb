''' <summary>
''' Reads the JSON texts of the ECO/REV service: objects into key and value lists, arrays into
''' element lists. Values come back as text: strings unquoted, numbers in invariant form, nested
''' objects and arrays as compact JSON, null as Nothing.
''' </summary>
Public Class clsJSONParse

    Private mSerializer As New System.Web.Script.Serialization.JavaScriptSerializer With {.MaxJsonLength = Integer.MaxValue}

    ''' <summary>
    ''' The text to parse, or Nothing if it is Nothing, blank or no valid JSON.
    ''' </summary>
    Public Function Initialize(ByVal json As String) As String
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        Try
            mSerializer.DeserializeObject(json)
            Return json
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    ''' <summary>
    ''' 1 if json is an object, its keys and values then in keys and vals; 0 otherwise, with both
    ''' lists empty.
    ''' </summary>
    Public Function ParseObject(ByVal json As String, ByRef keys() As String, ByRef vals() As String) As Integer
        keys = New String() {}
        vals = New String() {}
        Dim obj As IDictionary(Of String, Object) = TryCast(p_Parse(json), IDictionary(Of String, Object))
        If obj Is Nothing Then Return 0
        keys = obj.Keys.ToArray()
        vals = obj.Values.Select(Function(v) p_Text(v)).ToArray()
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
        Return TypeOf p_Parse(json) Is Object()
    End Function

    ''' <summary>
    ''' The number of elements of the array json, each as text in items; 0 if json is no array.
    ''' </summary>
    Public Function ParseArray(ByVal json As String, ByRef items() As String) As Integer
        Dim arr As Object() = TryCast(p_Parse(json), Object())
        If arr Is Nothing Then
            items = New String() {}
            Return 0
        End If
        items = arr.Select(Function(v) p_Text(v)).ToArray()
        Return items.Length
    End Function

    Private Function p_Parse(ByVal json As String) As Object
        If String.IsNullOrWhiteSpace(json) Then Return Nothing
        Try
            Return mSerializer.DeserializeObject(json)
        Catch ex As Exception
            Return Nothing
        End Try
    End Function

    Private Function p_Text(ByVal value As Object) As String
        If value Is Nothing Then Return Nothing
        If TypeOf value Is String Then Return CStr(value)
        If TypeOf value Is IDictionary(Of String, Object) OrElse TypeOf value Is Object() OrElse TypeOf value Is Boolean Then
            Return mSerializer.Serialize(value)
        End If
        Return Convert.ToString(value, Globalization.CultureInfo.InvariantCulture)
    End Function

End Class
