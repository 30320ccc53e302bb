' Stand-in for the HTTPJolie server, which can't be had here: a small local HTTP service that
' answers DpComparison's "titles" and "xml" requests from the profile XML files in Profiles/, and
' the update address's path (version.txt) with the version text shipped beside it.
' Start: HttpJolie [address], by default http://localhost:8081/ as in DpComparison's settings.
Module Program

    ReadOnly ListFields As String() = {"ID", "Title", "OriginalTitle", "ProductionYear", "ID_LocalityDesc", "Rating", "Released"}

    Sub Main(args As String())

        Dim Address As String = If(args.Length > 0, args(0), "http://localhost:8081/")
        Dim Folder As String = AppDomain.CurrentDomain.BaseDirectory
        Dim Profiles As List(Of XElement) = IO.Directory.GetFiles(IO.Path.Combine(Folder, "Profiles"), "*.xml").Select(Function(f) XElement.Load(f)).ToList
        Dim Listener As New Net.HttpListener

        Listener.Prefixes.Add(Address)
        Listener.Start()
        Console.WriteLine($"HttpJolie stand-in serving {Profiles.Count} profiles on {Address}")
        Do
            Dim Context As Net.HttpListenerContext = Listener.GetContext()
            ' The query's values come in double quotes.
            Dim Value = Function(Name As String) If(Context.Request.QueryString(Name), String.Empty).Trim(""""c)
            Dim Body As String = Nothing

            If Context.Request.Url.AbsolutePath.EndsWith("/version.txt") Then
                Body = IO.File.ReadAllText(IO.Path.Combine(Folder, "version.txt")).Trim
            ElseIf Value("cmd") = "titles" Then
                Dim Search As String = Value("search")
                Dim Locality As String = Value("loc")
                Dim Within As Boolean = Value("within").ToLower = "true"
                Dim Original As Boolean = Value("original").ToLower = "true"
                Dim Matches = Profiles.Where(Function(p) (Locality = "All" OrElse p.<ID_LocalityDesc>.Value = Locality) AndAlso
                    (TitleMatches(p.<Title>.Value, Search, Within) OrElse (Original AndAlso TitleMatches(p.<OriginalTitle>.Value, Search, Within))))
                Body = New XElement("Titles", From p In Matches Select New XElement("DVD", From Name In ListFields Select p.Element(Name))).ToString
            ElseIf Value("cmd") = "xml" Then
                Body = Profiles.Where(Function(p) p.<ID>.Value = Value("pid")).Select(Function(p) p.ToString).FirstOrDefault
            End If
            If Body Is Nothing Then
                Context.Response.StatusCode = 404
                Body = "Not found"
            End If
            Console.WriteLine($"{Context.Response.StatusCode} {Context.Request.RawUrl}")
            Dim Bytes As Byte() = Text.Encoding.UTF8.GetBytes(Body)
            Context.Response.OutputStream.Write(Bytes, 0, Bytes.Length)
            Context.Response.Close()
        Loop

    End Sub

    ''' <summary>A title matches when it starts with Search, or holds it anywhere when Within is set.</summary>
    Function TitleMatches(Title As String, Search As String, Within As Boolean) As Boolean

        If Title Is Nothing Then Return False
        If Within Then Return Title.IndexOf(Search, StringComparison.OrdinalIgnoreCase) >= 0
        Return Title.StartsWith(Search, StringComparison.OrdinalIgnoreCase)

    End Function

End Module
