''' <summary>
''' The user's settings, kept in a small XML file in the application-data folder. A missing file
''' or element keeps the default.
''' </summary>
Public Module clsSettings

    Public UseTitleCase As Boolean = False
    Public HideLocalityID As Boolean = False
    Public JolieAddress As String = "http://localhost:8081/"
    Public UpdateAddress As String = "https://downloads.example/version.txt"
    ''' <summary>
    ''' Load and Save read this path each time they run, so assigning it first redirects both.
    ''' </summary>
    Public SettingsFile As String = IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.ApplicationData), "DpComparison", "Settings.xml")

    Public Sub Load()

        Dim doc As XElement

        Try
            ' Without a file, every setting keeps whatever value it already holds.
            If Not IO.File.Exists(SettingsFile) Then Return
            doc = XElement.Load(SettingsFile)
            ' ReadSetting works on text, so the Boolean default goes in as text and the answer is
            ' converted back; Save writes "true" or "false", which converts cleanly, while other
            ' text throws into the catch below.
            UseTitleCase = ReadSetting(doc, "UseTitleCase", UseTitleCase)
            HideLocalityID = ReadSetting(doc, "HideLocalityID", HideLocalityID)
            JolieAddress = ReadSetting(doc, "JolieAddress", JolieAddress)
            UpdateAddress = ReadSetting(doc, "UpdateAddress", UpdateAddress)

        Catch ex As Exception
            ' A failure is shown, not thrown, and settings read before it keep their newly loaded
            ' values.
            ShowError(ex)
        End Try

    End Sub

    Public Sub Save()

        Try
            ' The folder may not exist on the first save; CreateDirectory does nothing when it
            ' does.
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(SettingsFile))
            Dim doc As XElement =
                <Settings>
                    <UseTitleCase><%= UseTitleCase %></UseTitleCase>
                    <HideLocalityID><%= HideLocalityID %></HideLocalityID>
                    <JolieAddress><%= JolieAddress %></JolieAddress>
                    <UpdateAddress><%= UpdateAddress %></UpdateAddress>
                </Settings>
            doc.Save(SettingsFile)

        Catch ex As Exception
            ShowError(ex)
        End Try

    End Sub

    Private Function ReadSetting(doc As XElement, Name As String, DefaultValue As String) As String

        Dim Setting As XElement = doc.Element(Name)

        ' Only a missing element gives the default; a present one always wins.
        If Setting Is Nothing Then Return DefaultValue
        Return Setting.Value

    End Function

End Module
