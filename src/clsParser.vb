''' <summary>
''' Reads HTTPJolie's titles answer: &lt;Titles&gt; holding one &lt;DVD&gt; element per edition.
''' </summary>
Public Module clsParser

    ''' <summary>
    ''' One entry per DVD element, keyed by title and then ID, so the list is in alphabetical order
    ''' and two editions never share a key. A malformed answer throws to the caller.
    ''' </summary>
    Public Function Parse(RawData As String) As SortedList(Of String, TitleEntry)

        Dim Result As New SortedList(Of String, TitleEntry)
        Dim doc As New Xml.XmlDocument
        Dim Released As Xml.XmlNode

        doc.LoadXml(RawData)
        For Each DVDNode As Xml.XmlNode In doc.SelectNodes("Titles/DVD")
            Dim Entry As New TitleEntry
            Entry.ProfileID = DVDNode.SelectSingleNode("ID").InnerText
            Entry.Title = DVDNode.SelectSingleNode("Title").InnerText
            Entry.OriginalTitle = DVDNode.SelectSingleNode("OriginalTitle").InnerText
            Entry.ProdYear = Val(DVDNode.SelectSingleNode("ProductionYear").InnerText)
            Entry.Locality = DVDNode.SelectSingleNode("ID_LocalityDesc").InnerText
            Entry.Rating = DVDNode.SelectSingleNode("Rating").InnerText
            ' A missing or empty Released leaves Date.MinValue, which ucList shows as "?".
            Released = DVDNode.SelectSingleNode("Released")
            If Released IsNot Nothing AndAlso Released.InnerText <> String.Empty Then
                Entry.ReleaseDate = Date.ParseExact(Released.InnerText, "yyyy-MM-dd", Globalization.CultureInfo.InvariantCulture)
            End If
            Result.Add($"{Entry.Title}{vbTab}{Entry.ProfileID}", Entry)
        Next

        Return Result

    End Function

End Module
