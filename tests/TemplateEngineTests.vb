''' <summary>
''' Checks TemplateEngine.RenderTemplate on JSON templates: value texts, tags and lookups, variable
''' comparison and storage, parse failures as exceptions, and the engine's nesting cutoff.
''' </summary>
Public Class TemplateEngineTests
    Private Function Render(ByVal template As String) As String
        Return New TemplateEngine().RenderTemplate(template)
    End Function

    <Fact>
    Public Sub RendersValuesTagsAndLookups()
        ' null, true and false render as ScriptContext's texts; numbers render as plain digits.
        Assert.Equal("anulltruefalse51.5", Render("[""a"", null, true, false, 5, 1.5]"))
        Assert.Equal("TAG ( 1 | 2 )TAG ( text )", Render("[{""tag"":{""a"":1,""b"":2}}, {""tag"":""text""}]"))
        Assert.Equal("raw", Render("[{""null"":""raw""}, {""string"":""x""}]"))
        Assert.Equal("none", Render("[{""vbstr"":{""dd"":""none"","""":[{"""":""a""}]}}]"))
        Assert.Equal("ab1", Render("[[""a"", [""b"", 1]]]"))
    End Sub

    <Fact>
    Public Sub ComparesAndStoresVariables()
        Assert.Equal("same", Render("[{""vbst"":{""nt1"":""Ab"",""nt2"":""aB"",""nt"":""begynder"",""tv"":""same"",""fv"":""differ""}}]"))
        Assert.Equal("differ", Render("[{""vbst"":{""nt1"":""10"",""nt2"":""9"",""nt"":"">"",""tv"":""same"",""fv"":""differ""}}]"))

        Dim engine As New TemplateEngine()
        Dim vbdec = "{""vbdec"":{""red"":""x"","""":""fallback""}}"
        ' Rendering vbdec alone throws KeyNotFoundException each time on this reused engine.
        For failure As Integer = 1 To 41
            Assert.Throws(Of KeyNotFoundException)(Function() engine.RenderTemplate("[" & vbdec & "]"))
        Next
        ' Preceded by vbbool in one template, it renders "hi", or the "" key's fallback when nv is
        ' empty.
        Assert.Equal("hi", engine.RenderTemplate("[{""vbbool"":{""br"":""x"",""nv"":""hi""}}," & vbdec & "]"))
        Assert.Equal("fallback", engine.RenderTemplate("[{""vbbool"":{""br"":""x"",""nv"":""""}}," & vbdec & "]"))
    End Sub

    <Fact>
    Public Sub BadTemplateThrowsTheParsersMessage()
        ' Assert.Throws requires exactly Exception; its message is the parser's own.
        Dim thrown = Assert.Throws(Of Exception)(Function() Render("[1,"))
        Assert.StartsWith("Unexpected end", thrown.Message)
    End Sub

    <Fact>
    Public Sub DeepNestingIsCutOffByTheEngine()
        Dim template = """end"""
        For level As Integer = 1 To 45
            template = "{""vbst"":{""nt1"":""a"",""nt2"":""a"",""nt"":""begynder"",""tv"":" & template & "}}"
        Next
        ' Parse lifts the reader's depth cap, so the engine's own guard replaces these 45 levels
        ' with CutOffText.
        Assert.Equal("...", Render("[" & template & "]"))
    End Sub
End Class
