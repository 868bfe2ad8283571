''' <summary>
''' Checks the validation helpers and the query-string builder at their boundary inputs, with one
''' case on each side of every limit.
''' </summary>
Public Class ConstantsTests

    <Fact>
    Public Sub NameAndEmailLengthsHoldAtTheirBounds()
        ' The name minimum is two characters, and Nothing fails the check instead of throwing.
        Assert.False(Constants.ValidateMinimumLengthName("a"))
        Assert.True(Constants.ValidateMinimumLengthName("ab"))
        Assert.False(Constants.ValidateMinimumLengthName(Nothing))
        Assert.True(Constants.ValidateMaximumLengthName(New String("n"c, 100)))
        Assert.False(Constants.ValidateMaximumLengthName(New String("n"c, 101)))
        ' Five characters fail and six pass, so the email minimum is six.
        Assert.False(Constants.ValidateMinimumLengthEmail("a@b.c"))
        Assert.True(Constants.ValidateMinimumLengthEmail("a@b.cd"))
        Assert.True(Constants.ValidateMaximumLengthEmail(New String("e"c, 100)))
        Assert.False(Constants.ValidateMaximumLengthEmail(New String("e"c, 101)))
    End Sub

    <Fact>
    Public Sub EmailNeedsAPeriodAfterTheAt()
        Assert.True(Constants.ValidateEmailFormatting("someone@example.com"))
        ' A period only before the at sign does not count.
        Assert.False(Constants.ValidateEmailFormatting("some.one@example"))
        Assert.False(Constants.ValidateEmailFormatting("someone.example.com"))
    End Sub

    <Fact>
    Public Sub BuildQueryStringEncodesTheValue()
        Assert.Equal("Checkin.aspx?vid=7", Constants.BuildQueryString("Checkin.aspx", "vid", "7"))
        ' The space becomes %20 and the ampersand %26, so the value cannot split into a second
        ' pair.
        Assert.Equal("Page.aspx?q=a%20b%26c", Constants.BuildQueryString("Page.aspx", "q", "a b&c"))
    End Sub

End Class
