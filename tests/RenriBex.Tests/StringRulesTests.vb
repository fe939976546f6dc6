''' <summary>
''' Tests that StringHelper joins a dictionary into delimited key-value text and reads values back
''' by key, and that ToUpperEveryWord capitalises words and collapses spaces.
''' </summary>
Public Class StringRulesTests

    <Fact>
    Public Sub KeyValuePairsWriteAndReadBack()
        Dim sh As New StringHelper
        Dim text = sh.GetStringForKeyValuePairs(New Dictionary(Of String, String) From {{"a", "1"}, {"b", "x=y"}})

        Assert.Equal("a=1;b=x=y", text)
        Assert.Equal("1", sh.GetValueForKey(text, "a"))
        ' Only the first "=" splits key from value, so "x=y" comes back whole.
        Assert.Equal("x=y", sh.GetValueForKey(text, "b"))
        Assert.Equal(String.Empty, sh.GetValueForKey(text, "c"))
        ' A segment without a key-value delimiter makes the whole string unreadable.
        Assert.Equal(String.Empty, sh.GetValueForKey("a=1;junk", "a"))
        ' The third and fourth arguments replace the pair and key-value delimiters.
        Assert.Equal("2", sh.GetValueForKey("a:1|b:2", "b", "|", ":"))
    End Sub

    <Fact>
    Public Sub ToUpperEveryWordCapitalisesEachWordAndDropsExtraSpaces()
        Assert.Equal("A BC Main St", " a  bC main st ".ToUpperEveryWord())
        ' A Nothing string yields an empty string rather than Nothing.
        Assert.Equal(String.Empty, CType(Nothing, String).ToUpperEveryWord())
    End Sub

End Class
