''' <summary>
''' Exercises SearchIndex via AddEntry and Matches: query words must occur in order within one
''' entry, case aside; an empty query does not match.
''' </summary>
Public Class SearchIndexTests
    <Fact>
    Public Sub MatchesQueryWordsInOrderWithinOneEntry()
        Dim index As New SearchIndex()
        index.AddEntry("the red fox runs")
        index.AddEntry("the red fox runs")
        index.AddEntry("Blue Whale")
        Assert.True(index.Matches("fox runs"))
        Assert.False(index.Matches("runs fox"))
        Assert.False(index.Matches(""))
        Assert.True(index.Matches("blue whale"))
    End Sub

    <Fact>
    Public Sub EntryWordsKeepTheirPunctuation()
        Dim index As New SearchIndex()
        index.AddEntry("red fox, runs")
        Assert.False(index.Matches("fox"))
        ' Here query punctuation is tolerated and words need not be adjacent.
        Assert.True(index.Matches("red. runs"))
    End Sub
End Class
