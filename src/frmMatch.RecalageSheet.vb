' A correction sheet for recalibrating the board: it lets the user confirm or correct the dice of
' the last move, the cube value and owner, and the player on roll, then validate or cancel. The
' constructor builds four titled groups and seeds them from the owner form f (cube value and
' owner, _recalageJoueurAuTrait, and the dice kept from the previous sheet). The owner calls
' Actualiser with a game state, which asks f for the move info, rebuilds the roll buttons and
' refreshes the dice verdict. Validate runs LireValeurs to fill the public result fields, then
' sends the "valider" command to f, while Cancel sends "annuler". The _chargement flag mutes the
' change handlers during programmatic updates, and a user close is refused until
' FermerDefinitivement is called.
Imports Femto.BackgammonTypes
Partial Public Class frmMatch
    Inherits Form

    ' ------------------------------------------------------------------
    '  Feuille de correction du plateau

    Partial Private Class FeuilleRecalage
        Inherits Form

        Private ReadOnly _btnPhoto As New Button()
        ''' <summary>
        ''' In both dice combos, item 0 is "?" and items 1 to 6 are the faces, so SelectedIndex is
        ''' read directly as the die value everywhere in the sheet.
        ''' </summary>
        Private ReadOnly _cbDe1 As New ComboBox()
        Private ReadOnly _cbDe2 As New ComboBox()
        Private ReadOnly _btnEffacer As New Button()

        Private ReadOnly _cbVideau As New ComboBox()
        ''' <summary>
        ''' Candidate cube values. The combo's items are built from this list in the same order, and
        ''' the chosen value is later read back as _valeursVideau(SelectedIndex), so the two must
        ''' stay aligned. The constructor inserts the current cube value and re-sorts the list if
        ''' that value is missing.
        ''' </summary>
        Private ReadOnly _valeursVideau As New List(Of Integer) From {1, 2, 4, 8, 16, TailleIconeFemtoSousMenu, 64}
        Private ReadOnly _rbCentre As New RadioButton()
        Private ReadOnly _rbVideauBlanc As New RadioButton()
        Private ReadOnly _rbVideauNoir As New RadioButton()
        Private ReadOnly _rbTraitBlanc As New RadioButton()
        Private ReadOnly _rbTraitNoir As New RadioButton()
        Private ReadOnly _btnValider As New Button()
        Private ReadOnly _btnAnnuler As New Button()

        ''' <summary>
        ''' True during construction and around programmatic changes; Des_Changes and Trait_Change
        ''' exit at once while it is set, so filling controls from code is never mistaken for a user
        ''' choice.
        ''' </summary>
        Private _chargement As Boolean = True
        ''' <summary>
        ''' Reset to 1 each time ChoisirDes sets both dice.
        ''' </summary>
        Private _prochainDe As Integer = 1
        ''' <summary>
        ''' Once set (the user changed a die combo, or dice were carried over from the last sheet),
        ''' ChargerCoup no longer overwrites the dice with the proposed roll.
        ''' </summary>
        Private _desChoisis As Boolean = False

        ''' <summary>
        ''' Read by OnFormClosing; only FermerDefinitivement sets it.
        ''' </summary>
        Private _fermetureAutorisee As Boolean = False

        ' Valeurs lues par LireValeurs
        Public DeFort As Integer = 0
        ''' <summary>
        ''' Results written by LireValeurs only on success: DeFort is always &gt;= DeFaible, and
        ''' both are 0 when no dice were given or there is no move to correct.
        ''' </summary>
        Public DeFaible As Integer = 0
        ''' <summary>
        ''' True when both dice were given but AvisJetRecalage judged them unfavourable.
        ''' </summary>
        Public DesGardesMalgreAvis As Boolean = False
        Public VideauValeur As Integer = 1
        ''' <summary>
        ''' One of "center", "white" or "black", as produced by LireValeurs.
        ''' </summary>
        Public VideauProprietaire As String = "center"

        ''' <summary>Ferme la feuille, en passant outre le refus de fermeture
        ''' par l'utilisateur.</summary>
        Public Sub FermerDefinitivement()
            ' Must be set before Close, otherwise OnFormClosing would cancel this close too.
            _fermetureAutorisee = True
            Close()
        End Sub

        Protected Overrides Sub OnFormClosing(e As FormClosingEventArgs)
            ' Pas de fermeture par l'utilisateur tant qu'un test de recalage
            ' est en cours : on propose plutôt de le valider ou de l'annuler.
            If Not _fermetureAutorisee AndAlso e.CloseReason = CloseReason.UserClosing Then
                ' Only closes initiated by the user are cancelled; any other close reason goes
                ' through to the base handler.
                e.Cancel = True
            Else
                MyBase.OnFormClosing(e)
            End If
        End Sub

        Public Sub New(f As frmMatch)
            ' Every text, shared recalibration state and command goes through this owner
            ' reference.
            _f = f
            Text = f.TexteFenetre("recalagePlateau.feuille.Titre", "Repartir de la position du plateau")
            FormBorderStyle = Windows.Forms.FormBorderStyle.FixedToolWindow
            ControlBox = False         ' ni agrandir ni fermer : il faut valider ou annuler
            MaximizeBox = False
            MinimizeBox = False
            ShowInTaskbar = False
            StartPosition = FormStartPosition.Manual
            AutoSize = True
            AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink
            ' Lets form-level key handling see keystrokes before the focused control does.
            KeyPreview = True
            Font = New Font(f.Font.FontFamily, 10)
            Padding = New Padding(8)

            ' Top-down root column holding the four groups, the button bar and the footer label.
            Dim racine = Colonne()
            racine.Location = New Point(8, 8)

            _lblEntete = Etiquette("")
            _lblEntete.Font = New Font(Font.FontFamily, TaillePoliceEditeurMat, FontStyle.Bold)
            racine.Controls.Add(_lblEntete)

            ' ① Le plateau
            Dim colGroupe As FlowLayoutPanel = Nothing
            ' NouveauGroupe returns the GroupBox and fills colGroupe through ByRef with its inner
            ' column, so children must be added to colGroupe after this call.
            racine.Controls.Add(NouveauGroupe(f.TexteFenetre("recalagePlateau.feuille.GroupePlateau", "① Le plateau"), colGroupe))
            _lblConsigne = Etiquette("")
            colGroupe.Controls.Add(_lblConsigne)
            _lblNote = Etiquette("")
            _lblNote.ForeColor = Color.DarkOrange
            ' Stays hidden until AfficherConsigne receives a non-empty note; _lblAvis below
            ' likewise stays hidden until AfficherAvis gets text.
            _lblNote.Visible = False
            colGroupe.Controls.Add(_lblNote)
            _lblVideauVu = Etiquette("")
            colGroupe.Controls.Add(_lblVideauVu)
            _lblComptes = Etiquette("")
            _lblComptes.ForeColor = Color.DimGray
            colGroupe.Controls.Add(_lblComptes)
            _lblAvis = Etiquette("")
            _lblAvis.ForeColor = Color.Firebrick
            _lblAvis.Font = New Font(Font, FontStyle.Bold)
            _lblAvis.Visible = False
            colGroupe.Controls.Add(_lblAvis)
            _btnPhoto.Text = f.TexteFenetre("recalagePlateau.feuille.Photo", "Nouvelle photo (Espace)")
            _btnPhoto.AutoSize = True
            AddHandler _btnPhoto.Click, AddressOf Photo_Click
            colGroupe.Controls.Add(_btnPhoto)

            ' ② Les dés du coup
            Dim colCoup As FlowLayoutPanel = Nothing
            racine.Controls.Add(NouveauGroupe(f.TexteFenetre("recalagePlateau.feuille.GroupeDes", "② Les dés du coup"), colCoup))
            _lblCoup = Etiquette("")
            _lblCoup.Font = New Font(Font, FontStyle.Bold)
            colCoup.Controls.Add(_lblCoup)
            colCoup.Controls.Add(Etiquette(f.TexteFenetre("recalagePlateau.feuille.ConsigneDes",
                "Regardez les dés réels du coup. Si les dés proposés ne sont pas les bons, cliquez le bon jet ou choisissez les deux dés (clavier : deux chiffres de 1 à 6, Retour arrière efface).")))
            _lblJets = Etiquette("")
            colCoup.Controls.Add(_lblJets)
            ' Les boutons-jets passent à la ligne au-delà de la largeur du texte.
            _pnlJets = New FlowLayoutPanel() With {
                .FlowDirection = FlowDirection.LeftToRight, .WrapContents = True,
                .AutoSize = True, .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink,
                .MaximumSize = New Size(LargeurTexte, 0), .Margin = New Padding(0)}
            colCoup.Controls.Add(_pnlJets)
            Dim rowDes = Ligne()
            rowDes.Controls.Add(Etiquette(f.TexteFenetre("recalagePlateau.fenetre.Des", "Dés joués :")))

            For Each cb As ComboBox In {_cbDe1, _cbDe2}
                cb.DropDownStyle = ComboBoxStyle.DropDownList
                cb.Width = 56
                cb.Items.AddRange({"?", "1", "2", "3", "4", "5", "6"})
                cb.SelectedIndex = 0
                ' The handler is attached after SelectedIndex = 0, so the initial selection never
                ' reaches Des_Changes.
                AddHandler cb.SelectedIndexChanged, AddressOf Des_Changes
                rowDes.Controls.Add(cb)
            Next
            _btnEffacer.Text = f.TexteFenetre("recalagePlateau.fenetre.Effacer", "Effacer")
            _btnEffacer.AutoSize = True
            ' Clearing goes through ChoisirDes, so it resets both combos to "?" without marking
            ' the dice as chosen by the user.
            AddHandler _btnEffacer.Click, Sub() ChoisirDes(0, 0)
            rowDes.Controls.Add(_btnEffacer)
            colCoup.Controls.Add(rowDes)
            _lblAvisDes = Etiquette("")
            colCoup.Controls.Add(_lblAvisDes)

            ' ③ Le videau
            Dim colVideau As FlowLayoutPanel = Nothing
            racine.Controls.Add(NouveauGroupe(f.TexteFenetre("recalagePlateau.feuille.GroupeVideau", "③ Le videau"), colVideau))
            Dim rowVideau = Ligne()
            rowVideau.Controls.Add(Etiquette(f.TexteFenetre("recalagePlateau.fenetre.Valeur", "Valeur :")))
            ' A cube value of 0 or below is treated as 1.
            Dim valeurVideau = Math.Max(1, f.boardPanel.CubeValue)
            If Not _valeursVideau.Contains(valeurVideau) Then
                _valeursVideau.Add(valeurVideau)
                _valeursVideau.Sort()
            End If
            _cbVideau.DropDownStyle = ComboBoxStyle.DropDownList
            _cbVideau.Width = EcartGrisChiffresRelatifs
            For Each v In _valeursVideau
                _cbVideau.Items.Add(v.ToString)
            Next
            rowVideau.Controls.Add(_cbVideau)

            _rbCentre.Text = f.TexteFenetre("recalagePlateau.fenetre.VideauCentre", "au centre")
            _rbVideauBlanc.Text = f.TexteFenetre("recalagePlateau.fenetre.VideauA", "à {0}", f.NomJoueurCouleur(PlayerColor.White))
            _rbVideauNoir.Text = f.TexteFenetre("recalagePlateau.fenetre.VideauA", "à {0}", f.NomJoueurCouleur(PlayerColor.Black))
            ' These three radio buttons share rowVideau as parent, so WinForms makes them mutually
            ' exclusive; the trait buttons sit in their own row and form a separate group.
            For Each rb In {_rbCentre, _rbVideauBlanc, _rbVideauNoir}
                rb.AutoSize = True
                rb.Margin = New Padding(6, 4, 6, 3)
                rowVideau.Controls.Add(rb)
            Next
            colVideau.Controls.Add(rowVideau)

            ' ④ Le joueur au trait (qui va lancer les dés)
            Dim colTrait As FlowLayoutPanel = Nothing
            racine.Controls.Add(NouveauGroupe(f.TexteFenetre("recalagePlateau.feuille.GroupeTrait", "④ Le joueur au trait (qui va lancer les dés)"), colTrait))
            Dim rowTrait = Ligne()
            _rbTraitBlanc.Text = f.NomJoueurCouleur(PlayerColor.White)
            _rbTraitNoir.Text = f.NomJoueurCouleur(PlayerColor.Black)
            For Each rb In {_rbTraitBlanc, _rbTraitNoir}
                rb.AutoSize = True
                rb.Margin = New Padding(6, 4, 12, 3)
                ' CheckedChanged fires on both the button being unchecked and the one being
                ' checked; Trait_Change filters out the unchecked one.
                AddHandler rb.CheckedChanged, AddressOf Trait_Change
                rowTrait.Controls.Add(rb)
            Next
            colTrait.Controls.Add(rowTrait)
            ' Indication du trait après le coup, sous les boutons du trait.
            _lblTraitApresCoup = Etiquette("")
            _lblTraitApresCoup.ForeColor = Color.DarkBlue
            _lblTraitApresCoup.Visible = False
            colTrait.Controls.Add(_lblTraitApresCoup)

            Dim barre = Ligne()
            _btnValider.Text = f.TexteFenetre("recalagePlateau.feuille.Valider", "Valider (Entrée)")
            _btnValider.AutoSize = True
            _btnValider.MinimumSize = New Size(160, 38)
            _btnValider.Font = New Font(Font.FontFamily, TaillePoliceEditeurMat, FontStyle.Bold)
            _btnValider.BackColor = Color.FromArgb(205, 240, 205)
            AddHandler _btnValider.Click, AddressOf Valider_Click
            barre.Controls.Add(_btnValider)
            _btnAnnuler.Text = f.TexteFenetre("recalagePlateau.feuille.Annuler", "Annuler (rien n'est changé)")
            _btnAnnuler.AutoSize = True
            _btnAnnuler.MinimumSize = New Size(0, 38)
            ' Cancel does not close the sheet itself; it forwards the "annuler" command to the
            ' owner.
            AddHandler _btnAnnuler.Click, Sub() _f.Edition_Commande(_f, "annuler")
            barre.Controls.Add(_btnAnnuler)
            racine.Controls.Add(barre)
            racine.Controls.Add(Etiquette(f.TexteFenetre("recalagePlateau.feuille.PiedValider",
                "Valider : Entrée, ou la pendule du joueur qui vient de jouer.")))

            ' Enter triggers Valider_Click through AcceptButton.
            AcceptButton = _btnValider
            Controls.Add(racine)

            ' Réglages initiaux
            _cbVideau.SelectedIndex = Math.Max(0, _valeursVideau.IndexOf(valeurVideau))
            ' A cube at 1 is forced to the centre whatever the stored owner; otherwise the
            ' normalized owner picks the radio, and any value other than "white" or "black" falls
            ' back to the centre.
            Select Case If(valeurVideau = 1, "center", frmMatch.NormaliserProprietaireVideau(f.boardPanel.CubeOwner))
                Case "white" : _rbVideauBlanc.Checked = True
                Case "black" : _rbVideauNoir.Checked = True
                Case Else : _rbCentre.Checked = True
            End Select
            ' Run after the owner radio is preset: with a value above 1 it unchecks the centre, so
            ' if the owner had normalized to centre, no radio remains checked and LireValeurs will
            ' ask for one.
            AppliquerReglesVideau()
            ' Attached only after the initial selection, so setting the index above does not run
            ' the rules a second time.
            AddHandler _cbVideau.SelectedIndexChanged, Sub() AppliquerReglesVideau()
            ' _chargement is still True here, so Trait_Change ignores this initial check.
            If f._recalageJoueurAuTrait = PlayerColor.Black Then _rbTraitNoir.Checked = True Else _rbTraitBlanc.Checked = True

            ' Dice are restored only when both are at least 1; marking them as chosen keeps the
            ' first Actualiser from replacing them with the proposed roll.
            If f._recalageDesDerniereFenetre.Item1 >= 1 AndAlso f._recalageDesDerniereFenetre.Item2 >= 1 Then
                ' Dés repris de la dernière feuille
                ChoisirDes(f._recalageDesDerniereFenetre.Item1, f._recalageDesDerniereFenetre.Item2)
                _desChoisis = True
            End If
            ' From here on, combo and radio changes are treated as user actions.
            _chargement = False
        End Sub

        ' ----- construction visuelle -----

        Private Shared Function Colonne() As FlowLayoutPanel
            Return New FlowLayoutPanel() With {.FlowDirection = FlowDirection.TopDown, .WrapContents = False, .AutoSize = True, .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink, .Margin = New Padding(0)}
        End Function

        Private Shared Function Ligne() As FlowLayoutPanel
            Return New FlowLayoutPanel() With {.FlowDirection = FlowDirection.LeftToRight, .WrapContents = False, .AutoSize = True, .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink, .Margin = New Padding(0, 2, 0, 2)}
        End Function

        Private Shared Function Etiquette(texte As String) As Label
            Return New Label() With {.Text = texte, .AutoSize = True, .MaximumSize = New Size(LargeurTexte, 0), .Margin = New Padding(3, 4, 3, 3)}
        End Function

        Private Shared Function NouveauGroupe(titre As String, ByRef contenu As FlowLayoutPanel) As GroupBox
            Dim g = New GroupBox() With {.Text = titre, .AutoSize = True, .AutoSizeMode = Windows.Forms.AutoSizeMode.GrowAndShrink,
                                         .Margin = New Padding(0, 4, 0, 6), .MinimumSize = New Size(540, 0)}
            ' Bold applies to the group title; the inner column below is reset to regular so its
            ' contents are not bold.
            g.Font = New Font(g.Font, FontStyle.Bold)
            contenu = Colonne()
            contenu.Font = New Font(g.Font, FontStyle.Regular)
            ' Places the content column below the group title.
            contenu.Location = New Point(8, 22)
            g.Controls.Add(contenu)
            Return g
        End Function

        ' ----- actualisation de la feuille -----

        Public Sub AfficherConsigne(entete As String, consigne As String, note As String, videauVu As String)
            _lblEntete.Text = entete
            _lblConsigne.Text = consigne
            _lblNote.Text = note
            ' VB compares a Nothing string as equal to "", so both Nothing and an empty note hide
            ' the label.
            _lblNote.Visible = (note <> "")
            _lblVideauVu.Text = _f.TexteFenetre("recalagePlateau.feuille.VideauVu",
                                                "Sur la photo : {0}.", videauVu)
        End Sub

        Public Sub AfficherAvis(texte As String)
            ' Nothing becomes an empty text, and an empty text hides the label.
            _lblAvis.Text = If(texte, "")
            _lblAvis.Visible = (_lblAvis.Text <> "")
        End Sub

        Public Sub AfficherComptes(texte As String)
            _lblComptes.Text = If(texte, "")
        End Sub

        Public Sub MettreAJourAnnuler(visible As Boolean)
            _btnAnnuler.Visible = visible
        End Sub

        Public Sub SynchroniserTrait()
            ' The previous flag value is saved and restored, so this works both during and after
            ' loading, and changing Checked here never reaches Trait_Change, which would log and
            ' push the change back to the owner.
            Dim ancien = _chargement
            _chargement = True
            If _f._recalageJoueurAuTrait = PlayerColor.Black Then _rbTraitNoir.Checked = True Else _rbTraitBlanc.Checked = True
            _chargement = ancien
        End Sub

        Public Sub Actualiser(etat As EtatJeu)
            _etat = etat
            ' Layout is suspended while the roll buttons are rebuilt, so it runs once; Finally
            ' makes sure it resumes even if preparing the move throws.
            SuspendLayout()
            Try
                ChargerCoup()
                ActualiserAvisDes()
            Finally
                ResumeLayout(True)
            End Try
        End Sub

        Private Sub ChargerCoup()
            ' May return Nothing, in which case the sheet shows that there is no move to correct.
            _info = _f.PreparerInfoCoupRecalage(_etat, _f._recalageJoueurAuTrait)

            ' The controls are copied with ToList before removal because removing items while
            ' enumerating the live collection would fail; each old button is disposed.
            For Each c In _pnlJets.Controls.Cast(Of Control)().ToList()
                _pnlJets.Controls.Remove(c)
                c.Dispose()
            Next
            ' The dice row is enabled only when _info exists and its Couleur differs from White.
            Dim pret = (_info IsNot Nothing AndAlso _info.Couleur <> PlayerColor.White)
            _cbDe1.Enabled = pret
            _cbDe2.Enabled = pret
            _btnEffacer.Enabled = pret

            If Not pret Then
                _lblCoup.Text = _f.TexteFenetre("recalagePlateau.fenetre.SansCoup", "Aucun coup à corriger (début de manche, ou dernier coup « ???? »).")
                _lblJets.Text = ""
                ' Without a move, both dice are cleared to "?".
                ChoisirDes(0, 0)
            Else
                _lblCoup.Text = _info.Libelle
                For Each jet In _info.Jets
                    ' Each roll is shown high die first: De1 = 2 and De2 = 5 give a button "5-2"
                    ' that calls ChoisirDes(5, 2).
                    Dim fort = Math.Max(jet.De1, jet.De2)
                    Dim faible = Math.Min(jet.De1, jet.De2)
                    Dim b As New Button()
                    b.Text = $"{fort}-{faible}"
                    b.AutoSize = True
                    b.Margin = New Padding(2)
                    ' fort and faible are declared inside the loop, so each lambda captures its
                    ' own pair.
                    AddHandler b.Click, Sub() ChoisirDes(fort, faible)
                    _pnlJets.Controls.Add(b)
                Next
                ' Deux dés lus sur la photo alors qu'aucun jet du coup ne les
                ' donne : on les propose comme bouton, pour ne pas laisser le
                ' test sans issue.
                Dim lus = _info.DesLus.Where(Function(v) v >= 1 AndAlso v <= 6).ToList()
                Dim mentionExtra = ""
                If lus.Count >= 2 Then
                    Dim fortLu = Math.Max(lus(0), lus(1))
                    Dim faibleLu = Math.Min(lus(0), lus(1))
                    ' The comparison ignores die order: reading 3 and 6 matches an existing 6-3
                    ' roll, so no extra button is added.
                    If Not _info.Jets.Any(Function(j) Math.Max(j.De1, j.De2) = fortLu AndAlso Math.Min(j.De1, j.De2) = faibleLu) Then
                        Dim sb As New Button()
                        sb.Text = _f.TexteFenetre("recalagePlateau.fenetre.BoutonDesLus", "{0}-{1} (dés lus)",
                                                  fortLu.ToString, faibleLu.ToString)
                        sb.AutoSize = True
                        sb.Margin = New Padding(2)
                        sb.ForeColor = Color.Firebrick
                        AddHandler sb.Click, Sub() ChoisirDes(fortLu, faibleLu)
                        _pnlJets.Controls.Add(sb)
                        mentionExtra = " " & _f.TexteFenetre("recalagePlateau.fenetre.DesLusHorsPlateau",
                            "Dés lus sur la photo : {0}-{1}, mais aucun coup légal de ces dés ne mène à ce plateau (coup incomplet ou illégal ?).",
                            fortLu.ToString, faibleLu.ToString)
                    End If
                End If
                ' Item1 and Item2 are the proposed dice, and Item3 decides whether the proposal is
                ' mentioned; the mention appears only with several rolls and when Item1 > 0.
                Dim proposeRecal = _f.JetProposeRecalage(_info)
                Select Case _info.Jets.Count
                    Case 0
                        _lblJets.Text = _f.TexteFenetre("recalagePlateau.feuille.AucunJet",
                            "Aucun jet ne mène de la position d'avant le coup à ce plateau : corrigez le plateau (①), ou donnez les dés réels si le coup était illégal.")
                    Case 1
                        _lblJets.Text = _f.TexteFenetre("recalagePlateau.fenetre.UnJet",
                            "Un seul jet mène à ce plateau :")
                    Case Else
                        _lblJets.Text = _f.TexteFenetre("recalagePlateau.fenetre.PlusieursJets",
                            "{0} jets mènent à ce plateau : vérifiez les dés réels (clic sur un jet, ou deux chiffres au clavier).",
                            _info.Jets.Count.ToString) &
                            If(proposeRecal.Item3 AndAlso proposeRecal.Item1 > 0,
                            " " & _f.TexteFenetre("recalagePlateau.fenetre.Propose",
                            "Femto propose {0}-{1}, sans certitude.",
                            proposeRecal.Item1.ToString, proposeRecal.Item2.ToString), "")
                End Select
                _lblJets.Text &= mentionExtra
                ' The proposal fills the combos only while the user has not chosen dice; a
                ' proposal with 0 leaves them cleared.
                If Not _desChoisis Then
                    ChoisirDes(proposeRecal.Item1, proposeRecal.Item2)
                End If
            End If

            ' Indication du trait après le coup, s'il y a lieu.
            Dim mentionRetrouve = _f.TexteTraitApresCoupRetrouve(_info)
            _lblTraitApresCoup.Text = mentionRetrouve
            _lblTraitApresCoup.Visible = (mentionRetrouve <> "")
        End Sub

        ' ----- sélection des dés (clic sur un jet, ou clavier) -----

        Private Sub ChoisirDes(a As Integer, b As Integer)
            Dim ancien = _chargement
            _chargement = True
            ' 0 = effacé.
            _cbDe1.SelectedIndex = If(a >= 1 AndAlso a <= 6, a, 0)
            _cbDe2.SelectedIndex = If(b >= 1 AndAlso b <= 6, b, 0)
            ' The previous flag is restored, not reset, and _desChoisis is left alone, so dice set
            ' from code never count as a user choice.
            _chargement = ancien
            _prochainDe = 1
            ActualiserAvisDes()
        End Sub

        Private Sub Des_Changes(sender As Object, e As EventArgs)
            If _chargement Then Exit Sub
            _desChoisis = True
            ActualiserAvisDes()
        End Sub

        Private Sub ActualiserAvisDes()
            ' Math.Max turns a SelectedIndex of -1 into 0 ("?").
            Dim fort = Math.Max(0, _cbDe1.SelectedIndex)
            Dim faible = Math.Max(0, _cbDe2.SelectedIndex)
            ' The verdict gets (0, 0) unless both dice are set; otherwise the dice go high first,
            ' so combos at 2 and 5 are sent as (5, 2).
            Dim rep = _f.AvisJetRecalage(_info, If(fort = 0 OrElse faible = 0, 0, Math.Max(fort, faible)),
                                                 If(fort = 0 OrElse faible = 0, 0, Math.Min(fort, faible)))
            _lblAvisDes.Text = rep.Item1
            ' Item2 True means a favourable verdict (green); otherwise the text is red.
            _lblAvisDes.ForeColor = If(rep.Item2, Color.DarkGreen, Color.Firebrick)
        End Sub

        ' ----- videau -----

        Private Sub AppliquerReglesVideau()
            ' The value is looked up in _valeursVideau by combo index, which relies on the list
            ' and the items sharing one order.
            If _valeursVideau(Math.Max(0, _cbVideau.SelectedIndex)) = 1 Then
                ' Videau à 1 : seule l'option "au centre" est possible.
                _rbCentre.Enabled = True : _rbCentre.Checked = True
                _rbVideauBlanc.Enabled = False : _rbVideauNoir.Enabled = False
            Else
                _rbVideauBlanc.Enabled = True : _rbVideauNoir.Enabled = True
                ' Unchecking the centre leaves no owner selected until the user picks one, unless
                ' white or black was already checked; LireValeurs rejects a missing owner.
                If _rbCentre.Checked Then _rbCentre.Checked = False
                _rbCentre.Enabled = False
            End If
        End Sub

        ' ----- changement de joueur au trait (qui lancera les dés du coup) -----

        Private Sub Trait_Change(sender As Object, e As EventArgs)
            ' Ignores programmatic changes made during loading or by SynchroniserTrait.
            If _chargement Then Exit Sub
            Dim rb = TryCast(sender, RadioButton)
            ' Only the newly checked button goes on, so one user change is handled once, not
            ' twice.
            If rb Is Nothing OrElse Not rb.Checked Then Exit Sub
            ' The choice is stored on the owner, logged and reflected in its buttons; Actualiser
            ' then reruns because the move info is prepared for the player on roll.
            _f._recalageJoueurAuTrait = If(_rbTraitNoir.Checked, PlayerColor.Black, PlayerColor.White)
            _f.JournaliserEvenement($"Repartir de la position du plateau : joueur au trait choisi dans la feuille : {_f.NomJoueurCouleur(_f._recalageJoueurAuTrait)}.")
            _f.MettreAJourBoutonsRecalage()
            If _etat IsNot Nothing Then Actualiser(_etat)
        End Sub

        ' ----- lecture des valeurs entrées (d'abord le videau, puis les dés) -----
        ' En cas d'incohérence, donne le message et retourne False.

        Public Function LireValeurs(ByRef message As String) As Boolean
            message = ""
            ' Le videau
            Dim textVideau = _valeursVideau(Math.Max(0, _cbVideau.SelectedIndex))
            Dim prop As String
            ' A cube at 1 always belongs to the centre, whatever radio is checked.
            If textVideau = 1 Then
                prop = "center"
            ElseIf _rbVideauBlanc.Checked Then
                prop = "white"
            ElseIf _rbVideauNoir.Checked Then
                prop = "black"
            Else
                ' A cube above 1 with no owner checked is refused, and no result field is written.
                message = _f.TexteFenetre("recalagePlateau.fenetre.VideauSansJoueur", "Un videau à {0} appartient à un joueur : choisissez lequel.",
                                                           textVideau.ToString)
                Return False
            End If
            ' Les dés joués
            Dim fort = Math.Max(0, _cbDe1.SelectedIndex)
            Dim faible = Math.Max(0, _cbDe2.SelectedIndex)
            ' Same readiness test as in ChargerCoup: without a move to correct, the dice are
            ' ignored and reported as 0.
            Dim coupPret = (_info IsNot Nothing AndAlso _info.Couleur <> PlayerColor.White)
            Dim gardes = False
            If Not coupPret Then
                fort = 0 : faible = 0
            ElseIf (fort = 0) <> (faible = 0) Then
                message = _f.TexteFenetre("recalagePlateau.fenetre.UnSeulDe", "Tapez les deux dés, ou effacez-les pour laisser Femto choisir.")
                Return False
            ElseIf fort > 0 Then
                ' Dés gardés malgré un avis défavorable.
                gardes = Not _f.AvisJetRecalage(_info, Math.Max(fort, faible), Math.Min(fort, faible)).Item2
            End If
            ' The fields are written only after every check has passed, so a refused read leaves
            ' the previous results unchanged.
            DeFort = Math.Max(fort, faible) : DeFaible = Math.Min(fort, faible)
            DesGardesMalgreAvis = gardes
            VideauValeur = textVideau : VideauProprietaire = prop
            Return True
        End Function

        ' ----- validation -----

        Private Sub Valider_Click(sender As Object, e As EventArgs)
            Dim message As String = ""
            ' On failure, the message appears in the warning label and the owner is not notified.
            If Not LireValeurs(message) Then
                AfficherAvis(message)
                Exit Sub
            End If
            ' Clears any earlier error before forwarding "valider" to the owner, which reads the
            ' public fields.
            AfficherAvis("")
            _f.Edition_Commande(_f, "valider")
        End Sub

    End Class

End Class
