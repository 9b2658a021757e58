' Nested helper types for frmMatch. SessionJugeMatch measures one circle on a warped image against
' a reference image and a per-colour, per-decor threshold, and reports accepted cases back to the
' owning form. The remaining classes are mostly plain data holders that pass state between the
' form's routines: pending dice rolls, deferred replay state built from chains of parent-linked
' nodes, XGID starting positions, end-of-game snapshots, move analyses and realignment
' explanations. FeuilleRecalage is a dialog that exposes the two dice selected in its combo boxes
' as an ordered pair.
Imports OpenCvSharp

Partial Public Class frmMatch
    Inherits Form

    ''' <summary>
    ''' Juge structurel strict pour la phase centre/superficielle.
    ''' </summary>
    Partial Private Class SessionJugeMatch
        Inherits SessionJugeDecor

        ''' <summary>
        ''' The form that receives NoterRejetReel when DecorIntact returns True.
        ''' </summary>
        Public Property Fenetre As frmMatch
        Public Property Calibration As WarpCalibration
        Public Property Reference As Mat
        ''' <summary>
        ''' Gain is passed unchanged to ReferenceDecor.FractionCercleLocale together with Reference.
        ''' </summary>
        Public Property Gain As Double()
        ''' <summary>
        ''' Indexed as (couleur, decor index). Because couleur runs from 1 to 3, the first dimension
        ''' needs an upper bound of at least 3. A NaN entry switches judging off for that pair.
        ''' </summary>
        Public Property Seuils As Double(,)

        ''' <summary>
        ''' Returns True only when the measured fraction is strictly below the threshold for this
        ''' colour and slot decor. That is also the only path on which the form records the case.
        ''' Both ByRef outputs come back NaN for any value that was not reached before an early
        ''' return.
        ''' </summary>
        Public Overrides Function DecorIntact(warp As Mat, numeroZone As Integer, numeroSlot As Integer, centreX As Double, centreY As Double, rayon As Double, couleur As Integer, ByRef fraction As Double, ByRef seuil As Double) As Boolean
            fraction = Double.NaN
            seuil = Double.NaN
            ' Only colours 1, 2 and 3 are judged. Any other value returns False before a threshold
            ' is read.
            If couleur < 1 OrElse couleur > 3 Then Return False
            Dim rect = ReferenceDecor.RectangleSlot(Calibration, numeroZone, numeroSlot)
            ' A slot rectangle with no width or height gives no area to classify, so the method
            ' stops here.
            If rect.Width <= 0 OrElse rect.Height <= 0 Then Return False
            Dim iDecor = QualificationDecor.DecorSlot(Calibration, numeroZone, numeroSlot, rect)
            ' seuil is assigned before the NaN test. A caller can therefore tell a disabled
            ' threshold (seuil NaN) from a failed measurement (seuil set, fraction NaN).
            seuil = Seuils(couleur, iDecor)
            If Double.IsNaN(seuil) Then Return False
            ' The property value is copied to a local so that exactly this instance is passed to
            ' the measurement and kept alive afterwards.
            Dim refLocale As Mat = Me.Reference
            fraction = ReferenceDecor.FractionCercleLocale(warp, refLocale, Gain, centreX, centreY, rayon)
            ' KeepAlive keeps these objects reachable until the measurement has returned.
            ' Otherwise a Mat could be collected, and its native memory released by its finalizer,
            ' while the call is still using it.
            GC.KeepAlive(refLocale)
            GC.KeepAlive(warp)
            GC.KeepAlive(Me)
            ' Worked example with seuil 0.20: a fraction of 0.12 continues to True, while 0.20 or
            ' 0.25 returns False. A NaN fraction also returns False.
            If Double.IsNaN(fraction) OrElse fraction >= seuil Then Return False
            Fenetre.NoterRejetReel(numeroZone, numeroSlot, iDecor, couleur, fraction, seuil)
            Return True
        End Function
    End Class


    ''' <summary>
    ''' One roll waiting for confirmation. Options holds the candidate die pairs, each with a
    ''' display text. Ligne is the list row the roll belongs to.
    ''' </summary>
    Private Class JetAConfirmer
        Public Property Ligne As ListViewItem
        Public Property Blanc As Boolean
        Public Property Numero As Integer
        Public Property Manche As Integer
        Public Property Joueur As BackgammonTypes.PlayerColor
        Public Property TexteInscrit As String = ""
        Public Property Options As New List(Of (De1 As Integer, De2 As Integer, Texte As String))
        Public Property Photo As Bitmap
        Public Property CoupIllegal As Boolean
        Public Property IndexDefaut As Integer
    End Class


    ''' <summary>
    ''' Deferred-play state kept across calls. CoupsDifferes starts as an empty list, while Ancre,
    ''' both arrays and Faisceau stay Nothing until assigned, and the counters start at zero.
    ''' </summary>
    Private Class ContexteDiffere
        Public EnDiffere As Boolean
        Public RattrapageAutorise As Boolean
        Public CoupsDifferes As New List(Of CoupDifferePourRattrapage)
        Public Ancre As EtatJeu
        Public MaisonClair As Boolean
        Public MaisonFoncee As Boolean
        Public ConformesConsecutifs As Integer
        Public AcceptablesConsecutifs As Integer
        Public PrecedenteClair() As Integer
        Public PrecedenteFonce() As Integer
        Public Faisceau As List(Of NoeudFaisceau)
        Public NotationAvantDecrochageConnue As Boolean
    End Class

    ''' <summary>
    ''' Following Parent from any node back to a node whose Parent is Nothing rebuilds one chain of
    ''' steps. Every node creates its own EtapeRattrapage, so nodes never share a step.
    ''' </summary>
    Private Class NoeudFaisceau
        Public Parent As NoeudFaisceau
        Public Etape As New EtapeRattrapage
        Public Score As Integer
        Public EcartPhoto As Integer
        Public PenaliteJet As Integer
        Public AmbiguIci As Boolean
        Public AmbiguChemin As Boolean
        Public DepuisAncre As Boolean
        Public DernierCoupIncertain As Boolean
    End Class

    ''' <summary>
    ''' Coups starts empty. EtatAvant and Etat hold the game state on either side of the step.
    ''' </summary>
    Private Class EtapeRattrapage
        Public Property Couleur As Integer
        Public Property De1 As Integer
        Public Property De2 As Integer
        Public Property Coups As New List(Of CoupApplicatif)
        Public Property EtatAvant As EtatJeu
        Public Property Etat As EtatJeu
    End Class

    ''' <summary>
    ''' Unlike NoeudFaisceau, Etape here is not created automatically and stays Nothing until a step
    ''' is assigned.
    ''' </summary>
    Private Class NoeudRattrapage
        Public Parent As NoeudRattrapage
        Public Etape As EtapeRattrapage
        Public Ambigu As Boolean
        Public Penalite As Integer
    End Class


    Private Class CoupDifferePourRattrapage
        Public Couleur As Integer
        Public De1 As Integer
        Public De2 As Integer
    End Class


    ''' <summary>
    ''' The defaults give White to move, a cube value of 1 and a cube owner of "center". These
    ''' values hold whenever the properties are not set.
    ''' </summary>
    Private Class DepartXgid
        Public Property Texte As String = ""
        Public Property Position As BackgammonTypes.BoardSnapshot
        Public Property Joueur As BackgammonTypes.PlayerColor = BackgammonTypes.PlayerColor.White
        Public Property Score1 As Integer
        Public Property Score2 As Integer
        Public Property Longueur As Integer
        Public Property Crawford As Boolean
        Public Property VideauValeur As Integer = 1
        Public Property VideauProprietaire As String = "center"
        Public Property InfosMatch As Boolean
    End Class


    ''' <summary>
    ''' Snapshot of the form's state taken at the end of a game. Several fields come in pairs, one
    ''' ending in Sauvegarde, that hold two copies of the same kind of data.
    ''' </summary>
    Private Class InstantaneFinManche
        Public DateMatch As Date
        Public Manche As Integer
        Public Score1 As Integer
        Public Score2 As Integer
        Public LongueurEffective As Integer
        Public ValeurVideau As Integer
        Public ProprietaireVideau As String
        Public PartieCrawford As Boolean
        Public CrawfordUtilise As Boolean
        Public Gagnant As BackgammonTypes.PlayerColor
        Public Points As Integer
        Public TypeVictoire As String
        Public FinParSortie As Boolean
        Public MatchTermine As Boolean
        Public LigneWins As ListViewItem
        ''' <summary>
        ''' Starts at -1 until a row index is stored.
        ''' </summary>
        Public IndexLigneWins As Integer = -1
        Public NombreLignesApresFin As Integer
        Public DepartConfirme As Boolean
        Public LignesMat As List(Of String)
        Public LigneBlancEnAttente As String
        Public NumeroTour As Integer
        Public NombreLignesListe As Integer
        Public DerniereLigne As ListViewItem
        Public DerniereLigneTag As Object
        Public DerniereLigneTextes As List(Of String)
        ''' <summary>
        ''' VB array bounds are inclusive, so this array has three slots, indexed 0 to 2.
        ''' </summary>
        Public CoupsMemorises(2) As CoupMemorise
        Public SnapshotAvantCoup As BackgammonTypes.BoardSnapshot
        Public PremierCoupXgidDeManche As Boolean
        Public Plateau As BackgammonTypes.BoardSnapshot
        Public EtatPrecedent As Dictionary(Of Integer, (Blancs As Integer, Noirs As Integer))
        Public BarrePrecedente As (Blancs As Integer, Noirs As Integer)
        Public SortiesPrecedentes As (Blancs As Integer, Noirs As Integer)
        Public EtatPrecedentSauvegarde As Dictionary(Of Integer, (Blancs As Integer, Noirs As Integer))
        Public BarrePrecedenteSauvegarde As (Blancs As Integer, Noirs As Integer)
        Public SortiesPrecedentesSauvegarde As (Blancs As Integer, Noirs As Integer)
        Public EcartsPlateauLive(,) As Integer
        Public EcartsPlateauLiveSauvegarde(,) As Integer
        Public DernierJoueurTraite As BackgammonTypes.PlayerColor
        Public DesDernierCoup As List(Of (Valeur As Integer, CentreX As Double, CentreY As Double))
        Public JoueurDernierCoup As BackgammonTypes.PlayerColor
        Public JoueurCourant As BackgammonTypes.PlayerColor
        Public JoueurActif As BackgammonTypes.PlayerColor
        Public PenduleTournait As Boolean
        Public PremierJetEnAttente As Boolean
        Public PremierJetBlanc As Integer
        Public PremierJetNoir As Integer
        Public DesDisponibles As List(Of Integer)
        Public AttenteDeuxiemeDe As Boolean
        Public JoueurApresPriseVideau As BackgammonTypes.PlayerColor
        Public PresentationEcartee As BackgammonTypes.PlayerColor
        Public De1 As Integer
        Public De2 As Integer
        Public ProprietaireDes As BackgammonTypes.PlayerColor
        Public Actif As BackgammonTypes.PlayerColor
        ''' <summary>
        ''' Nullable, so "nobody on roll" can be stored separately from either colour.
        ''' </summary>
        Public Trait? As BackgammonTypes.PlayerColor
        Public Ouverture As Boolean
        Public Videau As BoardPanel.EtatVideauPlateau
        Public SurfaceVideauReference As Integer
        Public PlaceVideauReference As String
        Public VideauBandePhoto As VideauBande
        Public PhotosNormalesVideauAbsent As Integer
        ''' <summary>
        ''' Nullable tuple, so a missing reference colour and position can be stored separately from
        ''' a found one.
        ''' </summary>
        Public CouleurVideauReference? As (Couleur As Integer, X As Double, Y As Double)
        Public VideauRefTrouve As Boolean
        Public VideauRefX As Double
        Public VideauRefY As Double
    End Class


    Private Class IssueChoisie
        Public Gagnant As BackgammonTypes.PlayerColor
        Public Points As Integer
        Public TypeVictoire As String
    End Class


    Private Class CoupAnalyse
        Public Property Couleur As Integer
        Public Property EtatAvant As EtatJeu
        Public Property EtatApres As EtatJeu
        Public Property De1 As Integer
        Public Property De2 As Integer
        Public Property Ouverture As Boolean
        Public Property Alternatives As List(Of JeuCandidat)
    End Class

    ''' <summary>
    ''' Links an analysed move to the player, move number, text and list row under which it was
    ''' written.
    ''' </summary>
    Private Class CoupMemorise
        Public Property Analyse As CoupAnalyse
        Public Property Joueur As BackgammonTypes.PlayerColor
        Public Property Blanc As Boolean
        Public Property Numero As Integer
        Public Property Texte As String
        Public Property Ligne As ListViewItem
    End Class


    ''' <summary>
    ''' Pairs a memorised move with the candidate play chosen to replace its notation.
    ''' </summary>
    Private Class CorrectionNotation
        Public Property Coup As CoupMemorise
        Public Property Jeu As JeuCandidat
    End Class


    ''' <summary>
    ''' Per-slot before/after photo measurement. The channel fields follow OpenCV's B, G, R order,
    ''' with one texture value for each photo.
    ''' </summary>
    Friend Class MesureSlotPhotoAvant
        Public Change As Boolean
        Public EcartCouleur As Double
        Public AvantB As Double
        Public AvantG As Double
        Public AvantR As Double
        Public ApresB As Double
        Public ApresG As Double
        Public ApresR As Double
        Public TextureAvant As Double
        Public TextureApres As Double
    End Class

    ''' <summary>
    ''' Defaults: no colour, empty label, no dice written (0, 0), no dice read, no rolls, and ParCle
    ''' set to True.
    ''' </summary>
    Private Class InfoCoupRecalage
        Public Couleur As Integer = 0
        Public Libelle As String = ""
        Public Avant As EtatJeu
        Public Cible As EtatJeu
        Public DesInscrits As (De1 As Integer, De2 As Integer) = (0, 0)
        Public DesLus As New List(Of Integer)
        Public Jets As New List(Of JeuCandidat)
        Public AuDecrochage As Boolean = False
        Public ParCle As Boolean = True
    End Class

    Private Class CoupACorrigerRecalage
        Public Coup As CoupDirectXgid
        Public Couleur As Integer
        Public Nom As String = ""
        Public Avant As EtatJeu
        Public Apres As EtatJeu
        Public Jeu As JeuCandidat
        Public Douteux As Boolean
        Public Jets As New List(Of String)
    End Class

    ''' <summary>
    ''' Statut starts as "aucun" with an empty list of moves to correct.
    ''' </summary>
    Private Class ExplicationRecalage
        Public Statut As String = "aucun"
        Public Coups As New List(Of CoupACorrigerRecalage)
        Public Texte As String = ""
    End Class

    ''' <summary>
    ''' Contexte volontairement limité au message.
    ''' </summary>
    Private Class DiagnosticCoupIllegal
        ''' <summary>
        ''' All three texts default to empty strings, never Nothing.
        ''' </summary>
        Public Message As String = ""
        Public Consigne As String = ""
        Public Journal As String = ""
    End Class


    ''' <summary>
    ''' Feuille de recalage : un encadré regroupant la photo, la
    ''' sélection des dés et les boutons d'action.
    ''' </summary>
    Partial Private Class FeuilleRecalage
        Inherits Form

        ' Largeur utile du texte.
        Private Const LargeurTexte As Integer = 520
        ''' <summary>
        ''' The owning match form. Being ReadOnly, it is fixed once the sheet is constructed.
        ''' </summary>
        Private ReadOnly _f As frmMatch
        ''' <summary>
        ''' Unlike the labels, the state and move info are not ReadOnly and can be replaced after
        ''' construction.
        ''' </summary>
        Private _etat As EtatJeu
        Private _info As InfoCoupRecalage
        Private ReadOnly _lblEntete As Label
        Private ReadOnly _lblConsigne As Label
        Private ReadOnly _lblNote As Label
        Private ReadOnly _lblVideauVu As Label
        Private ReadOnly _lblComptes As Label
        Private ReadOnly _lblAvis As Label
        Private ReadOnly _lblCoup As Label
        Private ReadOnly _lblJets As Label
        Private ReadOnly _pnlJets As FlowLayoutPanel
        Private ReadOnly _lblAvisDes As Label
        Private ReadOnly _lblTraitApresCoup As Label
        ' Public Property DeFort As Integer
        ' Public Property DeFaible As Integer
        ' Public Property DesGardesMalgreAvis As Boolean
        ' Public Property VideauValeur As Integer
        ' Public Property VideauProprietaire As String

        Public ReadOnly Property DesAffiches As (Fort As Integer, Faible As Integer)
            Get
                ' SelectedIndex is -1 when nothing is selected, so clamping to 0 makes an empty
                ' selection act like index 0.
                Dim a = Math.Max(0, _cbDe1.SelectedIndex)
                Dim b = Math.Max(0, _cbDe2.SelectedIndex)
                ' Index 0 counts as no die chosen. If either box is at 0, both dice are reported
                ' as 0.
                If a = 0 OrElse b = 0 Then Return (0, 0)
                ' The indexes are used directly as die values and ordered high then low. For
                ' example, indexes 2 and 5 give (5, 2), and 4 and 4 give (4, 4).
                Return (Math.Max(a, b), Math.Min(a, b))
            End Get
        End Property
    End Class


End Class
