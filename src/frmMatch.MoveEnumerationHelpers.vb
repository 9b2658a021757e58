' Enumerates and ranks a player's moves on a board of points 1 to 24. km splits a roll into one
' die plus the remaining dice, plays each single-die move through the shared form, and recurses
' through the csm delegate, keeping each resulting position once by its Cle key. Candidates are
' scored with EcartVisible, and the lowest score is kept in the kl record's csk tuple. kn holds a
' player number csv with predicates and selectors keyed on it, and kn and ko have copy
' constructors.
Imports System.Diagnostics.Eventing.Reader
Imports System.Net.Mail
Imports System.Runtime.Intrinsics.X86
Imports System.Security.Cryptography
Imports System.Text.Json
Imports System.Windows.Forms.VisualStyles.VisualStyleElement.Tab
Imports Femto.FemtoGnugo
Imports Femto.FemtoRoll
Imports Femto.XmlToolsV2
Imports OpenCvSharp
Imports OpenCvSharp.Flann
Imports OpenCvSharp.Internal
Imports OpenCvSharp.LineIterator

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form


    Friend NotInheritable Class kl

        Public csf As Integer
        Public csg As Integer()
        Public csh As Integer()
        Public csi As Integer()
        Public csj As Integer()
        ''' <summary>
        ''' Holds the best candidate so far as (reverse text, move text, score). Its Item3 must
        ''' start high enough for a first candidate to replace it.
        ''' </summary>
        Public csk As (String, String, Integer)
        Public csl As frmMatch

    End Class

    Partial Private NotInheritable Class km

        ''' <summary>
        ''' Recursive enumerator for a position and the dice still to play, returning each reachable
        ''' position with its move text.
        ''' </summary>
        Public csm As Func(Of EtatJeu, List(Of Integer), List(Of (EtatJeu As EtatJeu, Coup As String)))
        Public csn As Integer
        Public cso As Integer
        ''' <summary>
        ''' Keys of positions already scored, so each position is evaluated only once.
        ''' </summary>
        Public csp As HashSet(Of String)
        Public csq As frmMatch.kl

        Private Function DésambiguïseCoups(etat As EtatJeu, reste As List(Of Integer)) As List(Of (EtatJeu As EtatJeu, Coup As String))
            Dim singles As New List(Of (EtatJeu As EtatJeu, Coup As String))
            Dim visite As New HashSet(Of String)
            Dim mouvementPossible As Boolean = False

            ' Each die value is tried once, so a double such as 4,4,4,4 starts a single branch.
            For Each dé In reste.Distinct()
                Dim uneFois = New List(Of Integer)(reste)
                ' List.Remove drops only the first match, so [3,5] leaves [5] when 3 is played
                ' first.
                uneFois.Remove(dé)
                For Each mvt1 In csq.csl.MouvementsUnDe(etat, csq.csf, dé)
                    mouvementPossible = True
                    For Each mvt_reste In csm.Invoke(mvt1.Item1, uneFois)
                        ' Positions reached by different orders, such as 3 then 5 versus 5 then 3,
                        ' are kept only for the first order found.
                        If visite.Add(mvt_reste.Item1.Cle()) Then
                            singles.Add((mvt_reste.Item1, (mvt1.Item2 & " " & mvt_reste.Item2).Trim()))
                        End If
                    Next
                Next
            Next
            ' With no legal single-die move for any die, the unchanged position is returned with
            ' an empty move so callers still get one result.
            If Not mouvementPossible Then
                singles.Add((etat, ""))
            End If
            Return singles
        End Function

        Private Function OuvrirUneDameDepuisLaPrison(etat As EtatJeu, de As Integer) As List(Of (EtatJeu As EtatJeu, Coup As String, Envers As String))
            Dim aAjouter = New List(Of (EtatJeu As EtatJeu, Coup As String, Envers As String))
            ' Any checker on the bar returns an empty list before the board is scanned.
            If etat.Barre(csq.csf) > 0 Then Return aAjouter
            For source As Integer = 1 To 24
                If etat.Dames(csq.csf)(source) = 0 Then Continue For
                Dim dest As Integer = source + csn * de
                ' Moves ending off the board are skipped, so no bearing-off result is produced
                ' here.
                If dest < 1 OrElse dest > 24 Then Continue For
                ' A destination holding any opposing checker is skipped, even a single one.
                If etat.Dames(cso)(dest) > 0 Then Continue For
                Dim envers As Integer = source - csn * de
                Dim [case] = PointJoueurZone(csq.csf, source)
                ' The same distance in the opposite direction. With csn = 1 and de = 3, source 5
                ' gives 2, while source 2 gives -1 and is labelled "off".
                Dim caseOff = If(envers < 1 OrElse envers > 24, "off", PointJoueurZone(csq.csf, envers).ToString())
                Dim msg = $"{[case]}/{PointJoueurZone(csq.csf, dest)}"
                Dim mvt = csq.csl.PoserUneDame(etat, csq.csf, source, dest)
                aAjouter.Add((mvt, msg, $"{msg} au lieu de {[case]}/{caseOff}"))
            Next
            Return aAjouter
        End Function

        Private Sub AjouterUnCandidatAJouer(etat As EtatJeu, coup As String, envers As String)
            ' Returns at once when the position key is already in csp.
            If Not csp.Add(etat.Cle()) Then Return
            Dim ecart As Integer = csq.csl.EcartVisible(etat, csq.csg, csq.csh, csq.csf, Nothing, csq.csi, csq.csj, False)
            ' Only a strictly lower score replaces the best, so on ties the first candidate stays.
            If ecart < csq.csk.Item3 Then
                csq.csk = (envers, coup, ecart)
            End If
        End Sub
    End Class

    Friend NotInheritable Class kn

        Public csu As String
        Public csv As Integer
        Public csw As List(Of Integer)
        Public csx As Boolean
        Public csy As frmMatch
        Public csz As Func(Of KeyValuePair(Of Integer, (Integer, Integer)), Boolean)
        Public cta As Func(Of CheckerDetector.SlotDetectionResult, Boolean)
        Public ctb As Func(Of Integer, Integer)
        Public ctc As Func(Of (Integer, Integer), Integer)

        ''' <summary>
        ''' Copies only csu, csv, csw and csx. The form reference and the four delegates start
        ''' unset, and a Nothing argument leaves every field at its default.
        ''' </summary>
        Public Sub New(autre As frmMatch.kn)
            If autre IsNot Nothing Then
                csu = autre.csu
                csv = autre.csv
                csw = autre.csw
                csx = autre.csx
            End If
        End Sub

        Friend Function ctd(kvp As KeyValuePair(Of Integer, (Integer, Integer))) As Boolean
            Return kvp.Value.Item1 = csv
        End Function

        Friend Function cte(s As CheckerDetector.SlotDetectionResult) As Boolean
            Return s.Etat = csv
        End Function

        Friend Function ctf(z As Integer) As Integer
            Return csy.NumeroPourAffichageJoueur(z, csv)
        End Function

        Friend Function ctg(v As (Integer, Integer)) As Integer
            ' Picks the first tuple element for player 1 and the second for any other csv value.
            Return If(csv = 1, v.Item1, v.Item2)
        End Function

    End Class

    Partial Private NotInheritable Class ko

        ''' <summary>
        ''' Copies the twelve fields cth to cts when another instance is given, and otherwise leaves
        ''' them at their defaults.
        ''' </summary>
        Public Sub New(autre As frmMatch.ko)
            If autre IsNot Nothing Then
                cth = autre.cth
                cti = autre.cti
                ctj = autre.ctj
                ctk = autre.ctk
                ctl = autre.ctl
                ctm = autre.ctm
                ctn = autre.ctn
                cto = autre.cto
                ctp = autre.ctp
                ctq = autre.ctq
                ctr = autre.ctr
                cts = autre.cts
            End If
        End Sub

    End Class

End Class
