Option Strict On
Option Explicit On

Partial Class Dialog
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (components Is Nothing) Then
                components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub
    Friend WithEvents ActionButton As System.Windows.Forms.Button
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents AskBox As System.Windows.Forms.CheckBox
    Friend WithEvents ProgressBar As System.Windows.Forms.ProgressBar
    Friend WithEvents StatusLab As System.Windows.Forms.Label
    Friend WithEvents Timer As System.Windows.Forms.Timer
    Friend WithEvents OpenBox As System.Windows.Forms.CheckBox
    Friend WithEvents RootDirLab As System.Windows.Forms.Label
    Friend WithEvents RootDirBox As System.Windows.Forms.ComboBox
    Friend WithEvents HTMLOptionsButton As System.Windows.Forms.Button
    Friend WithEvents IEShortcutButton As System.Windows.Forms.RadioButton
    Friend WithEvents MP3Button As System.Windows.Forms.RadioButton
    Friend WithEvents WhatToListLab As System.Windows.Forms.Label
    'Required by the Windows Form Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()>
    Private Sub InitializeComponent()
        Me.components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(Dialog))
        Me.ActionButton = New System.Windows.Forms.Button()
        Me.RootDirLab = New System.Windows.Forms.Label()
        Me.RootDirBox = New System.Windows.Forms.ComboBox()
        Me.BrowseButton = New System.Windows.Forms.Button()
        Me.AskBox = New System.Windows.Forms.CheckBox()
        Me.ProgressBar = New System.Windows.Forms.ProgressBar()
        Me.StatusLab = New System.Windows.Forms.Label()
        Me.Timer = New System.Windows.Forms.Timer(Me.components)
        Me.OpenBox = New System.Windows.Forms.CheckBox()
        Me.HTMLOptionsButton = New System.Windows.Forms.Button()
        Me.IEShortcutButton = New System.Windows.Forms.RadioButton()
        Me.MP3Button = New System.Windows.Forms.RadioButton()
        Me.WhatToListLab = New System.Windows.Forms.Label()
        Me.SuspendLayout()
        '
        'ActionButton
        '
        Me.ActionButton.BackColor = System.Drawing.SystemColors.ControlLight
        Me.ActionButton.Location = New System.Drawing.Point(272, 84)
        Me.ActionButton.Name = "ActionButton"
        Me.ActionButton.Size = New System.Drawing.Size(80, 36)
        Me.ActionButton.TabIndex = 9
        Me.ActionButton.Text = "&Start"
        '
        'RootDirLab
        '
        Me.RootDirLab.Location = New System.Drawing.Point(8, 8)
        Me.RootDirLab.Name = "RootDirLab"
        Me.RootDirLab.Size = New System.Drawing.Size(80, 20)
        Me.RootDirLab.TabIndex = 0
        Me.RootDirLab.Text = "&Root directory:"
        Me.RootDirLab.TextAlign = System.Drawing.ContentAlignment.MiddleLeft
        '
        'RootDirBox
        '
        Me.RootDirBox.AllowDrop = True
        Me.RootDirBox.Location = New System.Drawing.Point(88, 8)
        Me.RootDirBox.Name = "RootDirBox"
        Me.RootDirBox.Size = New System.Drawing.Size(232, 21)
        Me.RootDirBox.TabIndex = 1
        '
        'BrowseButton
        '
        Me.BrowseButton.BackColor = System.Drawing.SystemColors.Control
        Me.BrowseButton.Location = New System.Drawing.Point(328, 6)
        Me.BrowseButton.Name = "BrowseButton"
        Me.BrowseButton.Size = New System.Drawing.Size(80, 24)
        Me.BrowseButton.TabIndex = 2
        Me.BrowseButton.Text = "&Browse..."
        '
        'AskBox
        '
        Me.AskBox.BackColor = System.Drawing.SystemColors.Control
        Me.AskBox.Checked = True
        Me.AskBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.AskBox.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.AskBox.Location = New System.Drawing.Point(64, 84)
        Me.AskBox.Name = "AskBox"
        Me.AskBox.Size = New System.Drawing.Size(200, 16)
        Me.AskBox.TabIndex = 7
        Me.AskBox.Text = "&Ask before overwriting"
        '
        'ProgressBar
        '
        Me.ProgressBar.Location = New System.Drawing.Point(96, 128)
        Me.ProgressBar.Name = "ProgressBar"
        Me.ProgressBar.Size = New System.Drawing.Size(312, 16)
        Me.ProgressBar.TabIndex = 11
        '
        'StatusLab
        '
        Me.StatusLab.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D
        Me.StatusLab.Location = New System.Drawing.Point(8, 128)
        Me.StatusLab.Name = "StatusLab"
        Me.StatusLab.Size = New System.Drawing.Size(80, 16)
        Me.StatusLab.TabIndex = 10
        Me.StatusLab.Text = "Ready"
        '
        'OpenBox
        '
        Me.OpenBox.Checked = True
        Me.OpenBox.CheckState = System.Windows.Forms.CheckState.Checked
        Me.OpenBox.FlatStyle = System.Windows.Forms.FlatStyle.Popup
        Me.OpenBox.Location = New System.Drawing.Point(64, 104)
        Me.OpenBox.Name = "OpenBox"
        Me.OpenBox.Size = New System.Drawing.Size(200, 16)
        Me.OpenBox.TabIndex = 8
        Me.OpenBox.Text = "&Open HTML file when done"
        '
        'HTMLOptionsButton
        '
        Me.HTMLOptionsButton.Location = New System.Drawing.Point(328, 36)
        Me.HTMLOptionsButton.Name = "HTMLOptionsButton"
        Me.HTMLOptionsButton.Size = New System.Drawing.Size(80, 40)
        Me.HTMLOptionsButton.TabIndex = 6
        Me.HTMLOptionsButton.Text = "&HTML Options..."
        '
        'IEShortcutButton
        '
        Me.IEShortcutButton.Location = New System.Drawing.Point(208, 48)
        Me.IEShortcutButton.Name = "IEShortcutButton"
        Me.IEShortcutButton.Size = New System.Drawing.Size(112, 16)
        Me.IEShortcutButton.TabIndex = 5
        Me.IEShortcutButton.Tag = 1
        Me.IEShortcutButton.Text = "&IE Shortcut Files"
        '
        'MP3Button
        '
        Me.MP3Button.Checked = True
        Me.MP3Button.Location = New System.Drawing.Point(88, 48)
        Me.MP3Button.Name = "MP3Button"
        Me.MP3Button.Size = New System.Drawing.Size(112, 16)
        Me.MP3Button.TabIndex = 4
        Me.MP3Button.TabStop = True
        Me.MP3Button.Tag = 0
        Me.MP3Button.Text = "&MP3 Audio Files"
        '
        'WhatToListLab
        '
        Me.WhatToListLab.Location = New System.Drawing.Point(8, 48)
        Me.WhatToListLab.Name = "WhatToListLab"
        Me.WhatToListLab.Size = New System.Drawing.Size(80, 16)
        Me.WhatToListLab.TabIndex = 3
        Me.WhatToListLab.Text = "&What to list:"
        '
        'Dialog
        '
        Me.AcceptButton = Me.ActionButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.ClientSize = New System.Drawing.Size(416, 152)
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.WhatToListLab, Me.MP3Button, Me.IEShortcutButton, Me.HTMLOptionsButton, Me.OpenBox, Me.StatusLab, Me.ProgressBar, Me.AskBox, Me.BrowseButton, Me.RootDirBox, Me.RootDirLab, Me.ActionButton})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle
        Me.HelpButton = True
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.Name = "Dialog"
        Me.ResumeLayout(False)

    End Sub

End Class
