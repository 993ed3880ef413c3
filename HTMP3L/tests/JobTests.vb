Imports System.Threading
Imports Microsoft.Win32

''' <summary>
''' One test for each job, run through the program's own classes on a folder tree made in a
''' temporary folder.
''' </summary>
Public Class JobTests
    Implements IDisposable

    ''' <summary>
    ''' Each test gets its own folder name under the temp path, since xUnit builds a new instance
    ''' per test. The folder is only created by the first Put, and Dispose removes it.
    ''' </summary>
    Private ReadOnly Root As String = Path.Combine(Path.GetTempPath(), "HTMP3L" & Guid.NewGuid().ToString("N"))

    ''' <summary>
    ''' Shared so TrackTests can fill its own folders. A Name with "/" makes subfolders, because any
    ''' missing parent directories are created first. Without Content the file is empty, which is
    ''' enough for tests that only look at names.
    ''' </summary>
    Friend Shared Sub Put(ByVal Root As String, ByVal Name As String, Optional ByVal Content As String = "")
        Dim FilePath = Path.Combine(Root, Name)
        Directory.CreateDirectory(Path.GetDirectoryName(FilePath))
        File.WriteAllText(FilePath, Content)
    End Sub

    ''' <summary>
    ''' A tree big enough that a run lasts well beyond the next few calls of a test.
    ''' </summary>
    Private Sub PutFolders()
        ' Makes 200 folders with one track each, so a run has enough sections to still be going
        ' when the test acts on it.
        For i = 1 To 200
            Put(Root, "Folder " & i & "/01 - Track.MP3")
        Next
    End Sub

    ''' <summary>
    ''' MakeHTML returns the path of the page it wrote. Carriage returns are stripped so the
    ''' expected text can join lines with vbLf alone. Passing a Maker lets a test change its Options
    ''' between two pages.
    ''' </summary>
    Private Function Page(ByVal Listability As InputScheme, Optional ByVal Maker As HTMP3LMaker = Nothing) As String
        If Maker Is Nothing Then Maker = New HTMP3LMaker
        Return File.ReadAllText(Maker.MakeHTML(Root, Listability)).Replace(vbCr, "")
    End Function

    ''' <summary>
    ''' The callback fills the two slots later, on the run's side: slot 0 gets the page name and
    ''' slot 1 gets the error text. The caller must wait on Done before reading the array, because
    ''' Set comes only after both writes.
    ''' </summary>
    Private Function StartAsync(ByVal Maker As AsyncHTMP3LMaker, ByVal Done As ManualResetEvent) As String()
        Dim Result(1) As String
        Maker.MakeHTML(Sub(HTMLFileName, e)
                           Result(0) = HTMLFileName
                           If e IsNot Nothing Then Result(1) = e.ToString()
                           Done.Set()
                       End Sub, Root, InputScheme.MP3Scheme)
        Return Result
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        If Directory.Exists(Root) Then Directory.Delete(Root, True)
    End Sub

    <Fact>
    Public Sub Mp3GalleryListsSectionsWithNumberedAndLooseTracks()
        Put(Root, "Abba - Gold/01 - Dancing Queen.MP3")
        Put(Root, "Abba - Gold/02 - Abba - Knowing Me.MP3")
        Put(Root, "Abba - Gold/Bonus.MP3")
        Put(Root, "Queen/Queen - Live.MP3")
        Dim Html = Page(InputScheme.MP3Scheme)
        Assert.Contains("<TITLE>MP3 gallery of " & Root & "</TITLE>", Html)
        Assert.Contains("<P><B>Go To:" & vbLf & " <A href=""#A"">A</A>" & vbLf & " <A href=""#Q"">Q</A>" & vbLf & "</B></P>", Html)
        Assert.Contains("<H3><A name=A>Abba - Gold</A></H3>" & vbLf & "<OL>" & vbLf &
            "<LI><A href=""Abba - Gold/01 - Dancing Queen.MP3"">Dancing Queen</A>" & vbLf &
            "<LI><A href=""Abba - Gold/02 - Abba - Knowing Me.MP3"">Knowing Me</A>" & vbLf & "</OL>" & vbLf &
            "<UL>" & vbLf & "<LI><A href=""Abba - Gold/Bonus.MP3"">Bonus</A>" & vbLf & "</UL>" & vbLf &
            "<H3><A name=Q>Queen</A></H3>" & vbLf & "<UL>" & vbLf & "<LI><A href=""Queen/Queen - Live.MP3"">Live</A>", Html)
        Assert.Contains("4 MP3 files listed in 2 sections", Html)
    End Sub

    <Fact>
    Public Sub InternetLinksAreListedByTheirUrls()
        ' The URL is read with or without quotes. Under the shortcut scheme the .MP3 file is not
        ' listed. Files at the top level fall under "(root)", and "01 - Two" keeps its number in
        ' the title.
        Put(Root, "Site One.URL", "[InternetShortcut]" & vbCrLf & "URL=http://example.com/one" & vbCrLf)
        Put(Root, "01 - Two.URL", "[InternetShortcut]" & vbCrLf & "URL=""http://example.com/two""" & vbCrLf)
        Put(Root, "Three.MP3")
        Dim Html = Page(InputScheme.IEShortcutScheme)
        Assert.Contains("<H1>Internet links of " & Root & "</H1>", Html)
        Assert.Contains("<H3><I>(root)</I></H3>" & vbLf & "<UL>" & vbLf &
            "<LI><A href=""http://example.com/two"">01 - Two</A>" & vbLf &
            "<LI><A href=""http://example.com/one"">Site One</A>" & vbLf & "</UL>", Html)
        Assert.Contains("2 Internet links listed in 1 section", Html)
    End Sub

    <Fact>
    Public Sub BreakDuringARunWritesNoPage()
        PutFolders()
        Dim Maker As New AsyncHTMP3LMaker, Done As New ManualResetEvent(False)
        Dim Result = StartAsync(Maker, Done)
        ' Break is called over and over until the callback comes, so one call lands during the run
        ' whatever the timing. WaitOne(0) only polls.
        Do
            Maker.Break()
        Loop Until Done.WaitOne(0)
        ' A broken run calls back with neither a page name nor an error, and leaves no index.html.
        Assert.Equal({Nothing, Nothing}, Result)
        Assert.False(File.Exists(Path.Combine(Root, "index.html")))
    End Sub

    <Fact>
    Public Sub HtmlOptionsAppearInTheStyleBlock()
        Put(Root, "01 - One.MP3")
        Dim Maker As New HTMP3LMaker
        ' With default options the style block holds only the centred H1 rule.
        Assert.Contains("<!--" & vbLf & "H1 { text-align:center }" & vbLf & "-->", Page(InputScheme.MP3Scheme, Maker))
        With Maker.Options
            ' Colours are given as ARGB with full alpha, but the style shows only the six RGB
            ' digits, so &HFF000080 prints as #000080.
            .BackgroundColor = HTMLColor.FromInt32(&HFF000080)
            .TextColor = HTMLColor.FromInt32(&HFFFFFFFF)
            .HoverLinkColor = HTMLColor.FromInt32(&HFFFF0000)
            .LinkTextDeco = HTMLLinkTextDeco.None
        End With
        Assert.Contains("H1 { text-align:center }" & vbLf & "BODY { background-color:#000080 }" & vbLf &
            "H1, P, H3, LI { color:#FFFFFF }" & vbLf & "A[href] { text-decoration:none }" & vbLf &
            "A:hover { color:#FF0000 }" & vbLf & "-->", Page(InputScheme.MP3Scheme, Maker))
    End Sub

    <Fact>
    Public Sub SettingsAreKeptBetweenRuns()
        ' Under a test runner the settings key is named after the runner's assembly.
        Dim Info As New Reflection.AssemblyInfoReader
        ' The key is rebuilt here so the Finally block can delete what the Dialog saved.
        Dim KeyPath = "Software\" & Info.Company & "\" & Info.Title
        Try
            Using First As New Dialog
                First.Show()
                ' A first run, with nothing saved, lists MP3 files from the window.
                Put(Root, "01 - One.MP3")
                Dim Box = CType(First.Controls("RootDirBox"), ComboBox), Action = First.Controls("ActionButton")
                Box.Text = Root
                CType(First.Controls("OpenBox"), CheckBox).Checked = False
                CType(Action, Button).PerformClick()
                ' Waits up to five seconds for the button caption to return to "&Start", which
                ' marks the end of the run.
                Dim Deadline = DateTime.Now.AddSeconds(5)
                Do
                    Thread.Sleep(10)
                Loop Until Action.Text = "&Start" OrElse DateTime.Now > Deadline
                Assert.Equal("&Start", Action.Text)
                Assert.Contains("01 - One.MP3", File.ReadAllText(Path.Combine(Root, "index.html")))
                ' These changes come after the run. The second Dialog checks that closing the
                ' first one kept them.
                CType(First.Controls("AskBox"), CheckBox).Checked = False
                CType(First.Controls("IEShortcutButton"), RadioButton).PerformClick()
                Box.Text = "/music/new"
                Options(First).LinkColor = HTMLColor.FromInt32(&HFF00FF00)
                First.Close()
            End Using
            Using Second As New Dialog
                Second.Show()
                Assert.False(CType(Second.Controls("AskBox"), CheckBox).Checked)
                Assert.False(CType(Second.Controls("OpenBox"), CheckBox).Checked)
                Assert.True(CType(Second.Controls("IEShortcutButton"), RadioButton).Checked)
                Dim Box = CType(Second.Controls("RootDirBox"), ComboBox)
                Assert.Equal("/music/new", Box.Text)
                ' Only the folder that was actually run goes into the list. The text typed
                ' afterwards shows in the box but is not added.
                Assert.Equal({Root}, Box.Items.Cast(Of String)())
                Assert.Equal(HTMLColor.FromInt32(&HFF00FF00), Options(Second).LinkColor)
                Second.Close()
            End Using
        Finally
            ' The False argument stops a throw when a key was never written, so cleanup runs
            ' whether or not the test passed.
            Registry.CurrentUser.DeleteSubKeyTree(KeyPath, False)
            Registry.LocalMachine.DeleteSubKeyTree("Software\Microsoft\Windows\CurrentVersion\App Paths\" & GetType(Dialog).Assembly.Location, False)
        End Try
    End Sub

    Private Shared Function Options(ByVal Window As Dialog) As HTMLOptionSet
        ' Reaches the Dialog's private maker by reflection, so this breaks if that field is
        ' renamed.
        Dim Field = GetType(Dialog).GetField("AsyncHTMP3LMaker", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance)
        Return CType(Field.GetValue(Window), AsyncHTMP3LMaker).Options
    End Function

    <Fact>
    Public Sub AsyncRunCallsBackWithThePageAndRefusesASecondStart()
        PutFolders()
        Dim Maker As New AsyncHTMP3LMaker, Done As New ManualResetEvent(False), Refused As Boolean
        Dim Result = StartAsync(Maker, Done)
        Try
            ' A second start while the first run is going must throw InvalidOperationException.
            ' The event given to it is never waited on.
            StartAsync(Maker, New ManualResetEvent(False))
        Catch ex As InvalidOperationException
            Refused = True
        End Try
        Assert.True(Done.WaitOne(10000))
        Assert.True(Refused)
        ' A finished run calls back with index.html in the root and no error.
        Assert.Equal({Path.Combine(Root, "index.html"), Nothing}, Result)
    End Sub
End Class
