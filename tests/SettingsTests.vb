''' <summary>
''' Exercises the settings round trip through a temporary file and CheckUpdate against one-shot
''' local listeners, with module state set directly before each call.
''' </summary>
Public Class SettingsTests

    <Fact>
    Public Sub SaveThenLoad_GivesBackChangedValues()
        ' The random folder does not exist yet, so Save has to create it.
        SettingsFile = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName(), "Settings.xml")
        UseTitleCase = True
        HideLocalityID = True
        JolieAddress = "http://localhost:9999/"
        Save()
        ' Values are changed after saving so the asserts pass only if Load reads them back from
        ' the file.
        UseTitleCase = False
        HideLocalityID = False
        JolieAddress = String.Empty

        Load()

        Assert.True(UseTitleCase)
        Assert.True(HideLocalityID)
        Assert.Equal("http://localhost:9999/", JolieAddress)
    End Sub

    <Fact>
    Public Sub Load_MissingElementKeepsValue()
        ' The file holds only HideLocalityID, so JolieAddress has no element and must keep its
        ' value.
        SettingsFile = IO.Path.GetTempFileName()
        IO.File.WriteAllText(SettingsFile, "<Settings><HideLocalityID>true</HideLocalityID></Settings>")
        JolieAddress = "http://localhost:8081/"

        Load()

        Assert.True(HideLocalityID)
        Assert.Equal("http://localhost:8081/", JolieAddress)
    End Sub

    <Fact>
    Public Sub CheckUpdate_GivesOnlyNewerVersion()
        ' Each pair is the served text and the expected result; Trim removes the trailing line
        ' feed before parsing.
        For Each Answer As String() In {({"999.0.0" & vbLf, "999.0.0"}), ({"0.0.1", String.Empty})}
            Dim Address As String = FreeAddress()
            AnswerOnce(Address, Answer(0))
            UpdateAddress = Address & "version.txt"
            Assert.Equal(Answer(1), CheckUpdate())
        Next

        ' No listener on this port, so the download fails and the catch gives String.Empty.
        UpdateAddress = FreeAddress() & "version.txt"
        Assert.Equal(String.Empty, CheckUpdate())
    End Sub

End Class
