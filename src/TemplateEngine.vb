' Turns a parsed template into one string: RenderTemplate walks the top-level items and passes
' anything that is not null, a date or a string to FormatValue, which recurses through
' dictionaries. Each dictionary entry acts as a command chosen by its key, and can prompt the
' user, look up a value, compare two renderings, or write and read the variables dictionary. The
' variables and the depth counter are instance fields, so stored variables carry over between
' renders on the same engine, and all recursive FormatValue calls share one nesting count.
Imports System.Text

Public Class TemplateEngine
    ' Dictionary til variable
    Dim variables As New Dictionary(Of String, Object)
    ''' <summary>
    ''' Raised when FormatValue starts and lowered when it ends, so it counts how many calls are
    ''' currently open.
    ''' </summary>
    Dim depth As Long

    ' ----------------------------------------------------------------
    ' Konverterer en variable til en tegnstreng
    Public Function RenderTemplate(ByVal template As String) As String
        Dim sb As New StringBuilder
        Dim items = ScriptContext.Parse(template)

        ' Rendering goes ahead only when ScriptContext.ParseError is empty and a result came
        ' back; otherwise an exception with ParseError as its message is raised, and that message
        ' is empty when only the result was missing.
        If ScriptContext.ParseError = "" And items IsNot Nothing Then
            ' Items are read from index 1 through Count.
            For ii As Long = 1 To items.Count
                Select Case VarType(items.Item(ii))
                    Case VariantType.Null
                        sb.Append(ScriptContext.NullText)
                    Case VariantType.Date
                        sb.Append(CStr(items.Item(ii)))
                    Case VariantType.String
                        sb.Append(CStr(items.Item(ii)))
                    Case Else
                        sb.Append(FormatValue(items.Item(ii)))
                End Select
            Next
        Else
            Throw New Exception(ScriptContext.ParseError)
        End If

        RenderTemplate = sb.ToString
    End Function

    ' --------------------------------------------------------------------
    ' Konverterer en variable til en tegnstreng
    Public Function FormatValue(ByRef value As Object) As String

        Dim sb As New StringBuilder
        Dim keyO As Object = Nothing

        ' Once 40 nested calls are open, the next call appends ScriptContext.CutOffText instead
        ' of its value and leaves depth unchanged.
        If depth > 40 Then
            sb.Append(ScriptContext.CutOffText)
        Else
            depth += 1
            Try

            Select Case VarType(value)
                Case VariantType.Null
                    sb.Append(ScriptContext.NullText)
                Case VariantType.Date
                    sb.Append(CStr(value))
                Case VariantType.String
                    sb.Append(CStr(value))
                Case VariantType.Object
                    ' The key of each entry picks the command; a string value becomes the text in
                    ' key, and any other value is kept in keyO so the command can read its fields.
                    If TypeOf value Is Dictionary(Of String, Object) Then
                        Dim keys = Enumerable.ToList(Of String)(value.Keys)
                        For i As Long = 0 To value.Count - 1
                            Dim key As String = ""
                            Dim key_ As Object = keys(i)
                            If VarType(value.Item(key_)) = VariantType.String Then
                                key = value.Item(key_)
                            Else
                                keyO = value.Item(key_)
                            End If
                            Select Case LCase(key_)
                                ' A plain string key adds nothing.
                                Case "string"
                                Case "vbnstring"
                                    ' Asks the user with rendered nv1 as prompt, nv2 as title and
                                    ' dv as default, and appends the answer.
                                    sb.Append(InputBox(FormatValue(keyO.Item("nv1")), FormatValue(keyO.Item("nv2")), FormatValue(keyO.Item("dv"))))
                                Case "vbstr"
                                    ' dd is the fallback; the list is searched from item 1 for the
                                    ' first entry whose text matches the rendered value ignoring
                                    ' case, and that entry's mapped value replaces dd.
                                    Dim dd As String = FormatValue(keyO.Item("dd"))
                                    key = LCase(FormatValue(keyO.Item("")))
                                    For j As Long = 0 To keyO.Item("").Count - 1
                                        If LCase(keyO.Item("").Item(j + 1).Item("")) = key Then
                                            dd = FormatValue(keyO.Item("").Item(j + 1).Item(""))
                                            Exit For
                                        End If
                                    Next
                                    sb.Append(dd)
                                Case "vbbool"
                                    ' Stores the rendered nv under the name br, overwriting any
                                    ' earlier value.
                                    If variables.ContainsKey(keyO.Item("br")) Then
                                        variables.Item(keyO.Item("br")) = FormatValue(keyO.Item("nv"))
                                    Else
                                        variables.Add(keyO.Item("br"), FormatValue(keyO.Item("nv")))
                                    End If
                                Case "vbdec"
                                    ' The name red must already have been stored by an earlier
                                    ' vbbool, because Dictionary.Item raises KeyNotFoundException
                                    ' for an unknown name; an empty stored value falls back to
                                    ' rendering another field of the entry.
                                    key = FormatValue(variables.Item(keyO.Item("red")))
                                    If key = "" Then
                                        key = FormatValue(keyO.Item(""))
                                    End If
                                    sb.Append(key)
                                Case "vbst"
                                    Dim nt1 As String = FormatValue(keyO.Item("nt1"))
                                    Dim nt2 As String = FormatValue(keyO.Item("nt2"))
                                    Dim conditionHolds = False

                                    ' begynder tests equality ignoring case; the other operators
                                    ' compare the rendered texts as strings, so ">" with nt1 "10"
                                    ' and nt2 "9" is false because "1" sorts before "9". An
                                    ' unknown operator leaves the flag false.
                                    Select Case LCase(keyO.Item("nt"))
                                        Case "begynder"
                                            If LCase(nt1) = LCase(nt2) Then conditionHolds = True
                                        Case ">"
                                            If nt1 > nt2 Then conditionHolds = True
                                        Case "<"
                                            If nt1 < nt2 Then conditionHolds = True
                                        Case ">="
                                            If nt1 >= nt2 Then conditionHolds = True
                                        Case "<="
                                            If nt1 <= nt2 Then conditionHolds = True
                                    End Select

                                    ' tv is rendered when the comparison holds, and fv otherwise.
                                    If conditionHolds Then
                                        sb.Append(FormatValue(keyO.Item("tv")))
                                    Else
                                        sb.Append(FormatValue(keyO.Item("fv")))
                                    End If

                                Case "null"
                                    ' Appends the entry's value without rendering it.
                                    sb.Append(value.Item(key_))
                                Case Else
                                    ' Any other key is shown in upper case with its text in
                                    ' brackets; a dictionary value becomes its values joined by "
                                    ' | ", so key tag with values 1 and 2 gives TAG ( 1 | 2 ).
                                    If TypeOf keyO Is Dictionary(Of String, Object) Then
                                        Dim ks = Enumerable.ToList(Of String)(keyO.Keys)
                                        For j As Long = 0 To keyO.Count - 1
                                            If j > 0 Then
                                                key &= " | "
                                            End If
                                            key &= CStr(keyO.Item(ks(j)))
                                        Next
                                    End If
                                    sb.Append(UCase(key_) & " ( " & key & " )")
                            End Select
                        Next
                    ElseIf TypeOf value Is Collection Then
                        For Each col In value
                            sb.Append(FormatValue(col))
                        Next
                    End If
                Case VariantType.Boolean
                    ' True appends ScriptContext.TrueText and False appends
                    ' ScriptContext.FalseText.
                    If CBool(value) Then
                        sb.Append(ScriptContext.TrueText)
                    Else
                        sb.Append(ScriptContext.FalseText)
                    End If
                ' Variants and arrays add nothing.
                Case VariantType.Variant
                Case VariantType.Array
                Case VariantType.Array + VariantType.Variant
                Case Else
                    ' Other values, such as numbers, go through CStr, with each carriage return
                    ' (vbCr) replaced by ScriptContext.LineBreak.
                    sb.Append(Replace(CStr(value), vbCr, ScriptContext.LineBreak))
            End Select

            ' Lowered on every return, also when a command throws, so depth stays equal to the
            ' number of open calls.
            Finally
                depth -= 1
            End Try
        End If

        FormatValue = sb.ToString
    End Function
End Class
