''' <summary>
''' Feeds Parse hand-built titles answers to check ordering, field reading, release-date handling
''' and the throw on malformed XML.
''' </summary>
Public Class ParserTests

    ''' <summary>
    ''' {5} is the whole Released element, so a case can give a date, an empty element or none.
    ''' </summary>
    Private Const Edition As String = "<DVD><ID>{0}</ID><Title>{1}</Title><OriginalTitle>{2}</OriginalTitle><ProductionYear>{3}</ProductionYear><ID_LocalityDesc>{4}</ID_LocalityDesc><Rating>PG</Rating>{5}</DVD>"

    <Fact>
    Public Sub Parse_SortsByTitleAndKeepsEditionsOfOneTitle()
        ' Both Alien editions have keys "Alien", a tab and their ID, so Add accepts both; they
        ' sort before "Zulu", which therefore ends up at index 2.
        Dim Titles = Parse("<Titles>" &
            String.Format(Edition, "5012345678900", "Zulu", "", "1964", "United Kingdom", "<Released>2002-06-03</Released>") &
            String.Format(Edition, "012345678905", "Alien", "Alien", "1979", "United States", "<Released>1999-10-26</Released>") &
            String.Format(Edition, "012345678906.2", "Alien", "", "1979", "Canada", "<Released></Released>") &
            "</Titles>")

        Assert.Equal({"Alien", "Alien", "Zulu"}, Titles.Values.Select(Function(t) t.Title))
        Dim Zulu As TitleEntry = Titles.Values(2)
        Assert.Equal("5012345678900", Zulu.ProfileID)
        Assert.Equal(1964, Zulu.ProdYear)
        Assert.Equal("United Kingdom", Zulu.Locality)
        Assert.Equal("PG", Zulu.Rating)
        Assert.Equal(New Date(2002, 6, 3), Zulu.ReleaseDate)
        Dim Canada As TitleEntry = Titles.Values.Single(Function(t) t.ProfileID = "012345678906.2")
        ' The empty Released leaves Date.MinValue, which any early date bound catches.
        Assert.True(Canada.ReleaseDate <= New Date(1900, 1, 1))
    End Sub

    <Fact>
    Public Sub Parse_NoMatchGivesEmptyListAndMalformedThrows()
        Assert.Empty(Parse("<Titles/>"))
        ' The missing closing tag makes LoadXml throw before any entry is built.
        Assert.Throws(Of Xml.XmlException)(Function() Parse("<Titles>"))
    End Sub

End Class
