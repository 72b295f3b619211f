' Stores lower-cased text entries under a key from SystemHelpers.ComputeMd5Text and answers
' whether a query's words occur in order within one entry. AddEntry passes the lowered text to
' IndexEntry, which splits it on spaces and records each word's start offset in the entry's
' WordIndex. Matches splits the query on space, comma and period with the Token version of
' Tokenize, then MatchesEntry checks those words against each entry's offsets. Entries are split
' only on spaces, so an entry word such as "fox," keeps its comma and the query word "fox" does
' not find it.
Imports System.Text
Public Class SearchIndex

    ''' <summary>
    ''' Dictionary that also keeps insertion order in KeyOrder; the two must change together, so use
    ''' AddOrdered and RemoveOrdered rather than the base Add and Remove.
    ''' </summary>
    Private Class EntryMap
        Inherits Dictionary(Of String, IndexedEntry)
        Public KeyOrder As List(Of String)
        Public Sub New()
            MyBase.New()
            KeyOrder = New List(Of String)
        End Sub
        ''' <summary>
        ''' Dictionary.Add throws on a duplicate key, so callers check ContainsKey first, as
        ''' AddEntry does.
        ''' </summary>
        Public Sub AddOrdered(ByVal key As String, ByVal entry As IndexedEntry)
            KeyOrder.Add(key)
            MyBase.Add(key, entry)
        End Sub
        Public Sub RemoveOrdered(ByVal key As String)
            KeyOrder.Remove(key)
            MyBase.Remove(key)
        End Sub
    End Class
    Private Class IndexedEntry
        Public Text As String
        ''' <summary>
        ''' Maps each word to every offset where it starts in Text, in ascending order because
        ''' IndexEntry scans left to right.
        ''' </summary>
        Public WordIndex As New Dictionary(Of String, List(Of WordPosition))
        Public Sub New(ByVal value As String)
            Text = value
        End Sub

    End Class
    Private Class WordPosition
        Public Offset As Integer
        Public Entry As IndexedEntry
        Public Sub New(ByVal position As Integer, ByVal owner As IndexedEntry)
            Offset = position
            Entry = owner
        End Sub

    End Class

    Private entries As New EntryMap()
    ''' <summary>
    ''' When True, IndexEntry records only the first word and words that follow a word equal to a
    ''' separator; nothing in this class sets it, so every word is indexed.
    ''' </summary>
    Private indexAfterSeparatorOnly As Boolean = False
    Private separators As New List(Of Char)
    ''' <summary>
    ''' Entry keys grouped by the level passed to IndexEntry; AddEntry always uses level 0.
    ''' </summary>
    Private keysByLevel As New Dictionary(Of Integer, List(Of String))

    Public Sub New()

        separators.Add(" "c)
        separators.Add(","c)
        separators.Add("."c)
    End Sub
    Private splitChars As New List(Of Char)
    Private ignoredChars As New List(Of Char)

    Public Sub AddEntry(ByVal text As String)
        Dim lowered As String = text.ToLower()
        ' The key comes from the original text while the stored text is lowered, so entries
        ' differing only in case get separate keys with identical content.
        Dim key As String = SystemHelpers.ComputeMd5Text(text)
        If Not entries.ContainsKey(key) Then
            IndexEntry(lowered, 0, key)
        End If
    End Sub
    ''' <summary>
    ''' An empty query or an empty index gives False; a query of only separators yields no words, so
    ''' any stored entry matches.
    ''' </summary>
    Public Function Matches(ByVal query As String) As Boolean
        If Len(query) = 0 Then
            Return False
        End If
        Dim words As New List(Of Token)
        Tokenize(query, words)
        For Each entry As IndexedEntry In entries.Values
            If MatchesEntry(entry, words) Then
                Return True
            End If
        Next
        Return False
    End Function

    ''' <summary>
    ''' Each query word must start at or after the end of the previous match, and its first such
    ''' offset is taken. Example: "red fox runs" holds red@0, fox@4, runs@8; for "fox runs", fox
    ''' matches at 4 (position becomes 7) and runs at 8, giving True, while "runs fox" needs fox at
    ''' 12 or later and fails.
    ''' </summary>
    Private Function MatchesEntry(ByVal entry As IndexedEntry, ByVal words As List(Of Token)) As Boolean
        Dim position As Integer = 0

        For Each token As Token In words
            If Not entry.WordIndex.ContainsKey(token.Word) Then
                Return False
            Else
                Dim found As Boolean = False
                For Each wordPos As WordPosition In entry.WordIndex(token.Word)
                    If wordPos.Offset >= position Then
                        Dim wordLength As Integer = token.Word.Length
                        ' Rejects an offset whose word would run past the end of the entry text.
                        If wordPos.Offset + wordLength - 1 >= Len(entry.Text) Then
                            Return False
                        Else
                            position = wordPos.Offset + wordLength
                            found = True
                            Exit For
                        End If
                    End If

                Next
                If Not found Then
                    Return False
                End If
            End If

        Next
        Return True

    End Function

    Private Class Range
        Public Start As Integer
        Public [End] As Integer

        Public Sub New(ByVal startValue As Integer, ByVal endValue As Integer)
            Start = startValue
            [End] = endValue
        End Sub

    End Class
    Private Class Token
        Public Word As String
        Public Position As Integer

        Public Sub New(ByVal value As String, ByVal index As Integer)
            Word = value
            Position = index
        End Sub

    End Class
    ''' <summary>
    ''' Adds lower-cased words to words and returns parts with words and separator characters in
    ''' original case; a word's Position is the index just after it. Consecutive separators add no
    ''' empty words.
    ''' </summary>
    Private Function Tokenize(ByVal text As String, ByRef words As List(Of Token)) As List(Of Token)
        Dim parts As New List(Of Token)
        Dim current As New StringBuilder
        Dim index As Integer = 0

        For Each ch As Char In text
            If Not separators.Contains(ch) Then
                current.Append(ch)
            Else
                If current.Length > 0 Then
                    words.Add(New Token(current.ToString().ToLower(), index))
                    parts.Add(New Token(current.ToString(), index))
                End If
                parts.Add(New Token(ch, index))

                current = New StringBuilder()
            End If
            index += 1
        Next
        If current.Length > 0 Then
            parts.Add(New Token(current.ToString(), index))

            Dim lastWord As String = current.ToString().ToLower()
            If Not separators.Contains(lastWord) Then
                words.Add(New Token(current.ToString().ToLower(), index))
            End If
        End If
        Return parts

    End Function
    ''' <summary>
    ''' Each offset grows by the word length plus one for the space that Split removed, so offsets
    ''' are start positions in the lowered text; consecutive spaces give empty words, which are
    ''' indexed too.
    ''' </summary>
    Private Sub IndexEntry(ByVal text As String, ByVal level As Integer, ByVal key As String)
        Dim lowered As String = text.ToLower()
        Dim entry As New IndexedEntry(text)
        entries.AddOrdered(key, entry)
        AddKeyword(key, level)
        Dim offset As Integer = 0
        Dim atWordStart As Boolean = True
        For Each word As String In lowered.Split(" "c)
            If Not indexAfterSeparatorOnly OrElse atWordStart Then
                If Not entry.WordIndex.ContainsKey(word) Then
                    entry.WordIndex.Add(word, New List(Of WordPosition))
                End If
                entry.WordIndex(word).Add(New WordPosition(offset, entry))
                If Not indexAfterSeparatorOnly Then
                    offset += Len(word) + 1
                    Continue For
                End If
            End If

            ' Reached only when indexAfterSeparatorOnly is True: a word equal to a separator makes
            ' the next word indexable.
            If separators.Contains(word) Then
                atWordStart = True
            Else
                atWordStart = False
            End If

            offset += Len(word) + 1
        Next
    End Sub
    ''' <summary>
    ''' Same splitting as the Token version, but on splitChars and returning plain strings.
    ''' </summary>
    Friend Function Tokenize(ByVal text As String, ByRef words As List(Of String)) As List(Of String)
        Dim parts As New List(Of String)
        Dim current As New StringBuilder()

        For Each ch As Char In text
            If Not splitChars.Contains(ch) Then
                current.Append(ch)
            Else
                If current.Length > 0 Then
                    words.Add(current.ToString().ToLower)
                    parts.Add(current.ToString())
                End If
                parts.Add(ch)

                current = New StringBuilder()
            End If
        Next
        If current.Length > 0 Then
            parts.Add(current.ToString())

            Dim lastWord As String = current.ToString().ToLower()
            If Not splitChars.Contains(lastWord) Then
                words.Add(lastWord)
            End If
        End If
        Return parts
    End Function
    ''' <summary>
    ''' Creates the level's list on first use; the same key may be appended more than once.
    ''' </summary>
    Friend Sub AddKeyword(ByVal key As String, ByVal level As Integer)
        Dim keys As List(Of String)
        If keysByLevel.ContainsKey(level) Then
            keys = keysByLevel(level)
        Else
            keys = New List(Of String)()
            keysByLevel.Add(level, keys)
        End If
        keys.Add(key)
    End Sub
    ''' <summary>
    ''' Steps past start counting parts until count are found, returns the last one and sets
    ''' foundIndex; returns "" with foundIndex unchanged if the list ends first. Without
    ''' countNonEmpty the scan begins two parts past start and counts parts whose first character is
    ''' not in splitChars; with it, the scan begins one past start and counts non-empty parts.
    ''' </summary>
    Private Function FindNextWord(ByVal parts As List(Of String), ByVal start As Integer, ByVal count As Integer, Optional ByRef foundIndex As Integer = -1, Optional ByVal countNonEmpty As Boolean = False) As String
        Dim offset As Integer = 1
        If countNonEmpty Then
            offset = 0
        End If
        Dim found As Integer = 0
        While count <> found
            offset += 1
            If start + offset > parts.Count - 1 Then
                Return ""
            End If
            If Not countNonEmpty Then
                If Not splitChars.Contains(CChar(parts(start + offset))) Then
                    found += 1
                End If
            Else
                If parts(start + offset) <> "" Then
                    found += 1
                End If
            End If
        End While
        foundIndex = start + offset
        Return parts(start + offset)
    End Function


End Class
