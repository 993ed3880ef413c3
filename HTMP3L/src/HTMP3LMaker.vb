' Walks an MP3 folder tree into an in-memory tree of link sections and writes it out as an
' index.html page inside that folder. MakeHTML refuses reentry through a tri-state flag, then
' SubMakeHTML runs ProcessDir recursively to fill MainSection and MP3Count, writes the head and
' CSS, and lets WriteInitials and WriteAllLists emit the jump line and the lists. Break only
' changes the flag, which the walk and the writers poll. The Finally in MakeHTML clears all
' per-run state so the same instance can run again.
Imports System.Runtime.CompilerServices

Public Class HTMP3LMaker
    Private Initials() As String
    Private Listability As InputScheme
    Private MainSection As MemLinkSection
    Private MP3Count As Integer
    Private PurgerList As PhrasePurgerList
    ''' <summary>
    ''' False means idle, True means running, and UseDefault means a Break was requested.
    ''' </summary>
    Private Running As TriState
    Private SW As System.IO.StreamWriter
    Private Shared ReadOnly Generator As String = New Reflection.AssemblyInfoReader().TitleWithVersion
    Private ReadOnly TPC As New TreeProgressCalculator
    Private MyOptions As New HTMLOptionSet()

    Public Sub Break()
        ' Only a running job is marked; on an idle maker the call does nothing, so it cannot
        ' cancel a run started afterwards.
        SyncLock Me
            If Running = TriState.True Then Running = TriState.UseDefault
        End SyncLock
    End Sub

    Public Function MakeHTML(ByVal MP3DirPath As String, ByVal Listability As InputScheme) As String
        ' Parameters:
        ' MP3DirPath: Filesystem path to search
        ' Listability: Limits the tracks to be listed

        ' Returns: either the absolute path of the generated file
        ' or Nothing when the action was
        ' aborted by a call for Break().

        SyncLock Me
            ' TriState converts to Boolean as nonzero, so both True and UseDefault count as
            ' started: a run that was asked to break is still refused until its Finally resets the
            ' flag.
            If Running Then Throw New InvalidOperationException("HTM(P3)LMaker already started.")
            Running = TriState.True
        End SyncLock

        Me.Listability = Listability
        ' A fresh list per run; ProcessDir appends each subfolder name while inside it, and every
        ' TrackList built meanwhile is given this list.
        PurgerList = New PhrasePurgerList

        Try
            Return SubMakeHTML(MP3DirPath)
        Finally
            ' Runs on success, abort and exception alike; MP3Count = Nothing sets it to 0, and the
            ' writer is closed here if an exception left it open.
            Initials = Nothing
            MainSection = Nothing
            MP3Count = Nothing
            PurgerList = Nothing
            If SW IsNot Nothing Then SW.Close()
            SW = Nothing
            TPC.Reset()

            SyncLock Me
                Running = TriState.False
            End SyncLock

        End Try
    End Function

    ''' <summary>
    ''' Builds this folder's section from its matching files, then recurses depth-first into each
    ''' subfolder and attaches the compacted child sections through Lead; Section is ByRef so the
    ''' caller receives the new section. HalfPath is the slash-separated relative path: the root
    ''' gets an empty one, subfolder A gets 'A', and A's subfolder B gets 'A/B'.
    ''' </summary>
    Private Sub ProcessDir(ByVal Dir As System.IO.DirectoryInfo, ByVal HalfPath As String, ByVal Degree As Integer, ByRef Section As MemLinkSection)
        Section = ProcessFiles(Dir.GetFiles(Listability.SearchPattern), HalfPath)
        If HalfPath.Length > 0 Then HalfPath &= "/"
        Dim Subdirs() As System.IO.DirectoryInfo = Dir.GetDirectories, SDN As Integer = Subdirs.Length
        Dim SD As System.IO.DirectoryInfo, SDName, NewHalfPath As String
        Dim SubSect As MemLinkSection
        If SDN > 0 Then
            ' Subfolders are registered as to-do work at this depth before descending, and each is
            ' marked done after it returns, which is what Progress measures.
            TPC.AddToDo(Degree, SDN)
            For Each SD In Subdirs
                SDName = SD.Name
                PurgerList.Append(SDName)
                NewHalfPath = HalfPath & SDName
                ProcessDir(SD, NewHalfPath, Degree + 1, SubSect)
                SubSect = SubSect.CompactEquivalent
                If SubSect IsNot Nothing Then Section.Lead(SubSect)
                TPC.AddDone(Degree)
                ' Checked after each finished subfolder; every level of the recursion exits the
                ' same way, so a Break unwinds the whole walk.
                If Running <> TriState.True Then Exit For

                PurgerList.Unappend()
            Next
        End If
    End Sub

    Private Function ProcessFiles(ByVal Files() As System.IO.FileInfo, ByVal HalfPath As String) As MemLinkSection
        Dim Section As New MemLinkSection(HalfPath, New TrackList(Files, PurgerList, Listability))
        ' Counts every file that matched the search pattern, including ones TrackList skips
        ' because the scheme gives them no href.
        MP3Count += Files.Length
        Return Section
    End Function

    Public ReadOnly Property Progress() As Integer
        Get
            ' Scales the calculator's fraction to a percentage, e.g. 0.375 becomes 38 after CInt's
            ' rounding.
            Return CInt(TPC.Progress * 100)
        End Get
    End Property

    Private Function SubMakeHTML(ByVal MP3DirPath As String) As String
        Dim StartTime As Date = Now
        ' The page uses a set built from MyOptions at the start; assigning Options during the run
        ' swaps MyOptions and does not touch this set.
        Dim HTMLOptions As New HTMLOptionSet(MyOptions)

        ' Process the disc folders; gather file names:
        Dim MusicDir As New System.IO.DirectoryInfo(MP3DirPath)
        ProcessDir(MusicDir, "", 0, MainSection)

        ' Start writing output file:
        If Running <> TriState.True Then Return Nothing

        Dim MyTitle As String = Listability.GetTitle(MP3DirPath)
        Dim mainfile As New System.IO.FileInfo(MP3DirPath & "\index.html")
        SW = mainfile.CreateText()
        Dim TimeStamp As String = ISO8601TimeStamp(Now)
        Write2HTML( _
                "<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01//EN""" & vbCrLf & _
                "   ""http://www.w3.org/TR/html4/strict.dtd"">" & vbCrLf & _
                "<HTML>" & vbCrLf & _
                "<HEAD>" & vbCrLf & _
                "<META http-equiv=""Content-Type"" content=""text/html; charset=UTF-8"">" & vbCrLf & _
                "<META name=""generator"" content=""" & Generator & """>" & vbCrLf & _
                "<META name=""date"" content=""" & TimeStamp & """>" & vbCrLf & _
                "<STYLE type=""text/css"">" & vbCrLf & _
                "<!--" & vbCrLf & _
                "H1 { text-align:center }")

        Dim htmlc As HTMLColor = HTMLOptions.BackgroundColor
        If Not htmlc.IsDefault Then Write2HTML("BODY { background-color:#" & htmlc.ToString & " }")

        htmlc = HTMLOptions.TextColor
        If Not htmlc.IsDefault Then
            Dim AllText As String = "H1, P"
            ' The colour rule names only elements the page will contain: H3 and LI need tracks, H4
            ' only appears with sub-discs. With no tracks the rule is just 'H1, P { color:#... }'.
            If MP3Count > 0 Then
                AllText &= ", H3, LI"
                If MainSection.AnySubDiscs Then AllText &= ", H4"
            End If
            Write2HTML(AllText & " { color:#" & htmlc.ToString & " }")
        End If

        If MP3Count > 0 Then
            Dim htmTextDeco As HTMLLinkTextDeco = HTMLOptions.LinkTextDeco
            If Not htmTextDeco.IsDefault Then Write2HTML("A[href] { text-decoration:" & htmTextDeco.ToString & " }")

            Dim AnchTypeNames() As String = {"link", "visited", "hover", "active"} : Dim ATNN As Integer = AnchTypeNames.Length - 1
            For ATN As Integer = 0 To ATNN
                ' Relies on the four link colour IDs following LinkColor in the same order as
                ' AnchTypeNames; for ATN = 2 the ID is LinkColor + 2, written as the A:hover rule.
                htmlc = HTMLOptions(CType(HTMLOptionID.LinkColor + ATN, HTMLOptionID))
                If Not htmlc.IsDefault Then Write2HTML("A:" & AnchTypeNames(ATN) & " { color:#" & htmlc.ToString & " }")
            Next
        End If
        Write2HTML( _
                "-->" & vbCrLf & _
                "</STYLE>" & vbCrLf & _
                "<TITLE>" & MyTitle & "</TITLE>" & vbCrLf & _
                "</HEAD>" & vbCrLf & _
                "<BODY>" & vbCrLf & _
                "<H1>" & MyTitle & "</H1>")

        ' WriteInitials must run first because it fills Initials, which WriteAllLists reads to
        ' decide on anchors.
        WriteInitials()
        Write2HTML("<HR>")
        WriteAllLists()

        ' An abort during the lists closes and deletes the unfinished page and returns Nothing
        ' instead of a path.
        If Running <> TriState.True Then
            SW.Close()
            mainfile.Delete()
            Return Nothing
        End If
        Write2HTML("<HR>" & _
                "<P>Generated by " & Generator & " on " & TimeStamp & "<BR>" & vbCrLf & _
                Listability.GetCountReport(MP3Count, MainSection.Count) & "<BR>" & vbCrLf & _
            "Processing time: " & TimeSpanString(Now.Subtract(StartTime)) & "</P>" & vbCrLf & _
            "</BODY>" & vbCrLf & _
            "</HTML>")
        SW.Close()
        Return mainfile.FullName
    End Function

    Private Sub Write2HTML(ByVal Str As String)
        SW.WriteLine(Str)
    End Sub

    Private Sub WriteAllLists()
        If MainSection.Count = 0 Then
            Write2HTML("<P><I>(Nothing to list)</I></P>")
            Return
        End If

        Dim AnchorNames As AnchorNameProvider
        ' Anchors are written only when WriteInitials produced a Go To line, that is with two or
        ' more initials.
        If Initials.GetLength(0) >= 2 Then AnchorNames = New AnchorNameProvider

        For Each Section As MemLinkSection In MainSection
            If Running <> TriState.True Then Return

            Dim HTML_Path As String = Section.Path, AnchorPre, AnchorPost As String
            Dim Htmlized As String
            If HTML_Path.Length = 0 Then
                Htmlized = "<I>(root)</I>" : HTML_Path = Nothing
            Else
                AnchorPre = vbNullString : AnchorPost = AnchorPre : Htmlized = StrWork.HTMLize(HTML_Path)
                ' With half hrefs each link is prefixed by the escaped section path plus '/', e.g.
                ' 'A/B/'; otherwise the track href is used alone.
                If Listability.UsingHalfHrefs Then HTML_Path = Htmlized & "/" Else HTML_Path = Nothing
                Dim Initial As String
                If AnchorNames IsNot Nothing AndAlso Section.GetNewInitial(Initial) Then
                    AnchorPre = "<A name=" & AnchorNames.GetAnchorName(Initial) & ">" : AnchorPost = "</A>"
                End If
            End If
            Write2HTML("<H3>" & AnchorPre & Htmlized & AnchorPost & "</H3>")

            ' Each disc gets its own heading and ordered list; numbered links without a disc
            ' follow as an ordered list and loose links as an unordered one.
            Dim Discs As ICollection = Section.GetDiscs
            If Discs IsNot Nothing Then
                Dim Disc As MemLinkDisc
                For Each Disc In Discs
                    Write2HTML("<H4>Disc " & Disc.Number & "</H4>")
                    WriteList(Disc.GetEnumerator, HTML_Path, "O"c)
                Next
            End If

            WriteList(Section.EnumerateDisclessNumberedLinks, HTML_Path, "O"c)
            WriteList(Section.EnumerateLooseLinks, HTML_Path, "U"c)
        Next
    End Sub

    Private Sub WriteInitials()
        Initials = MainSection.GetInitials
        Dim InitN As Integer = Initials.Length, i As Integer
        ' With fewer than two initials no Go To line is written, but Initials stays set for
        ' WriteAllLists.
        If InitN < 2 Then Return

        Dim AnchorNames As New AnchorNameProvider
        Write2HTML("<P><B>Go To:")
        For i = 0 To InitN - 1
            Dim Initial As String = Initials(i)
            Write2HTML(" <A href=""#" & AnchorNames.GetAnchorName(Initial) & """>" & StrWork.HTMLize(Initial) & "</A>")
        Next
        Write2HTML("</B></P>")
    End Sub

    Private Sub WriteList(ByVal MP3s As IEnumerator, ByVal HTML_Path As String, ByVal Prefix As Char)
        ' A Nothing enumerator writes no list at all, not even empty tags; Prefix 'O' or 'U'
        ' selects OL or UL.
        If MP3s Is Nothing Then Return

        Write2HTML("<" & Prefix & "L>")
        While MP3s.MoveNext
            WriteListEntry(HTML_Path, CType(MP3s.Current, MemLink))
        End While
        Write2HTML("</" & Prefix & "L>")
    End Sub

    Private Sub WriteListEntry(ByVal HTML_Path As String, ByVal MemLink As MemLink)
        Dim htmlHref As String = MemLink.Href
        If htmlHref Is Nothing Then
            Write2HTML("<LI><I>(missing track)</I>")
            Return
        End If

        Dim htmlTitle As String = MemLink.Title
        If htmlTitle.Length > 0 Then
            htmlTitle = StrWork.HTMLize(htmlTitle)
        Else
            htmlTitle = "<I>(track)</I>"
        End If
        ' A Nothing HTML_Path concatenates as an empty string, leaving the bare escaped href.
        Write2HTML("<LI><A href=""" & HTML_Path & StrWork.HTMLize(htmlHref) & """>" & htmlTitle & "</A>")
    End Sub

    Public Property Options() As HTMLOptionSet
        Get
            Return MyOptions
        End Get
        Set(ByVal Value As HTMLOptionSet)
            If Value Is Nothing Then Throw New ArgumentNullException
            MyOptions = Value
        End Set
    End Property
End Class
