''' <summary>
''' Checks that StringTok splits text on its delimiter, keeping empty tokens, and hands them out in
''' order through NextToken, which returns Nothing once they run out. Reset starts again from the
''' first token, GetToken counts from zero, and SetData replaces the text and its count. Both empty
''' text and Nothing give no tokens.
''' </summary>
Public Class StringTokTests
    <Fact>
    Public Sub SplitsKeepingEmptyTokensAndHandsThemOutInOrder()
        Dim tok As New StringTok("a,,b", ","c)
        Assert.Equal(3, tok.TokenCount())
        Assert.Equal("a", tok.NextToken())
        Assert.Equal("", tok.NextToken())
        Assert.True(tok.HasMoreTokens())
        Assert.Equal("b", tok.NextToken())
        Assert.False(tok.HasMoreTokens())
        Assert.Null(tok.NextToken())
        tok.Reset()
        Assert.Equal("a", tok.NextToken())
        Assert.Equal("b", tok.GetToken(2))
        tok.SetData("x,y")
        Assert.Equal(2, tok.TokenCount())
        Assert.Equal("x", tok.NextToken())
    End Sub

    <Fact>
    Public Sub NothingOrEmptyTextGivesNoTokens()
        For Each text As String In {"", Nothing}
            Dim tok As New StringTok(text, ","c)
            Assert.Equal(0, tok.TokenCount())
            Assert.False(tok.HasMoreTokens())
            Assert.Null(tok.NextToken())
        Next
    End Sub
End Class
