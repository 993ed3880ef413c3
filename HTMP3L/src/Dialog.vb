' Runs a Windows Forms dialog that builds an HTML listing of a chosen directory as a background
' job, shows its progress, and keeps the user's settings in the registry. On load it registers the
' executable under App Paths and restores settings, history and HTML options from a per-user key.
' Start adds the path to the history and asks before replacing index.html. It then starts a
' polling timer and hands a callback to MakeHTML. The callback undoes the running state, may open
' the result and reports any error. Closing asks for confirmation while Running, and Closed writes
' every setting back to the same key.
Option Strict On
Option Explicit On

Imports HTMP3L.GUI
Imports Microsoft.Win32
Imports System.ComponentModel
Imports System.IO
Imports System.Reflection

Public Class Dialog
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Entry point; Windows Forms needs a single-threaded apartment for OLE drag and drop and
    ''' common dialogs.
    ''' </summary>
    <STAThread()>
    Public Shared Sub Main()
        Application.Run(New Dialog)
    End Sub

    Public Sub New()
        MyBase.New()

        'This call is required by the Windows Form Designer.
        InitializeComponent()

        Dim AssemblyInfo As New AssemblyInfoReader
        Text = AssemblyInfo.TitleWithVersion

        Dim Title = AssemblyInfo.Title
        Me.Title = Title
        ' For company C and title T this gives "Software\C\T" under HKEY_CURRENT_USER, the key
        ' that both Load and Closed use.
        RegKeyPath = "Software\" & AssemblyInfo.Company & "\" & Title
    End Sub

    ''' <summary>
    ''' Caps the directory history; also sets how many numbered values ("1" to "8") Load tries to
    ''' read back.
    ''' </summary>
    Const RootDirBoxItemsCount = 8

    Const AskBoxRegName As String = "AskBeforeOverwriting"

    Const LastInputRegName As String = "LastInput"
    Const OpenBoxRegName As String = "OpenWhenDone"
    Const WhatToListRegName As String = "WhatToList"

    ''' <summary>
    ''' One maker for the whole form; its Options object is edited by the options dialog, saved on
    ''' close and restored on load.
    ''' </summary>
    Dim AsyncHTMP3LMaker As New AsyncHTMP3LMaker

    Dim RegKeyPath As String
    ''' <summary>
    ''' True from MakeHTML until the callback runs; it switches the button between Start and Stop
    ''' and makes closing ask first.
    ''' </summary>
    Dim Running As Boolean
    Dim Title As String

    Dim Listability As InputScheme = InputScheme.MP3Scheme

    Private Sub ActionButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles ActionButton.Click
        ' Stop only requests a break; the button stays disabled until the callback re-enables it,
        ' so it can't be pressed again mid-shutdown.
        If Running Then
            AsyncHTMP3LMaker.Break()
            ActionButton.Enabled = False
        Else
            Dim MP3DirPath = RootDirBox.Text
            AddMP3DirPath(MP3DirPath)
            ' The text is written back after the history list is edited so the box still shows the
            ' chosen path.
            RootDirBox.Text = MP3DirPath

            ' The timer is started before MakeHTML so progress polling covers the whole job.
            If AskOverwrite(MP3DirPath) Then
                Timer.Start()
                ActionButton.BackColor = SystemColors.ControlLightLight
                ActionButton.Text = "&Stop"
                Running = True
                AsyncHTMP3LMaker.MakeHTML(AddressOf AsyncHTMP3LMakerCallbackProc, MP3DirPath, Listability)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns True without asking when the box is unchecked or no index.html exists; otherwise
    ''' only a Yes answer allows the job.
    ''' </summary>
    Private Function AskOverwrite(ByVal MP3DirPath As String) As Boolean
        If AskBox.Checked Then
            If File.Exists(MP3DirPath & "\index.html") Then
                Return (MessageBox.Show(Me, _
                    "The directory:" & vbCrLf _
                    & MP3DirPath & vbCrLf _
                    & "already contains a file named ""index.html""." & vbCrLf & vbCrLf _
                    & "Would you like to replace the existing file with the output of " & Title & "?", _
                    "Confirm Overwrite File", MessageBoxButtons.YesNo, MessageBoxIcon.Warning _
                    ) = DialogResult.Yes)
            End If
        End If
        Return True
    End Function

    ''' <summary>
    ''' Puts the UI back into the idle state set before Start, and ProgressTo(-1) shows "Ready" with
    ''' an empty bar.
    ''' </summary>
    Private Sub AsyncHTMP3LMakerCallbackProc(ByVal HTMLFileName As String, ByVal e As Exception)
        Running = False
        ActionButton.BackColor = SystemColors.ControlLight
        ActionButton.Enabled = True
        ActionButton.Text = "&Start"
        Timer.Stop()
        ProgressTo(-1)

        ' A Nothing file name means there is nothing to open. A Win32Exception from launching the
        ' viewer is swallowed so the error report below still runs.
        If HTMLFileName IsNot Nothing And OpenBox.Checked Then
            Dim Info As New ProcessStartInfo(HTMLFileName)
            Info.UseShellExecute = True
            Try
                Process.Start(Info)
            Catch ex As Win32Exception
            End Try
        End If

        If e IsNot Nothing Then
            MsgBox(e.Message, MsgBoxStyle.Critical)
        End If
    End Sub

    Private Sub Dialog_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Closed
        With New RegistryBrowser(Registry.CurrentUser, RegistryBrowseMode.ReadWriteCreate)
            ' Nothing means the key could not be opened or created, and then no setting is
            ' written.
            If Not .BrowseIn(RegKeyPath) Is Nothing Then
                .WriteBoolean(AskBoxRegName, AskBox.Checked)
                .WriteBoolean(OpenBoxRegName, OpenBox.Checked)
                .WriteInt32(WhatToListRegName, Listability.Index)
                .WriteString(LastInputRegName, RootDirBox.Text)

                Dim Options As HTMLOptionSet = AsyncHTMP3LMaker.Options
                If .BrowseIn("HTMLOptions") IsNot Nothing Then
                    For Each op As HTMLOption In HTMLOption.AllOptions
                        Dim v As IHTMLOptionValue = Options(op)
                        ' Each option is stored as a DWORD if its value is Int32-encodable, else
                        ' as a string; Load picks the same form from op.IsInt32Encodable.
                        If TypeOf v Is IInt32EncodableHTMLOptionValue Then
                            Dim iv = CType(v, IInt32EncodableHTMLOptionValue)
                            .WriteInt32(op.Name, iv.ToInt32())
                        Else
                            Dim sv = CType(v, IStringEncodableHTMLOptionValue)
                            .WriteString(op.Name, sv.ToString())
                        End If
                    Next
                    ' Goes back to the main key so "LastUsedInputList" is created beside
                    ' "HTMLOptions", not inside it.
                    .BrowseBack()
                End If

                'Save input list
                If .BrowseIn("LastUsedInputList") IsNot Nothing Then
                    For i = 0 To RootDirBox.Items.Count - 1
                        ' Item 0 is saved as "1", item 1 as "2" and so on, matching the names Load
                        ' reads.
                        .WriteString((i + 1).ToString(), CStr(RootDirBox.Items(i)))
                    Next
                End If
            End If
            .Close()
        End With
    End Sub

    Private Sub Dialog_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        If Running Then
            ' Exiting stops the job with Break; answering No cancels the close, so Closed never
            ' runs and nothing is saved.
            If MessageBox.Show(Me, _
                    Title & " is still active. If you exit now, the job in progress will be lost." & vbCrLf _
                    & "Exit anyway?", _
                    "Confirm Exit", MessageBoxButtons.YesNo, MessageBoxIcon.Warning _
                    ) = DialogResult.Yes Then
                AsyncHTMP3LMaker.Break()
            Else
                e.Cancel = True
            End If
        End If
    End Sub

    Private Sub Dialog_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim Path = Assembly.GetExecutingAssembly().Location

        'Register the executable file with the System Registry so that it can
        'be executed by double-clicking its icon in the Explorer
        Dim Filename = Path
        Dim SlashPos = InStrRev(Filename, "\")
        If SlashPos > 0 Then
            ' Keeps only the file name, e.g. "C:\Tools\app.exe" becomes "app.exe", which names the
            ' App Paths subkey.
            Filename = Mid(Filename, SlashPos + 1)
        End If

        With New RegistryBrowser(Registry.LocalMachine)
            ' Sets the key's default value (name Nothing) to the full executable path; if the key
            ' can't be opened, this is skipped.
            If Not .BrowseIn( _
                    "Software\Microsoft\Windows\CurrentVersion\App Paths\" _
                        & Filename, RegistryBrowseMode.ReadWriteCreate _
                    ) _
                    Is Nothing Then .WriteString(Nothing, Path)

            ' The same browser is reused by switching its root to the per-user hive.
            .CurrentKey = Registry.CurrentUser
            If Not .BrowseIn(RegKeyPath) Is Nothing Then
                ' Test then LastBoolean applies a value only when one is stored, else the designer
                ' default stays.
                If .TestBoolean(AskBoxRegName) Then
                    AskBox.Checked = .LastBoolean
                End If
                If .TestBoolean(OpenBoxRegName) Then
                    OpenBox.Checked = .LastBoolean
                End If

                Dim WhatToListIndex = .ReadInt32(WhatToListRegName)
                ' Any value other than the IE shortcut index selects the MP3 scheme.
                If WhatToListIndex = InputScheme.IEShortcutScheme.Index Then
                    IEShortcutButton.Checked = True
                    Listability = InputScheme.IEShortcutScheme
                Else
                    Listability = InputScheme.MP3Scheme
                End If

                Dim SValue = .ReadString(LastInputRegName)
                If SValue IsNot Nothing Then
                    RootDirBox.Text = SValue
                End If

                ' Mirrors the save loop in Dialog_Closed, decoding each stored value back into an
                ' option value.
                If .BrowseIn("HTMLOptions") IsNot Nothing Then
                    For Each op As HTMLOption In HTMLOption.AllOptions
                        If op.IsInt32Encodable Then
                            If .TestInt32(op.Name) Then
                                AsyncHTMP3LMaker.Options(op) = op.Decode(.LastInt32)
                            End If
                        Else
                            SValue = .ReadString(op.Name)
                            If SValue IsNot Nothing Then
                                AsyncHTMP3LMaker.Options(op) = op.Decode(SValue)
                            End If
                        End If
                    Next
                    .BrowseBack()
                End If
                'Restore input list
                If .BrowseIn("LastUsedInputList") IsNot Nothing Then
                    ' Saved entries are read from "8" down to "1", and each one is inserted at the
                    ' top, so entry "1" ends up first again.
                    For i = RootDirBoxItemsCount - 1 To 0 Step -1
                        SValue = .ReadString((i + 1).ToString())
                        If SValue IsNot Nothing Then
                            ' AddMP3DirPath drops duplicates and keeps the cap, and gaps in the
                            ' numbering are just skipped.
                            AddMP3DirPath(SValue)
                        End If
                    Next
                End If
            End If
            .Close()
        End With
    End Sub

    'Handles the DragDrop event on RootDirBox
    Private Sub RootDirBox_DragDrop(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles RootDirBox.DragDrop
        ' Only the first dropped path is used; Activate brings the form forward after a drop from
        ' another window.
        RootDirBox.Text = CType(e.Data.GetData(DataFormats.FileDrop), String())(0)
        Activate()
    End Sub

    'Handles the DragEnter event on RootDirBox
    Private Sub RootDirBox_DragEnter(ByVal sender As System.Object, ByVal e As System.Windows.Forms.DragEventArgs) Handles RootDirBox.DragEnter
        If e.Data.GetDataPresent(DataFormats.FileDrop, False) Then
            ' Only file-drop data is accepted, shown as a link effect; anything else is refused.
            e.Effect = DragDropEffects.Link
        Else
            e.Effect = DragDropEffects.None
        End If
    End Sub

    ''' <summary>
    ''' Moves the path to the top of the history. A match ignores case and removes the old entry.
    ''' With no match and 8 entries, index 7 is removed first, so the count stays at 8.
    ''' </summary>
    Private Sub AddMP3DirPath(ByVal MP3DirPath As String)
        With Me.RootDirBox.Items
            Dim DupIndex As Integer
            If .Count >= RootDirBoxItemsCount Then
                DupIndex = RootDirBoxItemsCount - 1
            Else
                DupIndex = -1
            End If
            For i = 0 To .Count - 1
                If StrComp(MP3DirPath, CStr(.Item(i)), CompareMethod.Text) = 0 Then
                    DupIndex = i
                    Exit For
                End If
            Next
            If DupIndex >= 0 Then .RemoveAt(DupIndex)
            .Insert(0, MP3DirPath)
        End With
    End Sub

    Private Sub BrowseButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles BrowseButton.Click
        Dim DirPath = DirectoryBrowser.Show(Me, "Select a directory to scan for MP3's")
        ' Nothing means the user cancelled, so the current text stays.
        If DirPath IsNot Nothing Then RootDirBox.Text = DirPath
    End Sub

    ''' <summary>
    ''' Negative values mean idle. Others must lie in the bar's Minimum–Maximum range, or setting
    ''' Value throws.
    ''' </summary>
    Private Sub ProgressTo(ByVal value As Integer)
        If value < 0 Then
            StatusLab.Text = "Ready"
            ProgressBar.Value = 0
        Else
            StatusLab.Text = value & "% done"
            ProgressBar.Value = value
        End If
    End Sub

    Private Sub Timer_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer.Tick
        ' Runs only between Start and the callback, because the timer is started and stopped
        ' there.
        ProgressTo(AsyncHTMP3LMaker.Progress)
    End Sub

    Private Sub WhatToListButton_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles MP3Button.Click, IEShortcutButton.Click
        ' Both radio buttons share this handler; each button's Tag holds its scheme index.
        Me.Listability = InputScheme.FromIndex(CInt(CType(sender, RadioButton).Tag))
    End Sub

    Private Sub HTMLOptionsButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles HTMLOptionsButton.Click
        ' Static keeps one dialog for the life of the form. OptionSet is set again on each click
        ' so edits go to the maker's options.
        Static OptionDialog As New HTMLOptionDialog
        OptionDialog.OptionSet = AsyncHTMP3LMaker.Options
        OptionDialog.ShowDialog(Me)
    End Sub
End Class
