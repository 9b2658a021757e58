Imports Femto
Imports Femto.BackgammonTypes

' Corrections (job 9), deferred moves (job 11) and recalage (job 12) in the main window, behind the
' licence check.
' Black plays first from the start position; its right move is 53: 13/8 13/10.
Public Class CorrectionsDiffereTests
    Implements IDisposable

    Private Const Depart As String = "-b----E-C---eE---c-e----B-"
    Private Const ApresCoupNoir As String = "-b----E-C---cE-a-d-e----B-"
    Private ReadOnly _dossier As String = Path.Combine(Path.GetTempPath(), "femto-" & Guid.NewGuid().ToString("N"))
    Private ReadOnly _f As frmMatch

    Public Sub New()
        Directory.CreateDirectory(_dossier)
        _f = Demarrer()
        NouveauMatch(_f, Path.Combine(_dossier, "match.mat"))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _f.Close()
        Directory.Delete(_dossier, True)
    End Sub

    Private Function CelluleNoire() As ListViewItem.ListViewSubItem
        Return DirectCast(Champ(_f, "lvMoves"), ListView).Items(0).SubItems(3)
    End Function

    Private Function Mat() As String
        Return File.ReadAllText(CStr(Champ(_f, "_saveFileName")))
    End Function

    ' On the correction board (Black moves up the internal points): 13/8 is 12 to 17, 13/10 is 12 to 15.
    Private Sub JouerLeBonCoupEtValider()
        Appeler(_f, "JouerVersCorrection", 12, 17)
        Appeler(_f, "JouerVersCorrection", 12, 15)
        Appeler(_f, "CorrectionCoupValider")
    End Sub

    <Fact>
    Public Sub UnCoupCorrigeRemplaceLeCoupFauxDansLaListeEtLeMat()
        ' The analysis read 24/16 (internal 1 to 9); its move is inscribed as the program does.
        Dim avant = Appeler(_f, "EtatDepuisXgidRetraitement", Depart)
        Dim lu = Appeler(_f, "EtatDepuisXgidRetraitement", "-a----E-Ca--eE---c-e----B-")
        Dim deplacement = Nouveau("CoupApplicatif", ("Source", 1), ("Destination", 9), ("De", 5))
        Dim coups = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(deplacement.GetType())), IList)
        coups.Add(deplacement)
        Dim resultat = Nouveau("ResultatEtatApplicatif", ("Statut", "Conforme"), ("Coups", coups), ("DesJoues", New List(Of Integer) From {5, 3}))
        Appeler(_f, "MemoriserCoupAnalyse", 2, avant, lu, resultat, False, False)
        DirectCast(Champ(_f, "_moveManager"), MoveManager).SetCurrentPlayer(PlayerColor.Black)
        Fixer(_f, "_currentTurnDice", "53")
        Appeler(_f, "AddMoveToList", 1, 9, False)
        Appeler(_f, "SaveTurn")
        Appeler(_f, "AppliquerEtatAuPlateau", lu)
        Fixer(_f, "_etatPrecedent", Appeler(lu, "VersDictionnaire"))
        Assert.Equal("53: 24/16", CelluleNoire().Text)

        ' « Corriger ce coup… » on Black's cell, the right move on the board, then validation.
        Fixer(_f, "_ligneMenuCorrection", DirectCast(Champ(_f, "lvMoves"), ListView).Items(0))
        Fixer(_f, "_blancMenuCorrection", False)
        Appeler(_f, "CorrigerCeCoup_Click", Nothing, EventArgs.Empty)
        JouerLeBonCoupEtValider()

        Assert.Equal("53: 13/8 13/10", CelluleNoire().Text)
        Assert.Contains("  1) " & Space(38) & "53: 13/8 13/10", Mat())
        Assert.DoesNotContain("24/16", Mat())
    End Sub

    ' Black's move is not understood: the program decides « Differe » with the photo of the move,
    ' drawn and straightened as the capture does.
    Private Function MettreLeCoupNoirEnDiffere() As GestionnaireDiffere
        Dim warp = Path.Combine(_dossier, "warp.png")
        Using photo = PhotosPlateau.DessinerPhoto(ApresCoupNoir, 5, 3), redressee = New WarpEngine().CorrectPerspective(photo, PhotosPlateau.ProfilPourPhoto())
            redressee.Save(warp, Imaging.ImageFormat.Png)
        End Using
        Dim xgidAvant = Appeler(_f, "XgidAvantCoupPourDiffere", 2)
        Appeler(_f, "TraiterDiffereApresAnalyse", "Differe", "Differe", warp, 2, New List(Of Integer) From {3, 5}, xgidAvant, "Aucun coup légal", False, Nothing)
        Return DirectCast(Champ(_f, "_differe"), GestionnaireDiffere)
    End Function

    ' « Recaler maintenant » on the deferred cell, answered « Oui ».
    Private Sub RecalerMaintenant()
        Using New Repondeur(Function(fenetre, texte) DialogResult.Yes)
            Appeler(_f, "LancerRecalageEnCoursDeMatch")
        End Using
    End Sub

    <Fact>
    Public Sub UnCoupNonLuEstMisEnDiffereEtRetraiteDansLaListe()
        Dim differe = MettreLeCoupNoirEnDiffere()
        Assert.Equal("53: ????", CelluleNoire().Text)
        Assert.Contains("  1) " & Space(38) & "53: ????", Mat())
        Assert.Equal(1, differe.NombreARetraiter)
        Assert.NotNull(differe.ChargerPhoto(differe.CoupParCellule(0, False).FichierPhoto))

        RecalerMaintenant()
        JouerLeBonCoupEtValider()

        Assert.Equal("53: 13/8 13/10", CelluleNoire().Text)
        Assert.Contains("  1) " & Space(38) & "53: 13/8 13/10", Mat())
        Assert.Equal(0, differe.NombreARetraiter)
        ' The whole period is reprocessed: live play goes on from the position it reached.
        Assert.False(differe.EnDiffere)
    End Sub

    ' A sure proposal of the follow-up is already on the board: a click on the dice validates it.
    <Fact>
    Public Sub UnePropositionSureDuSuiviEstDejaJoueeAuRetraitement()
        Dim coup = MettreLeCoupNoirEnDiffere().CoupParCellule(0, False)
        Dim deplacements = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(GetType(frmMatch).GetNestedType("CoupApplicatif", Reflection.BindingFlags.NonPublic))), IList)
        deplacements.Add(Nouveau("CoupApplicatif", ("Source", 12), ("Destination", 17), ("De", 5)))
        deplacements.Add(Nouveau("CoupApplicatif", ("Source", 12), ("Destination", 15), ("De", 3)))
        coup.DesProposes = "53"
        coup.CoupsProposes = CStr(Appeler(_f, "CoderCoupsProposes", deplacements))
        coup.CleAvantProposee = CStr(Appeler(Appeler(_f, "EtatDepuisXgidRetraitement", Depart), "Cle"))
        coup.CleApresProposee = CStr(Appeler(Appeler(_f, "EtatDepuisXgidRetraitement", ApresCoupNoir), "Cle"))
        coup.EcartPhotoPropose = 0 : coup.EcartPhotoSuivantePropose = 0 : coup.PenaliteDesPropose = 0

        RecalerMaintenant()
        Appeler(_f, "CorrectionCoupValider")

        Assert.Equal("53: 13/8 13/10", CelluleNoire().Text)
    End Sub

    ' Live play went on from the 24/16 hypothesis: the reprocessed 13/8 13/10 does not lead to
    ' that position, and « Reprendre la période » puts the move back on the board.
    <Fact>
    Public Sub UnePeriodeQuiNeMenePasALaResynchroSeReprend()
        Dim differe = MettreLeCoupNoirEnDiffere()
        Dim hypothese = "XGID=-a----E-Ca--eE---c-e----B-:0:0:1:00:0:0:0:5:10"
        Appeler(_f, "TraiterDiffereApresAnalyse", "Resynchro", "Conforme", Path.Combine(_dossier, "warp.png"), 1, New List(Of Integer) From {6, 1}, hypothese, "", True, Nothing)
        Assert.False(differe.EnDiffere)

        RecalerMaintenant()
        Using New Repondeur(Function(fenetre, texte) DialogResult.Retry)
            JouerLeBonCoupEtValider()
        End Using

        Assert.Equal(1, differe.NombreARetraiter)
        Assert.True(CBool(Champ(_f, "CorrectionCoupEnCours")))
        ' « Annuler » stops the reprocessing and closes its photo windows.
        Appeler(_f, "InterrompreRetraitement")
    End Sub
    ' Job 12: in automatic mode the décrochage re-anchors the board on the move's photo at once;
    ' the move found there with the dice read replaces « ???? » and live play goes on.
    <Fact>
    Public Sub AuDecrochageLePlateauEstRecaleSurLaPhotoDuCoup()
        ' The calibration profile of the drawn photos, loaded as after a calibration.
        Dim profil = Path.Combine(_dossier, "profil.json")
        PhotosPlateau.ProfilPourPhoto().SaveModel(profil)
        DirectCast(Champ(_f, "_warpCalibration"), WarpCalibration).LoadModel(profil)
        Fixer(_f, "_modeAutomatique", True)
        Dim differe = MettreLeCoupNoirEnDiffere()
        ' The recalage waits for the camera, then reads the photo, on the window's message loop.
        Attendre(Function() Not CelluleNoire().Text.Contains("????"), 30)

        Assert.Equal("53: 13/8 13/10", CelluleNoire().Text)
        Assert.Contains("  1) " & Space(38) & "53: 13/8 13/10", Mat())
        Assert.False(differe.EnDiffere)
    End Sub

    ' The recalage sheet is open on the move's photo: « Recaler maintenant » starts no reprocessing.
    <Fact>
    Public Sub RecalerMaintenantEstRefusePendantLeRecalage()
        Dim profil = Path.Combine(_dossier, "profil.json")
        PhotosPlateau.ProfilPourPhoto().SaveModel(profil)
        DirectCast(Champ(_f, "_warpCalibration"), WarpCalibration).LoadModel(profil)
        MettreLeCoupNoirEnDiffere()
        Attendre(CType(Appeler(_f, "LancerRecalagePlateauAsync", Path.Combine(_dossier, "warp.png"), PlayerColor.White, 0), Task))
        Assert.True(CBool(Champ(_f, "CorrectionPositionEnCours")))

        RecalerMaintenant()

        Assert.False(CBool(Champ(_f, "RetraitementEnCours")))
    End Sub

    ' An unsure proposal of the follow-up is named in the status as the move list writes it.
    <Fact>
    Public Sub LaSuggestionDuSuiviSEcritCommeDansLaListe()
        MettreLeCoupNoirEnDiffere()
        Dim deplacements = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(GetType(frmMatch).GetNestedType("CoupApplicatif", Reflection.BindingFlags.NonPublic))), IList)
        deplacements.Add(Nouveau("CoupApplicatif", ("Source", 12), ("Destination", 17), ("De", 5)))
        deplacements.Add(Nouveau("CoupApplicatif", ("Source", 12), ("Destination", 15), ("De", 3)))
        ' The beam's best path: from its root, Black's 53, one checker off the photo (not sure).
        Dim noeud = Nouveau("NoeudFaisceau")
        Fixer(noeud, "Parent", Nouveau("NoeudFaisceau"))
        Fixer(noeud, "EcartPhoto", 2)
        Fixer(noeud, "Etape", Nouveau("EtapeRattrapage", ("Couleur", 2), ("De1", 5), ("De2", 3), ("Coups", deplacements),
            ("EtatAvant", Appeler(_f, "EtatDepuisXgidRetraitement", Depart)), ("Etat", Appeler(_f, "EtatDepuisXgidRetraitement", ApresCoupNoir))))
        Dim faisceau = DirectCast(Activator.CreateInstance(GetType(List(Of )).MakeGenericType(noeud.GetType())), IList)
        faisceau.Add(noeud)
        Appeler(_f, "ProposerCoupsDuFaisceau", faisceau, True)

        RecalerMaintenant()

        Assert.Contains("le suivi suggère foncées 5-3 : 13/8 13/10 (", Statut(_f))
    End Sub

    ' After « Corriger la position… » (a Black checker 13 to 9), Black's next move in the .xgid
    ' starts from the corrected position.
    <Fact>
    Public Sub LeCoupApresUneCorrectionDePositionPartDeLaPositionCorrigee()
        CliquerDeDuHaut(_f, 4)
        CliquerDeDuHaut(_f, 2)
        Glisser(_f, 8, 4)
        Glisser(_f, 6, 4)
        CliquerDesDuPlateau(_f)
        Appeler(_f, "CorrigerPosition_Click", Nothing, EventArgs.Empty)
        Glisser(_f, 12, 16)
        Appeler(_f, "Correction_Valider")
        CliquerDeDuHaut(_f, 6)
        CliquerDeDuHaut(_f, 4)
        Glisser(_f, 1, 7)
        Glisser(_f, 12, 16)
        CliquerDesDuPlateau(_f)

        Dim xgid = File.ReadAllLines(Path.ChangeExtension(CStr(Champ(_f, "_saveFileName")), ".xgid"))
        Assert.StartsWith("    avant le coup : XGID=-b--B-D-B---dE--ac-e----B-:", xgid.Last(Function(l) l.StartsWith("    avant le coup")))
    End Sub

    <Fact>
    Public Sub UnePeriodeOuverteApresUnRetraitNePrendPasLeNumeroDUneAutre()
        ' Two closed periods of one move each; the first one's move is removed, then a new period
        ' opens: its photos are named after its number, so that number must be free.
        Dim differe = GestionnaireDiffere.CreerPourMatch(Guid.NewGuid().ToString("N"), "Numeros")
        Dim premiere = differe.Decrocher("")
        differe.AjouterCoup(New CoupDiffere With {.IndexLigne = 0, .ColonneBlanc = True}, "")
        differe.Resynchroniser("", Nothing)
        Dim seconde = differe.Decrocher("")
        differe.AjouterCoup(New CoupDiffere With {.IndexLigne = 1, .ColonneBlanc = True}, "")
        differe.Resynchroniser("", Nothing)
        differe.RetirerCoups(premiere.Coups.ToList())
        Assert.NotEqual(seconde.Numero, differe.Decrocher("").Numero)
    End Sub

End Class
