''' <summary>
''' Runs one HTMP3LMaker's MakeHTML on a background thread and hands the outcome to a
''' caller-supplied callback. MakeHTML copies the folder path and input scheme onto the private
''' starter object, starts the thread and returns at once. The thread raises Done, and
''' DoneEventHandler clears the busy flag before invoking the stored callback with either the file
''' name or the caught exception. Options, Progress and Break go straight to the wrapped maker, so
''' they can be called while the thread runs.
''' </summary>
Public Class AsyncHTMP3LMaker
#Region "Running Thread"
    Private WithEvents ThreadStarterObj As New ThreadStarterClass
    Private Class ThreadStarterClass
        Public ReadOnly HTMP3LMaker As New HTMP3LMaker
        Public Listability As InputScheme
        Public Mp3DirPath As String

        Public Event Done(ByVal HTMLFileName As String, ByVal e As Exception)
        Public Sub MakeHTML()
            Dim HTMLFileName As String
            Dim e As Exception
            Try
                HTMLFileName = HTMP3LMaker.MakeHTML(Mp3DirPath, Listability)
            Catch ex As Exception
                e = ex
            End Try
            ' Done is raised on the worker thread, so the callback runs there too; after a Break
            ' both arguments are Nothing, since the maker then returns Nothing without throwing.
            RaiseEvent Done(HTMLFileName, e)
        End Sub
    End Class
#End Region
#Region "Procedure delegates"
    Public Delegate Sub CallbackDelegate(ByVal HTMLFileName As String, ByVal e As Exception)
    Private CallbackProc As CallbackDelegate
#End Region

    Public Property Options() As HTMLOptionSet
        Get
            Return ThreadStarterObj.HTMP3LMaker.Options
        End Get
        Set(ByVal Value As HTMLOptionSet)
            If Value Is Nothing Then Throw New ArgumentNullException
            ThreadStarterObj.HTMP3LMaker.Options = Value
        End Set
    End Property

    Public Sub Break()
        ThreadStarterObj.HTMP3LMaker.Break()
    End Sub

    Private Sub DoneEventHandler(ByVal HTMLFileName As String, ByVal e As Exception) Handles ThreadStarterObj.Done
        Running = False
        CallbackProc.Invoke(HTMLFileName, e)
    End Sub

    Private Running As Boolean

    Public Overloads Sub MakeHTML(ByVal Callback As CallbackDelegate, ByVal Mp3DirPath As String, ByVal Listability As InputScheme)
        If Running Then Throw New InvalidOperationException("HTM(P3)LMaker already started.")
        Running = True
        CallbackProc = Callback
        With ThreadStarterObj
            .Listability = Listability
            .Mp3DirPath = Mp3DirPath
            Dim MakeHTMLDelegate As New System.Threading.ThreadStart(AddressOf .MakeHTML)
            Dim th As New System.Threading.Thread(MakeHTMLDelegate)
            th.IsBackground = True
            th.Start()
        End With
    End Sub

    Public ReadOnly Property Progress() As Integer
        Get
            Return ThreadStarterObj.HTMP3LMaker.Progress
        End Get
    End Property
End Class
