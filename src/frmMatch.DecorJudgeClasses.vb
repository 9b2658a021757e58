' These helper classes sit inside the match window and hold the data used to judge the board and
' to report on bench replays. The bench tally has two paths. Each compared dice roll feeds the
' direct or deferred counters and a confusion table. Separately, a "current period" opens when
' play drops out of live, counts the moves made inside it, and is closed with a reason.
' LignesBilan then turns both the counters and the periods into report lines. A period must be
' open before moves are counted, and opening a new one closes any period still open.
Option Strict On

Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Un choix de la liste de correction : le jeu retenu et le texte qui
    ''' s'affiche dans la liste.
    ''' </summary>
    Private Class ChoixJeuCorrection

        Public Property Jeu As JeuCandidat

        Public Property Texte As String

        ''' <summary>
        ''' The named tuple is split into the two properties, so callers can build the entry from a
        ''' (Jeu, Texte) pair.
        ''' </summary>
        Public Sub New(choix As (Jeu As JeuCandidat, Texte As String))
            Jeu = choix.Jeu
            Texte = choix.Texte
        End Sub

        ''' <summary>
        ''' A list that shows an object by calling ToString will display Texte here, while Jeu stays
        ''' attached to the selected entry.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return Texte
        End Function

    End Class

    Private Class EssaiCoupPrecedent

        Public Property Jeu As JeuCandidat

        Public Property Reference As EtatJeu

        Public Property Resultat As ResultatEtatApplicatif

    End Class

    Private Class MesureSlotDecor
        Public Property Zone As Integer
        Public Property Slot As Integer
        Public Property Rect As Rect
        Public Property Decor As Integer
        Public Property Occupation As Integer
        Public Property Detection As CheckerDetector.SlotDetectionResult

        Public Property Masque As Boolean

        ''' <summary>NaN tant qu'elle n'est pas denombree.</summary>
        Public Property Fraction As Double = Double.NaN

        Public Property Action As String = ""

        Public Property RejetSimule As String = ""

        Public Property CentreRejetX As Integer

        Public Property CentreRejetY As Integer

        Public Property RayonRejet As Integer

        Public ReadOnly Property EstBarre As Boolean
            Get
                ' Zone 25 stands for the bar rather than a point, and Nom uses Slot to tell its
                ' top from its bottom.
                Return Zone = 25
            End Get
        End Property

        ''' <summary>La couleur lue (1, 2 ou 3) ; 0 si aucune couleur n'est lue.</summary>
        Public ReadOnly Property CouleurLue As Integer
            Get
                ' With no detection result there is no colour at all.
                If Detection Is Nothing Then Return 0
                If Detection.Etat = 1 _
                        OrElse Detection.Etat = 2 _
                        OrElse Detection.Etat = 3 Then Return Detection.Etat
                ' When Etat is not 1, 2 or 3 but a circle of unknown colour was seen, the slot
                ' still reads as colour 3. For example, Etat 0 with CercleCouleurInconnue gives 3.
                If Detection.CercleCouleurInconnue Then Return 3
                Return 0
            End Get
        End Property

        Public ReadOnly Property CercleVu As Boolean
            Get
                ' The unknown-colour case counts as a seen circle because it maps to 3.
                Return CouleurLue <> 0
            End Get
        End Property

        Public ReadOnly Property Nom As String
            Get
                ' Slot 0 names the top bar, and any other slot on zone 25 names the bottom bar.
                If EstBarre Then Return If(Slot = 0, "barre haut", "barre bas")
                Return $"zone {Zone} slot {Slot}"
            End Get
        End Property

    End Class

    ''' <summary>
    ''' Le juge de la base de decor intacte : sa session est ouverte par
    ''' cette fenetre.
    ''' </summary>
    Private Class JugeDecorMatch
        Inherits JugeDecorIntact
        Private ReadOnly _fenetre As frmMatch

        Public Sub New(fenetre As frmMatch)
            _fenetre = fenetre
        End Sub

        Public Overrides Function Ouvrir(warpCalibration As WarpCalibration, warp As Mat) As SessionJugeDecor
            ' The judge keeps no session state of its own. Each opening is delegated to the
            ' window, which builds the session from the calibration and the warped image.
            Return _fenetre.OuvrirSessionJugeDecor(warpCalibration, warp)
        End Function

    End Class

    ''' <summary>
    ''' La session du jugement de la pose.
    ''' </summary>
    Partial Private Class SessionJugeMatch
        Inherits SessionJugeDecor
    End Class

    Partial Private Class BilanCausesBanc

        ''' <summary>
        ''' Only Justes and Faux count as comparisons, split by enDiffere. Illisibles has its own
        ''' count, and any other state changes nothing.
        ''' </summary>
        Public Sub CompterDes(etat As EtatDesBanc, ecarts As List(Of (Integer, Integer)), enDiffere As Boolean)
            Select Case etat
                Case EtatDesBanc.Justes, EtatDesBanc.Faux
                    If enDiffere Then _comparesDiffere += 1 Else _comparesDirect += 1
                    If etat = EtatDesBanc.Faux Then
                        If enDiffere Then _fauxDiffere += 1 Else _fauxDirect += 1
                        ' _unsLus rises once per wrong roll, however many dice were read as 1.
                        ' With ecarts [(5,1),(3,1)] it gains 1, while "5 lu 1" and "3 lu 1" each
                        ' gain 1. For a Faux roll, ecarts must not be Nothing, or Any throws.
                        If ecarts.Any(Function(x) x.Item2 = 1) Then _unsLus += 1
                        For Each confusion In ecarts
                            Dim cle = $"{confusion.Item1} lu {confusion.Item2}"
                            Dim nombre As Integer = 0
                            ' A key not yet present leaves nombre at 0, so its first confusion is
                            ' stored as 1.
                            _confusions.TryGetValue(cle, nombre)
                            _confusions(cle) = nombre + 1
                        Next
                    End If
                Case EtatDesBanc.Illisibles
                    _illisibles += 1
            End Select
        End Sub

        ''' <summary>
        ''' The move that triggered the dropout is counted in the new period straight away.
        ''' </summary>
        Public Sub OuvrirPeriode(periode As PeriodeCauseBanc, etat As EtatDesBanc)
            ' un decrochage survenu sans que le precedent ait rejoint le live
            FermerPeriode("nouveau décrochage sans retour au live")
            PeriodeCourante = periode
            Periodes.Add(periode)
            CompterCoupPeriode(etat)
        End Sub

        Public Sub CompterCoupPeriode(etat As EtatDesBanc)
            ' Moves counted while no period is open are ignored.
            If PeriodeCourante Is Nothing Then Return
            ' Coups counts every move, including ones with unreadable dice. JetsCompares only
            ' counts Justes and Faux.
            PeriodeCourante.Coups += 1
            Select Case etat
                Case EtatDesBanc.Justes
                    PeriodeCourante.JetsCompares += 1
                Case EtatDesBanc.Faux
                    PeriodeCourante.JetsCompares += 1
                    PeriodeCourante.JetsFaux += 1
                Case EtatDesBanc.Illisibles
                    PeriodeCourante.JetsIllisibles += 1
            End Select
        End Sub

        Public Sub FermerPeriode(fin As String)
            ' A period that is already closed keeps its first reason, because a second call finds
            ' no current period.
            If PeriodeCourante Is Nothing Then Return
            PeriodeCourante.Fin = fin
            PeriodeCourante = Nothing
        End Sub

        Public Function LignesBilan(enchaine As Boolean) As List(Of String)
            Dim lignes As New List(Of String) From {
                "",
                "Cause des décrochages (voir CAUSE DES DÉCROCHAGES) :"}
            If Not enchaine Then
                ' hors du mode enchaine le banc ne decroche pas : seuls les
                ' des sont compares
                lignes.Add("  sans objet hors du mode enchaîné (le banc ne décroche pas) ; seuls les dés sont comparés ci-dessous.")
            ElseIf Periodes.Count = 0 Then
                lignes.Add("  aucun décrochage.")
            Else
                ' Provoked dropouts are found by subtracting the spontaneous ones from the total.
                ' With 5 periods of which 2 have CauseProvoque, the line reads "5 décrochage(s),
                ' dont 2 provoqué(s) ; 3 spontané(s)".
                Dim spontanes = Periodes.Where(Function(p) p.Cause <> CauseProvoque).ToList()
                lignes.Add($"  {Periodes.Count} décrochage(s), dont {Periodes.Count - spontanes.Count} provoqué(s) ; " &
                    $"{spontanes.Count} spontané(s) :")
                ' Causes are listed from the most frequent down, with each percentage taken over
                ' the spontaneous periods only.
                Dim parCause = spontanes.GroupBy(Function(p) p.Cause).
                    OrderByDescending(Function(g) g.Count()).ToList()
                For Each groupe In parCause
                    Dim unLus = groupe.Count(Function(p) p.UnLu)
                    lignes.Add($"    {groupe.Key} : {groupe.Count()} ({Pourcentage(groupe.Count(), spontanes.Count)})" &
                            If(unLus > 0, $" — dont {unLus} avec un « 1 » lu à la place du vrai dé", ""))
                Next
                ' If every dropout was provoked, the line about movement alone is left out.
                If spontanes.Count > 0 Then
                    Dim deplacementSeul = spontanes.Where(Function(p) p.DeplacementSeul = DeplacementSeulOui).Count()
                    Dim position = spontanes.Where(Function(p) p.DeplacementSeul = DeplacementSeulPosition).Count()
                    lignes.Add($"  Le déplacement seul (21 jets) aurait évité : {deplacementSeul} décrochage(s) spontané(s) sur {spontanes.Count} " &
                            $"(coup et jet uniques) ; {position} autre(s) avec la position seulement (le dé tranche).")
                End If
                ' These totals cover spontaneous periods only, while the detail list below shows
                ' every period, provoked ones included.
                Dim totalCoups = spontanes.Sum(Function(p) p.Coups)
                Dim totalJets = spontanes.Sum(Function(p) p.JetsCompares)
                Dim totalFaux = spontanes.Sum(Function(p) p.JetsFaux)
                lignes.Add($"  Différés spontanés : {totalCoups} coup(s) en différé ; jets lus faux {totalFaux} sur {totalJets} comparé(s)" _
                        & If(spontanes.Sum(Function(p) p.JetsIllisibles) > 0, $", {spontanes.Sum(Function(p) p.JetsIllisibles)} illisible(s)", "") & ".")
                lignes.Add("  Périodes :")
                ' le detail de chaque decrochage, avec l'heure, la photo et le coup
                For Each periode In Periodes
                    lignes.Add($"    {periode.Heure} {periode.Photo} — {periode.Coup} — {periode.Cause} — déplacement seul : {periode.DeplacementSeul} — " &
                            $"{periode.Coups} coup(s) en différé, jets faux {periode.JetsFaux}/{periode.JetsCompares}" &
                            If(periode.JetsIllisibles > 0, $", {periode.JetsIllisibles} illisible(s)", "") &
                            $" — fin : {periode.Fin}")
                Next
            End If
            lignes.Add("")
            lignes.Add("Dés lus comparés au coup vrai (photos rejouées, coup connu) :")
            lignes.Add($"  en direct : {_fauxDirect} jet(s) faux sur {_comparesDirect} ({Pourcentage(_fauxDirect, _comparesDirect)})")
            ' The deferred line always appears in chained mode. Outside it, the line appears only
            ' if some photos were compared while deferred.
            If enchaine Then
                lignes.Add($"  pendant le différé, décrochage compris : {_fauxDiffere} jet(s) faux sur {_comparesDiffere} " &
                       $"({Pourcentage(_fauxDiffere, _comparesDiffere)})")
            ElseIf _comparesDiffere > 0 Then
                lignes.Add($"  photos mises en différé en match : {_fauxDiffere} jet(s) faux sur {_comparesDiffere} " &
                       $"({Pourcentage(_fauxDiffere, _comparesDiffere)})")
            End If
            lignes.Add($"  illisibles (moins de deux dés) : {_illisibles}")
            ' The count of 1s read in place of the true die is measured against all wrong rolls,
            ' direct and deferred together.
            Dim fauxTotal = _fauxDirect + _fauxDiffere
            If fauxTotal > 0 Then
                lignes.Add($"  jets faux avec un « 1 » lu à la place du vrai dé : {_unsLus} sur {fauxTotal}")
                ' Confusions are listed by count, largest first, with ties sorted by the "true lu
                ' read" key text.
                Dim confusions = _confusions.OrderByDescending(Function(kv) kv.Value).ThenBy(Function(kv) kv.Key).ToList()
                lignes.Add("  confusions (vrai lu) : " & String.Join(" ; ", confusions.Select(Function(kv) $"{kv.Key} : {kv.Value}")))
            End If
            Return lignes
        End Function

        Private Shared Function Pourcentage(n As Integer, total As Integer) As String
            ' A zero or negative total gives a dash instead of dividing by zero.
            If total <= 0 Then Return "—"
            ' The share is rounded to a whole percent. For example, 2 of 3 gives "67 %".
            Return $"{100.0 * n / total:0} %"
        End Function

    End Class

End Class
