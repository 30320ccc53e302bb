''' <summary>
''' The locality names for the search: "Any" first, then the main localities ending with "United
''' Kingdom", then the other localities in alphabetical order.
''' </summary>
Public Module clsLocalities

    Public ReadOnly Localities As String() = {
        "Any",
        "United States", "Canada", "United Kingdom",
        "Argentina", "Australia", "Austria", "Belgium", "Brazil", "China", "Czech Republic",
        "Denmark", "Finland", "France", "Germany", "Greece", "Hong Kong", "Hungary", "Iceland",
        "India", "Ireland", "Israel", "Italy", "Japan", "Mexico", "Netherlands", "New Zealand",
        "Norway", "Poland", "Portugal", "Russia", "Singapore", "South Africa", "South Korea",
        "Spain", "Sweden", "Switzerland", "Taiwan", "Thailand", "Turkey"}

End Module
