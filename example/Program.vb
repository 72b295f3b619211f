' Renders the JSON template file named first; given an entries file (one entry a line) and a
' query as well, tells whether the query matches one of the entries.
Module Program
    Sub Main(ByVal args As String())
        Console.WriteLine(New TemplateEngine().RenderTemplate(IO.File.ReadAllText(args(0))))
        If args.Length > 2 Then
            Dim index As New SearchIndex()
            For Each line As String In IO.File.ReadAllLines(args(1))
                index.AddEntry(line)
            Next
            Console.WriteLine(index.Matches(args(2)))
        End If
    End Sub
End Module
