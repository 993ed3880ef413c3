''' <summary>
''' Turns one folder's files into TrackInfo objects and settles their numbers and ambiguous title
''' cuts. Each file the scheme gives an href becomes a track whose number is registered in a
''' DiscTrackNumberSet, a duplicate losing its number. Unstruck then applies plans: Plan1 repeatedly
''' until it changes nothing and, when numbers are purged, Plan2 or failing that Plan3, followed by
''' Plan1 again.
''' </summary>
Public Class TrackList : Implements IEnumerable, ILinkInfoPack
    Private MyDTNS As New DiscTrackNumberSet
    Private MyList As New ArrayList

    Public Sub New(ByVal Files() As System.IO.FileInfo, ByVal Phrases As PhrasePurgerList, ByVal Listability As InputScheme)
        Dim href As String, purgingnumbers As Boolean = Listability.PurgingNumbers

        For Each objFile As System.IO.FileInfo In Files
            href = Listability.GetHref(objFile)
            If href Is Nothing Then Continue For
            Dim objTrack As New TrackInfo(objFile.Name, href, Phrases, purgingnumbers)
            Adding(objTrack)
            MyList.Add(objTrack)
        Next

        While Unstruck(New UnstruckPlan1)
        End While

        If purgingnumbers Then
            Dim Unstrucked As Boolean = Unstruck(New UnstruckPlan2)
            If Not Unstrucked Then Unstrucked = Unstruck(New UnstruckPlan3)
            If Unstrucked Then
                While Unstruck(New UnstruckPlan1)
                End While
            End If
        End If
    End Sub

    Private Sub Adding(ByVal Track As TrackInfo)
        If Not MyDTNS.Add(Track.Number) Then Track.InvalidateNumber()
    End Sub

    Public Function GetEnumerator() As System.Collections.IEnumerator Implements IEnumerable.GetEnumerator
        Return MyList.GetEnumerator
    End Function

    Public Function GetLastTrackNr(ByVal DiscNr As Integer) As Integer Implements ILinkInfoPack.GetLastTrackNr
        If DiscNr > DiscTrackNumber.MaxDiscNumber Or DiscNr < 0 Then Throw New ArgumentOutOfRangeException
        Return MyDTNS.GetLastTrackNumber(DiscNr)
    End Function

    Public ReadOnly Property LooseCount() As Integer Implements ILinkInfoPack.LooseCount
        Get
            ' Each number in the set stands for one track, so the remainder counts as loose.
            Return MyList.Count - MyDTNS.Count
        End Get
    End Property

    Private Function Unstruck(ByVal Plan As IUnstruckPlan) As Boolean
        Dim ActKey As Integer, QualifiedTracks As ArrayList, objTrack As TrackInfo, objNum As DiscTrackNumber
        For Each objTrack In MyList
            ' A single Abort ends the whole plan with no track changed.
            Select Case Plan.Ponderate(objTrack)
                Case PonderateResult.In
                    If QualifiedTracks Is Nothing Then QualifiedTracks = New ArrayList
                    QualifiedTracks.Add(objTrack)
                Case PonderateResult.Out
                Case PonderateResult.Abort : Exit Function
            End Select
        Next
        ' Nothing changes unless some track qualified and Plan.Sign supplied the key.
        If QualifiedTracks Is Nothing OrElse Not Plan.Sign(ActKey) Then Exit Function

        For Each objTrack In QualifiedTracks
            If Plan.IsInPlan(objTrack) Then
                ' A track that had no number before but gets one now is registered, so a duplicate
                ' is invalidated just as in the constructor.
                objNum = objTrack.Number : objTrack.Unstruck(ActKey) : If objNum.IsEmpty Then Adding(objTrack)
            End If
        Next
        Return True
    End Function
End Class
