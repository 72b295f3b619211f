''' <summary>
''' Parses a template's JSON with Newtonsoft.Json and holds the texts that TemplateEngine renders:
''' NullText for null, TrueText and FalseText for true and false, CutOffText where the nesting is
''' cut off, and LineBreak in place of a carriage return. ParseError holds the parser's message
''' after a failed parse and "" after a good one.
''' </summary>
Friend Module ScriptContext
    Friend ParseError As String = ""
    Friend Const NullText As String = "null"
    Friend Const TrueText As String = "true"
    Friend Const FalseText As String = "false"
    Friend Const CutOffText As String = "..."
    Friend Const LineBreak As String = vbLf

    ''' <summary>
    ''' Returns the parsed template as values (arrays as 1-based Collection, objects as
    ''' Dictionary(Of String, Object), null as DBNull.Value), or Nothing when parsing fails. The
    ''' reader's depth cap is lifted so that TemplateEngine's own nesting guard applies.
    ''' </summary>
    Friend Function Parse(ByVal template As String) As Object
        ParseError = ""
        Try
            Dim settings As New JsonSerializerSettings With {.MaxDepth = Nothing, .DateParseHandling = DateParseHandling.None}
            Return ToValue(JsonConvert.DeserializeObject(Of JToken)(template, settings))
        Catch ex As JsonException
            ParseError = ex.Message
            Return Nothing
        End Try
    End Function

    Private Function ToValue(ByVal token As JToken) As Object
        If token Is Nothing Then Return Nothing
        Select Case token.Type
            Case JTokenType.Array
                Dim items As New Collection
                For Each child As JToken In token
                    items.Add(ToValue(child))
                Next
                Return items
            Case JTokenType.Object
                Dim fields As New Dictionary(Of String, Object)
                For Each field As JProperty In token
                    fields.Add(field.Name, ToValue(field.Value))
                Next
                Return fields
            Case JTokenType.Null
                Return DBNull.Value
            Case Else
                Return CType(token, JValue).Value
        End Select
    End Function
End Module
