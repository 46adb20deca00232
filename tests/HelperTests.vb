Imports System.Text

Public Class HelperTests

    <Fact>
    Public Sub H1_StringExtensionsAndCsStrings()
        Assert.Equal("Hello...", "Hello world".LeftWithElispis(8))
        Assert.Equal("Order Line Item", "OrderLineItem".ToSpaceSeperatedPascalCaseString())
        Assert.True("a@b.com;c@d.org".IsValidEmailAddress())
        Assert.False("a@b.com;nope".IsValidEmailAddress())
        Assert.Equal("ababab", "ab".Repeat(3))
        Assert.Equal("x-y-z", New StringBuilder("x y z").ReplaceFirst(" ", "-", 2).ToString())
        Assert.Equal(12, CsStrings.GetRandomString(12).Length)
    End Sub

End Class
