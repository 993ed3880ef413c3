' Derives a display title, and optionally a disc/track number, from one file name by cutting
' leading parts off it. The constructor strips the extension and underscores, then PurgeTitle
' calls PurgeSomething repeatedly: each pass tries the phrases from a given index, cutting at the
' first one followed by a spaced dash, and otherwise tries the track number patterns. Matches
' followed only by weaker separators, and numbers from the later patterns, are not cut but kept in
' a Struckness until TrackList applies one through Unstruck.
Imports System.Runtime.CompilerServices, System.Text.RegularExpressions

Public Class TrackInfo : Implements ILinkInfo, IUnstruckable
    ''' <summary>
    ''' Each phrase is tried in this many ways, and the mask keeps one bit per phrase and way:
    ''' phrase p, way i is bit p * CutPointsPerPhrase + i.
    ''' </summary>
    Public Shared ReadOnly CutPointsPerPhrase As Integer = PhrasePurger.CallCount
    Private Const BasicPatternCount As Integer = 4 '# of track number regex Match patterns that allow subsequent title purges
    ''' <summary>
    ''' A full division is a dash with spaces on both sides, as in 'Artist - Song'; a half division
    ''' is a dash with optional spaces or only spaces, as in 'Artist-Song' or 'Artist Song', and
    ''' must not be followed by another dash.
    ''' </summary>
    Private Shared ReadOnly FullDivisionPattern As Regex = StrWork.CreateCompiledRegex("\G +- +(?=[^ ])")
    Private Shared ReadOnly HalfDivisionPattern As Regex = StrWork.CreateCompiledRegex("\G(?: *- *| +)(?=[^ -])")
    ''' <summary>
    ''' The first BasicPatternCount patterns are cut at once; the rest are only remembered as
    ''' candidates. E.g. '03 - Song' matches the first pattern with length 5, so the number is '03'
    ''' and the title becomes 'Song'.
    ''' </summary>
    Private Shared ReadOnly TrackPatterns() As Regex = { _
        StrWork.CreateCompiledRegex("\G(?<tn>0[1-9]|[1-9][0-9]) *--? *(?=[^ ])"), _
        StrWork.CreateCompiledRegex("\G(?<tn>0[1-9]|[1-9][0-9])\) +(?=[^ ])"), _
        StrWork.CreateCompiledRegex("\G\((?<tn>0[1-9]|[1-9][0-9])\) +(?:- +)?(?=[^ ])"), _
        StrWork.CreateCompiledRegex("\G(?<tn>0[1-9]|[1-9][0-9])\. +(?=[^ ])"), _
        StrWork.CreateCompiledRegex("\G(?<tn>0[1-9]|[1-9][0-9])\.(?=[^ ])"), _
        StrWork.CreateCompiledRegex("\G(?<tn>0[1-9]|[1-9][0-9]) +(?=[^ ])"), _
        StrWork.CreateCompiledRegex("\G(?<tn>0[1-9]|[1-9][0-9])\z"), _
        StrWork.CreateCompiledRegex("\G(?<tn>[1-9](?:0[1-9]|[1-9][0-9])) *- *(?=[^ ])"), _
        StrWork.CreateCompiledRegex("\G(?<tn>[1-9](?:0[1-9]|[1-9][0-9])) +(?=[^ ])") _
}
    ' "tn" means "Track number" pattern component
#Region "Interface properties"
    Private MyCutPoint As Integer 'Used as title starting point.
    Private MyHref As String
    Private MyMask As Collections.BitArray
    Private MyNumber As DiscTrackNumber
    Private MyPhrases As PhrasePurgerList
#End Region
    ''' <summary>
    ''' Holds the candidate cuts of the last purge pass that ended in -2; Nothing when there are
    ''' none or after Unstruck.
    ''' </summary>
    Private MyStruckness As Struckness
#Region "Interface property definitions"
    Public ReadOnly Property Href() As String Implements ILinkInfo.Href
        Get
            Return MyHref
        End Get
    End Property

    Public ReadOnly Property Number() As DiscTrackNumber Implements ILinkInfo.Number, IUnstruckable.Number
        Get
            Return MyNumber
        End Get
    End Property
#End Region

#Region "* Constructor sub"
    Public Sub New(ByVal FileName As String, ByVal Href As String, ByVal Phrases As PhrasePurgerList, ByVal PurgingNumbers As Boolean)
        MyHref = Href

        MyPhrases = Phrases 'phrase objects should be read-only!
        ' Drops the last four characters, e.g. '.mp3', and trims spaces and underscores from both
        ' ends.
        MyUnderscoredTitle = Left(FileName, FileName.Length - 4).Trim(" "c, "_"c)
        MyTitle = StrWork.Deunderscore(MyUnderscoredTitle)
        MyMask = New BitArray(Phrases.Count * CutPointsPerPhrase)

        If Not PurgingNumbers Then MyNumber = DiscTrackNumber.Dead
        PurgeTitle()
    End Sub
#End Region
    Private Function GetNotations() As System.Collections.BitArray Implements IUnstruckable.GetNotations
        Return New BitArray(MyMask)
    End Function

    Public Function GetUnstruckableNotations() As System.Collections.BitArray Implements IUnstruckable.GetUnstruckableNotations
        If MyStruckness IsNot Nothing Then Return MyStruckness.GetNotations
    End Function

    Public Function GetUnstruckableNumber(ByRef id As Integer) As DiscTrackNumber Implements IUnstruckable.GetUnstruckableNumber
        If MyStruckness IsNot Nothing Then
            GetUnstruckableNumber = MyStruckness.Number : id = MyStruckness.NumberPatternID
        End If
    End Function

    Public Function InvalidateNumber() As Boolean
        ' Returns True only when a defined number is turned Dead; TrackList uses it for tracks
        ' whose number is already taken.
        If Not MyNumber.IsDefined Then Return False
        MyNumber = DiscTrackNumber.Dead : Return True
    End Function
#Region "* Purge title sub"
    ''' <summary>
    ''' Tries each call of the phrase at MyCutPoint. Returns the call index after cutting behind a
    ''' phrase followed by a full division, -2 if a call met the phrase followed only by a half
    ''' division (its cut length stays in CutPoints), or -1 otherwise; calls without a candidate
    ''' leave -1 in CutPoints.
    ''' </summary>
    Private Function PurgePhrase(ByVal PhraseIndex As Integer, ByRef CutPoints() As Integer) As Integer
        Dim Phr As PhrasePurger = MyPhrases(PhraseIndex), CutPoint As Integer
        Dim CallCode As Integer, i As Integer
        Dim Match As Match, BorderPoint As Integer = -1
        For i = 0 To CutPointsPerPhrase - 1
            CutPoint = -1 : CallCode = Phr.GetCall(i).Invoke(MyTitle, MyCutPoint)
            If CallCode >= 0 Then 'Ask for the adjacency type and use one of the following:
                'a) Cut the title behind the met phrase if a full division follows it
                'b) Remember the phrase length as a cut point if a half division follows it
                'c) Just pay no heed to the met phrase.
                Match = FullDivisionPattern.Match(MyTitle, MyCutPoint + CallCode)
                If Match.Success Then
                    BorderPoint = i
                    MyMask(PhraseIndex * CutPointsPerPhrase + i) = True
                    MyCutPoint += CallCode + Match.Length
                    Exit For
                Else
                    Match = HalfDivisionPattern.Match(MyTitle, MyCutPoint + CallCode)
                    If Match.Success Then
                        CutPoint = CallCode + Match.Length : BorderPoint = -2 'Maybe I'll overtake: we don't exit this loop!
                    End If
                End If
            End If
            CutPoints(i) = CutPoint
        Next
        Return BorderPoint
    End Function

    ''' <summary>
    ''' Returns the next phrase index after a full-division cut, First2Purge again after a basic
    ''' number cut so phrases can be tried behind the number, -2 when only candidates were found,
    ''' and -1 when nothing matched.
    ''' </summary>
    Private Function PurgeSomething(ByVal First2Purge As Integer) As Integer
        Dim CutPoints(CutPointsPerPhrase - 1) As Integer, CutPoint As Integer, NumberBasis As DiscTrackNumber
        Dim i As Integer, ReturnValue As Integer = -1, MaxPhraseIndex As Integer = MyPhrases.Count - 1
        Dim MyNumberMatch As Match, NextPurgeFrom As Integer
        Dim s As New Struckness(First2Purge, MaxPhraseIndex)

        For i = First2Purge To MaxPhraseIndex
            NextPurgeFrom = PurgePhrase(i, CutPoints)
            If NextPurgeFrom >= 0 Then
                Return i + 1
            ElseIf NextPurgeFrom = -2 Then
                s.SetPhraseCutPoints(i, CutPoints) : ReturnValue = -2
            End If
        Next

        ' Numbers are tried only while MyNumber is empty, so a title yields at most one number;
        ' e.g. '05.Intro' matches only the dot pattern at index 4 and becomes a candidate rather
        ' than a cut.
        If Not MyNumber.IsEmpty Then GoTo Finally_
        For i = 0 To UBound(TrackPatterns)
            MyNumberMatch = TrackPatterns(i).Match(MyTitle, MyCutPoint)
            If MyNumberMatch.Success Then
                CutPoint = MyNumberMatch.Length
                NumberBasis = New DiscTrackNumber(MyNumberMatch.Groups("tn").ToString)
                If i < BasicPatternCount Then
                    MyNumber = NumberBasis : MyCutPoint += CutPoint : ReturnValue = First2Purge
                Else
                    ReturnValue = -2
                    With s
                        .NumberPatternCutPoint = CutPoint : .Number = NumberBasis : .NumberPatternID = i
                    End With
                End If
                Exit For
            End If
        Next

Finally_:
        If ReturnValue = -2 Then MyStruckness = s
        PurgeSomething = ReturnValue
    End Function

    Private Sub PurgeTitle(Optional ByVal First2Purge As Integer = 0)
        Do
            First2Purge = PurgeSomething(First2Purge)
        Loop While First2Purge >= 0
    End Sub
#End Region
#Region "Other title element commands"
    Private MyUnderscoredTitle As String
    Private MyTitle As String 'This holds a nonunderscored version of MyUnderscoredTitle.
    Public ReadOnly Property Title() As String Implements ILinkInfo.Title
        Get
            ' MyCutPoint is measured on MyTitle but cuts MyUnderscoredTitle, so the two must stay
            ' index-aligned.
            Return MyUnderscoredTitle.Substring(MyCutPoint)
        End Get
    End Property

    Public Sub Unstruck(ByVal Key As Integer)
        Dim NewCP As Integer, NewFirst2Purge As Integer
        If MyStruckness IsNot Nothing Then
            ' The Struckness supplies, for Key, the extra cut length and the phrase index to
            ' resume purging from.
            MyStruckness.GetUnstruckData(Key, NewCP, NewFirst2Purge, MyMask, MyNumber)
            MyCutPoint += NewCP
            MyStruckness = Nothing
        End If
        PurgeTitle(NewFirst2Purge)
    End Sub
#End Region
End Class
