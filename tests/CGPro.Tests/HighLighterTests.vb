Imports ServersDLL
Imports Xunit

Public Class HighLighterTests

    <Fact>
    Public Sub HighLighterColoursKeywordsStringsAndCommentsFromTheTokenFile()
        ' Keywords and colours come from the sample token file; both lower-case select and
        ' upper-case FROM come out blue.
        Dim oHighLighter As New HighLighter(SampleData.TokenFile)
        Dim sHTML As String = oHighLighter.HighlightScript("-- active ones" & vbCrLf & "select Name FROM Customer WHERE Name = 'Ann' /* note */" & vbCrLf & "AND Balance < 0")
        Assert.StartsWith("<HTML>" & vbCrLf & "<BODY>" & vbCrLf & "<Pre>", sHTML)
        ' A line comment is coloured up to and including its line break, while the block comment's
        ' colour ends at its closing marker.
        Assert.Contains("<FONT COLOR=""Green"">-- active ones" & vbCrLf & "</FONT>", sHTML)
        Assert.Contains("<FONT COLOR=""Blue"">select</FONT> Name <FONT COLOR=""Blue"">FROM</FONT> Customer <FONT COLOR=""Blue"">WHERE</FONT>", sHTML)
        Assert.Contains("<FONT COLOR=""Red"">'Ann'</FONT>", sHTML)
        Assert.Contains("<FONT COLOR=""Green"">/* note */</FONT>", sHTML)
        ' Markup characters of the script stay text.
        Assert.Contains("Balance &lt; 0", sHTML)
        Assert.EndsWith("</Pre></BODY>" & vbCrLf & "</HTML>" & vbCrLf, sHTML)
    End Sub

    <Fact>
    Public Sub HighLighterWithoutItsTokenFileThrowsArgumentException()
        ' A token file path that does not exist is refused when the highlighter is built, not when
        ' a script is highlighted.
        Dim ex As ArgumentException = Assert.Throws(Of ArgumentException)(Function() New HighLighter(SampleData.TokenFile & ".missing"))
        Assert.Equal("Could not locate the supplied token file", ex.Message)
    End Sub

End Class
