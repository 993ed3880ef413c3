''' <summary>
''' Track and disc numbers and titles, as TrackList works them out for the files of one folder.
''' </summary>
Public Class TrackTests
    Implements IDisposable

    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "HTMP3L" & Guid.NewGuid().ToString("N"))

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub

    ''' <summary>
    ''' Lists the files, read in the order given, as "number|title", the folder name giving the phrases.
    ''' </summary>
    Private Function Listed(ByVal Folder As String, ByVal Listability As InputScheme, ByVal ParamArray Names() As String) As String()
        Dim Dir = Path.Combine(Root, Folder)
        For Each Name In Names
            JobTests.Put(Dir, Name)
        Next
        Dim Phrases As New PhrasePurgerList
        Phrases.Append(Folder)
        Dim Tracks As New TrackList(Names.Select(Function(Name) New FileInfo(Path.Combine(Dir, Name))).ToArray(), Phrases, Listability)
        Dim Result(Names.Length - 1) As String
        For Each Track As TrackInfo In Tracks
            Result(Array.IndexOf(Names, Track.Href)) = Track.Number.ToString() & "|" & Track.Title
        Next
        Return Result
    End Function

    <Fact>
    Public Sub NumberPatternsAndFolderPhrasesAreCutFromTitles()
        Assert.Equal({"01|One", "02|Two", "03|Three", "04|Four", "05|Five", "06|Six_Title", "|Seven"},
            Listed("Abba - Gold", InputScheme.MP3Scheme, "01 - One.MP3", "02) Two.MP3", "(03) - Three.MP3",
                "04. Four.MP3", "Abba - 05 - Five.MP3", "Gold_-_06_-_Six_Title.MP3", "ABBA - Seven.MP3"))
        Assert.Equal({"01|Ace", "02|Spades"}, Listed("Motörhead", InputScheme.MP3Scheme, "Motoerhead - 01 - Ace.MP3", "MOTORHEAD - 02 - Spades.MP3"))
        Assert.Equal({"|Around", "|Otherside"}, Listed("RHCP", InputScheme.MP3Scheme, "Red Hot Chili Peppers - Around.MP3", "RHCP - Otherside.MP3"))
        Assert.Equal({"|Around"}, Listed("Red Hot Chili Peppers", InputScheme.MP3Scheme, "RHCP - Around.MP3"))
    End Sub

    <Fact>
    Public Sub ShortcutsAndDuplicateNumbersStayUnnumbered()
        Dim Shortcut As New TrackInfo("01 - One.URL", "http://example.com/", New PhrasePurgerList, InputScheme.IEShortcutScheme.PurgingNumbers)
        Assert.Equal("dead|01 - One", Shortcut.Number.ToString() & "|" & Shortcut.Title)
        Dim Tracks = Listed("Dup", InputScheme.MP3Scheme, "01 - One.MP3", "01 - Again.MP3")
        Assert.Equal(1, Tracks.Count(Function(t) t.StartsWith("01|")))
        Assert.Equal(1, Tracks.Count(Function(t) t.StartsWith("dead|")))
    End Sub

    <Fact>
    Public Sub HalfDividedPhrasesAreCutOnlyWhereEveryTrackHasThem()
        ' Plan 1 cuts the shared phrase, then plan 2 takes the numbers that all tracks show alike.
        Assert.Equal({"05|Bohemian", "06|Other"}, Listed("Queen", InputScheme.MP3Scheme, "Queen 05 Bohemian.MP3", "Queen 06 Other.MP3"))
        Assert.Equal({"|Gold Song", "|Y Song"}, Listed("Gold - Y", InputScheme.MP3Scheme, "Gold Song.MP3", "Y Song.MP3"))
        ' A track that already lost the phrase at a full division is left as it is.
        Assert.Equal({"|Gold Song", "|Song"}, Listed("Abba - Gold", InputScheme.MP3Scheme, "Abba - Gold Song.MP3", "Abba Song.MP3"))
        ' Plan 2 takes no number unless every unnumbered track shows one in the same form.
        Assert.Equal({"|05 Five", "|Live"}, Listed("X", InputScheme.MP3Scheme, "05 Five.MP3", "Live.MP3"))
    End Sub

    <Fact>
    Public Sub DiscNumbersNeedTwoDiscs()
        Assert.Equal({"101|One", "102|Two", "201|Three"}, Listed("Box", InputScheme.MP3Scheme, "101 - One.MP3", "102 - Two.MP3", "201 - Three.MP3"))
        Assert.Equal({"|101 - One", "|102 - Two"}, Listed("Single", InputScheme.MP3Scheme, "101 - One.MP3", "102 - Two.MP3"))
    End Sub
End Class
