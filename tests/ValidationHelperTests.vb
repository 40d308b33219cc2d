Imports Xunit

Public Class ValidationHelperTests

    <Fact>
    Public Sub ValidatesInputAsThePatternsSay()
        Assert.True(ValidationHelper.ValidateEmailAddress("john.smith@example.co.uk"))
        ' A local part that starts with a digit is rejected.
        Assert.False(ValidationHelper.ValidateEmailAddress("123@example.com"))
        ' A domain without a dot is rejected.
        Assert.False(ValidationHelper.ValidateEmailAddress("john@example"))

        Assert.True(ValidationHelper.ValidatePostCode("SW1A 1AA"))
        ' The pattern turns down C among the inward code's letters and rejects lowercase.
        Assert.False(ValidationHelper.ValidatePostCode("SW1A 1CA"))
        Assert.False(ValidationHelper.ValidatePostCode("sw1a 1aa"))

        Assert.True(ValidationHelper.ValidateNumber(-1.25))
        ' 1.0E+20 falls outside what the number pattern accepts.
        Assert.False(ValidationHelper.ValidateNumber(1.0E+20))

        Assert.True(ValidationHelper.ValidCustomerCode("123456"))
        Assert.False(ValidationHelper.ValidCustomerCode("12345a"))

        Assert.True(ValidationHelper.IsNum("0042"))
        ' IsNum accepts the empty string, but a sign or a decimal point fails.
        Assert.True(ValidationHelper.IsNum(""))
        Assert.False(ValidationHelper.IsNum("-4.2"))
    End Sub

    <Fact>
    Public Sub ReplacesWordsAndSplitsPaths()
        ' Each listed word is replaced everywhere it occurs; other words stay.
        Assert.Equal("x b x", ValidationHelper.ReplaceText("a b c", {"a", "c"}, "x"))

        Dim helper As New ValidationHelper
        Assert.Equal("C:\data", helper.GetFilePathOnly("C:\data\report.txt"))
        Assert.Equal("report.txt", helper.GetFileName("C:\data\report.txt"))
        Assert.Equal("report.txt", helper.GetFileName("report.txt"))
        ' With no backslash, GetFilePathOnly throws, while GetFileName returns the whole input.
        Assert.Throws(Of ArgumentOutOfRangeException)(Function() helper.GetFilePathOnly("report.txt"))
    End Sub

End Class
