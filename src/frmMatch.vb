' Sets up the match form's shared text patterns, expected starting layouts and lock objects, then
' gives every instance field a known value in the constructor before the designer controls are
' built. A few small helpers follow. Two of them convert between player colours and the internal
' colour codes 1 and 2. One counts checkers of an expected colour in a detected zone. One marks
' board slots covered by dice, and another bounds an error count against a legal one. Both colour
' conversions read _blancEstClair, so changing that field flips every later mapping in both
' directions. Slot marking depends on _warpCalibration having a positive slot height and returns
' an empty set until it does.
Imports System.Text.RegularExpressions
Imports System.Net.Http
Imports System.Text.Json
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Drawing
Imports System.Runtime.CompilerServices
Imports System.Threading
Imports Microsoft.VisualBasic.FileIO
Imports System.Security.Cryptography

Partial Class frmMatch
    Inherits System.Windows.Forms.Form

#Region "Constantes"
    ''' <summary>
    ''' Captures the digits before a closing parenthesis at line start, with leading spaces allowed;
    ''' for "  12) ..." group 1 is "12". A line without ")" right after the digits does not match.
    ''' </summary>
    Private Shared ReadOnly _regexNumeroCoupMat As New Regex("^\s*(\d+)\)")
    ''' <summary>
    ''' Needs exactly two dice digits from 1 to 6, then a colon, then the rest of the line in group
    ''' 3. For "53: 8/3 6/3" the groups are "5", "3" and "8/3 6/3". A die of 0 or 7, or a space
    ''' before the colon, gives no match.
    ''' </summary>
    Private Shared ReadOnly _regexCelluleAvecDes As New Regex("^([1-6])([1-6]):\s*(.*)$")
    ''' <summary>
    ''' Shared, so one client instance is reused by every form instance. The 30-second timeout
    ''' applies to each request sent through it.
    ''' </summary>
    Private Shared ReadOnly _httpEnvoiMat As New HttpClient() With {.Timeout = TimeSpan.FromSeconds(30)}

#End Region

#Region "Items"
    ''' <summary>
    ''' Finds a single die digit followed by ": ????" at line start or after whitespace. Group d
    ''' holds the die and group esp the spaces that follow. In "x 5: ????  " d is "5" and esp is two
    ''' spaces.
    ''' </summary>
    Private Shared ReadOnly MotifCoupInconnuUnDe As New Regex("(?<=^|\s)(?<d>[1-6]): \?\?\?\?(?<esp> *)")
    ''' <summary>
    ''' Matches "????" at line start or after whitespace, but not when the two characters before it
    ''' are ": ". This leaves the "digit: ????" form to the pattern above, so the two patterns do
    ''' not both match the same question marks.
    ''' </summary>
    Private Shared ReadOnly MotifCoupInconnuSansDe As New Regex("(?<=^|\s)(?<!: )\?\?\?\?(?<esp> *)")
    'Ligne de coup
    Private Shared ReadOnly LigneCoupMat As New Regex(
        pattern:="^\s*\d+\)\s+(\S.*)?\b[1-6][1-6]:",
        options:=RegexOptions.Compiled)

    ''' <summary>
    ''' ReadOnly fixes only the array reference. The elements of these three tables can still be
    ''' reassigned at run time.
    ''' </summary>
    Private Shared ReadOnly ScanZoneGauche() As Integer = {1, 41, 2}
    Private Shared ReadOnly ScanZoneDroite() As Integer = {55, 74, 78}
    Private Shared ReadOnly ScanAbandon() As Integer = {59, 88}
    'Delai
    Private Shared ReadOnly CouleurDelaiSurFondSombre As Color = Color.FromArgb(255, 232, 40)
    ''' <summary>
    ''' Both colours are fully opaque; FromArgb with three arguments sets alpha to 255.
    ''' </summary>
    Private Shared ReadOnly CouleurDelaiSurFondClair As Color = Color.FromArgb(165, 20, 20)

    ' Ligne d’en-tête de chaque coup .xgid :
    '   N) Blanc — manche M — joueur
    '   N) Noir — manche M — joueur
    Private Shared ReadOnly _regexEnteteXgidCoup As New Regex(
       "^(\d+)\) (Blanc|Noir) — manche (\d+) — (.*)$"
       )

    ' =====================================================================
    'liste principale
    Private Shared ReadOnly StatutsCoupEnregistre As String() = {
   "Conforme", "ConformeAvecEcarts", "ReconstruitAvecDes", "ReconstruitSansDes", "AucunCoup",
   "Bloque", "Differe", "Rattrapage", "Reancrage"
    }


    ' =====================================================================
    ' Position initiale attendue.
    ' Valeurs = couple (couleur interne : 1 = claire, 2 = foncee ; nombre de dames) sur la case.
    Private Shared ReadOnly PositionDepartAttendue As New Dictionary(Of Integer, (Claires As Integer, Foncees As Integer)) From {
        {1, (1, 2)}, {6, (2, 5)}, {8, (2, 3)}, {12, (1, 5)}, {13, (2, 5)}, {17, (1, 3)}, {19, (1, 5)}, {24, (2, 2)}
        }

    'Position retournee
    Private Shared ReadOnly PositionDepartAttendueRetournee As New Dictionary(Of Integer, (Claires As Integer, Foncees As Integer)) From {
        {24, (1, 2)}, {19, (2, 5)}, {17, (2, 3)}, {13, (1, 5)}, {12, (2, 5)}, {8, (1, 3)}, {6, (1, 5)}, {1, (2, 2)}
        }


    ''' <summary>
    ''' Pulls four counts out of a start-check message. The parentheses are escaped, so they are
    ''' matched literally. For "attendu 2 claire(s) / 0 foncée(s), vu 0 / 2 -&gt;" groups 1 to 4 are
    ''' 2, 0, 0 and 2: expected light, expected dark, seen light, seen dark. The accented "é" must
    ''' match exactly.
    ''' </summary>
    Private Shared ReadOnly _regexInversionDepart As New Regex(
        "attendu (\d+) claire\(s\) / (\d+) foncée\(s\), vu (\d+) / (\d+) ->")


    ''' <summary>
    ''' Shared, unlike the per-instance locks set in the constructor. Every open form therefore
    ''' synchronises on this one object.
    ''' </summary>
    Private Shared ReadOnly _verrouFichierVideauAppris As New Object()

#End Region

    ''' <summary>
    ''' Gives each field an explicit starting value before InitializeComponent is called.
    ''' Collections and lock objects are created here rather than left Nothing. Several fields use
    ''' sentinels instead: -1 for counts and versions, PlayerColor.Aucun for players, and (0, 0) for
    ''' dice.
    ''' </summary>
    Public Sub New()
        _ouvertureRefuseePour = 0
        _refusDameALEnvers = False
        _joueurDeBougeApresCoup = BackgammonTypes.PlayerColor.Aucun
        _desDuCoupDeBouge = ""
        _desVusDeBouge = ""
        _joueurDesEspaceGarde = BackgammonTypes.PlayerColor.Aucun
        _desEspaceGarde = (0, 0)
        _annulationJoueur = BackgammonTypes.PlayerColor.Aucun
        _annulationTexte = ""
        _pendulesDernierAppuiConnues = False
        _cannotMoveIllegalLigne = Nothing
        _cannotMoveIllegalTexte = ""
        _cannotMoveIllegalJoueur = BackgammonTypes.PlayerColor.Aucun
        _cannotMoveIllegalDes = (0, 0)
        _joueurDesLusDernierAppui = BackgammonTypes.PlayerColor.Aucun
        _desLusDernierAppui = (0, 0)
        _lignePhotoDepartBanc = ""
        _dernierePhotoAutreMancheBanc = ""
        _raisonCorrectionAutoBanc = ""
        _bancEssaiActif = False
        _lignesDernierTourBanc = Nothing
        _cheminProfilBanc = Nothing
        _profilsSuccessifsBanc = New List(Of (DateTime, String))()
        _profilDebutBanc = Nothing
        _referenceDecorAvantBanc = Nothing
        _qualificationDecorAvantBanc = Nothing
        _decorMisDeCotePourBanc = False
        _referenceLogo = Nothing
        _referenceLogoCle = ""
        _referenceLogoDernierMessage = ""
        _verrouReferenceLogo = New Object()
        _controleCadresDepart = Nothing
        _cadresRougesDepartPrecedent = New HashSet(Of String)()
        _fenetreDepartRefuse = Nothing
        _imageDepartRefuse = Nothing
        _jeuEnCorrection = New List(Of CoupApplicatif)()
        _desRestantsCorrection = New List(Of Integer)()
        _boutonsCorrectionCoup = New List(Of Button)()
        _boutonsCorrection = New List(Of Button)()
        _finCorrectionDepart = Nothing
        _coteDuJet = New Dictionary(Of Integer, (Integer, Integer))()
        _matchCoteDuJet = Nothing
        _verrouCoteDuJet = New Object()
        _coteDuJetSuspenduSignale = False
        _referenceBarreDepart = ""
        _referenceDecor = Nothing
        _qualificationDecor = Nothing
        _cheminProfilDecorBanc = Nothing
        _verrouDecor = New Object()
        _fractionsSlot0Decor = Nothing
        ' VB array bounds are inclusive, so this builds LongueurPositionXgid rows by 5 columns. If
        ' LongueurPositionXgid were 26, that is 26 × 5 = 130 counters, all starting at 0.
        _ecartsConsecutifsDecor = New Integer(LongueurPositionXgid - 1, 4) {}
        _dernierWarpDecor = ""
        _rejetsSimulesFantomes = 0
        _rejetsSimulesErreurs = 0
        _rejetsSimulesAutreCouleur = 0
        _evitesStrictErreurs = 0
        _evitesStrictFantomes = 0
        _copieReferenceJuge = Nothing
        ' Starts at -1 and pairs with the Nothing copy on the line before.
        _versionCopieReferenceJuge = -1
        _derniersRejetsReels = New Dictionary(Of String, DateTime)()
        _verrouRejetsReels = New Object()
        _toursDepuisEnregistrementDecor = 0
        ' NaN compares False with every number, including itself. Any =, < or > test against this
        ' first stored value therefore fails until a real reading replaces it.
        _derniereOccupationBarre = Double.NaN
        _derniereAlerteBarre = ""
        _jetsAConfirmer = New List(Of JetAConfirmer)()
        _saisieDesCouleur = 0
        _saisieDesWarp = ""
        _saisieDesLus = ""
        _saisieDesPremier = 0
        _saisieDesJet = (0, 0)
        _minuterieSaisieDes = Nothing
        _analyseDesSaisis = (0, 0)
        _texteAlerteSaisieDes = ""
        _desImposesProchaineReprise = (0, 0)
        _desSuspectsDerniereCapture = New List(Of OpenCvSharp.Point)()
        _unsDouteuxDerniereCapture = 0
        _unsMisEnDoute = New List(Of DiceCandidateEvaluation)()
        _analysesUnsDouteux = New HashSet(Of DicePipAnalysis)()
        _analysesUnsValidesParPosition = New HashSet(Of DicePipAnalysis)()
        _alternativesFaceDeCoteDerniereCapture = New List(Of (Integer, Integer))()
        _candidatsDeSurDame = New Dictionary(Of (Integer, Integer), DateTime)()
        _verrouCandidatsDeSurDame = New Object()
        _analysesDeuxFaces = New HashSet(Of DicePipAnalysis)()
        _retenusParFacesOpposees = New List(Of DiceCandidateEvaluation)()
        _raisonSansRattrapage = ""
        _conformesConsecutifs = 0
        _acceptablesConsecutifs = 0
        _differe = Nothing
        _iconeDiffere = Nothing
        _instantaneDiffere = Nothing
        _notationAvantDecrochage = Nothing
        _ancreCandidate = Nothing
        _maisonPhotoPrecedenteClair = False
        _maisonPhotoPrecedenteFoncee = False
        _xgidDepartRattrapage = ""
        _detectionsCoupsDifferes = New Dictionary(Of String, (Integer(), Integer(), Integer(), Integer()))()
        _dernierWarpDiffere = ""
        _erreursMemorisationDiffere = 0
        _faisceau = Nothing
        _faisceauAvantCoup = Nothing
        _faisceauCalcule = Nothing
        _cleFaisceauCalcule = ""
        _cleDepartFaisceauAucun = ""
        _derniereErreurMemorisationDiffere = ""
        _detectionPhotoDiffere = Nothing
        _barreClairesLuePhoto = -1
        _barreClairesEnDirect = -1
        _derniereBarreWarp = ""
        _derniereBarreLue = -1
        _derniereBarreEcartees = 0
        _derniereBarreTexte = ""
        _guidageSuspenduBanc = False
        ' All four parts are -1, so this key cannot equal a key built only from non-negative
        ' values.
        _clePhotoDepartCoup = (-1, -1, -1, -1)
        _photoDepartCoup = Nothing
        _nomPhotoDepartCoup = ""
        _emailBlanc = ""
        _emailNoir = ""
        _envoiMatEnCours = False
        _positionXgidRecalee = ""
        _currentPlayer = BackgammonTypes.PlayerColor.White
        _tailleEditeurMatChoisie = Size.Empty
        _lblFichierMat = Nothing
        _lignesDeuxDesTracees = New HashSet(Of String)()
        _departXgid = Nothing
        _iconeFemto = Nothing
        _imageSourceIconeFemto = Nothing
        _infobulleIconeFemto = Nothing
        _prochaineFinParSortie = False
        _penduleAvantFinParSortie = False
        _dicePipAnalyzer = New DicePipAnalyzer()
        _dicePairPipAnalyzer = New DicePairPipAnalyzer()
        _lecturesMultiPointsDerniereCapture = New List(Of (Double, Double, Integer, Integer))()
        _disquesDamesVuesPhoto = New List(Of (Double, Double, Double, Integer, Integer))()
        _centresUnsDouteuxDerniereCapture = New List(Of OpenCvSharp.Point2d)()
        _remplacantsRefusesDerniereCapture = New List(Of (OpenCvSharp.Point2d, OpenCvSharp.Point2d, Integer))()
        _photosNormalesVideauAbsent = 0
        ' Keys compare ordinally and ignore case, so "A.mat" and "a.MAT" share one decision entry.
        _decisionsArchiveDiffusion = New Dictionary(Of String, Boolean)(StringComparer.OrdinalIgnoreCase)
        _verrouArchive = New Object()
        _dernierWarpJournalise = ""
        _coupsXgidAvantCapture = 0
        _notationMoteurPhoto = ""
        ' Upper bound 2 means three elements, indices 0 to 2. Each starts as the type's default
        ' value.
        _coupsMemorises = New CoupMemorise(2) {}
        _notationNonCorrigee = False
        _penduleEnPause = False
        _imagePauseDuConcepteur = Nothing
        _boutonPauseSurReprendre = False
        _ctrlEnfonce = False
        _ctrlSeulEnCours = False
        _crochetClavier = IntPtr.Zero
        _touchesPenduleEnfoncees = New HashSet(Of Integer)()
        _appuiPhotoImpossible = BackgammonTypes.PlayerColor.Aucun
        _photoRecueCapture = True
        _chronoVerrou = New Object()
        _chronoTour = Nothing
        _chronoDernier = 0L
        _chronoEtapes = New List(Of String)()
        _policeNomPendule = Nothing
        _libelleNomPenduleBlanc = Nothing
        _libelleNomPenduleNoir = Nothing
        _slotsOccupesDepartPourDes = Nothing
        _photoAvantCoup = Nothing
        _photoAvantCoupNom = ""
        _photoAvantCoupOrigine = ""
        _photoAvantCoupPositionSure = False
        _verrouPhotoAvantCoup = New Object()
        _photoAvantCoupPrecedente = Nothing
        _photoAvantCoupPrecedenteNom = ""
        _photoAvantCoupPrecedenteOrigine = ""
        _photoAvantCoupPrecedentePositionSure = False
        _photoAvantCoupNomAuDebutCapture = ""
        _imageCouranteComparaison = Nothing
        _imageAvantComparaison = Nothing
        _raisonSansMasqueChangement = "pas encore de comparaison"
        _comparaisonPositionSure = False
        _verrouMasqueChangement = New Object()
        _departsEffacesParCorrection = New List(Of Integer)()
        _candidatsAvantCoup = New List(Of (Integer, Integer, Double, Boolean))()
        _verrouCandidatsAvantCoup = New Object()
        _marquesDesDepart = New List(Of (Double, Double, Integer, Boolean, Double))()
        _verrouMarquesDesDepart = New Object()
        _marquesDesDepartPlateau = New List(Of BoardPanel.MarqueDeDepart)()
        _presentationRefuseePour = BackgammonTypes.PlayerColor.Aucun
        ' Cube value 1 and owner "center" together describe the undoubled cube. The other
        ' pre-presentation and cancellable-take fields use the same pair of defaults.
        _videauValeurAvantPresentation = 1
        _videauProprietaireAvantPresentation = "center"
        _priseAnnulableDoubleur = BackgammonTypes.PlayerColor.Aucun
        _priseAnnulableValeur = 1
        _priseAnnulableProprietaire = "center"
        ' -1 for the three line counts marks that no count has been recorded yet; a real line
        ' count is never negative.
        _priseAnnulableNombreLignes = -1
        _priseAnnulableNombreLignesMat = -1
        _priseAnnulableNombreLignesXgid = -1
        _priseAnnulableEnAttente = ""
        _priseVideauMalPlaceSignalee = BackgammonTypes.PlayerColor.Aucun
        _reponseVideauPaveActive = False
        _reponseVideauPaveCote = "bas"
        _reponseVideauPaveRepondant = BackgammonTypes.PlayerColor.Aucun
        _recalagePlateauEnCours = False
        _recalagePhotoEnCours = False
        _recalageWarp = ""
        _recalageJoueurAuTrait = BackgammonTypes.PlayerColor.White
        _recalagePlateauAvant = Nothing
        _recalagePenduleTournait = False
        _recalagePauseAvant = False
        _recalageNote = ""
        _recalageDecrochage = False
        _recalageAuDecrochageImminent = False
        _recalageCouleurDecrochage = 0
        _nombreRecalagesMatch = 0
        _recalageDesLus = New List(Of Integer)()
        _recalageExplication = Nothing
        _recalageDesSaisis = (0, 0)
        _recalageVideauChoisi = (1, "center")
        _recalageVideauModifie = False
        _recalageFenetreOuverte = False
        _recalageDesDerniereFenetre = (0, 0)
        _recalageDesGardesMalgreAvis = False
        _recalageCoupIllegalInscrit = ""
        _recalageValidationAuto = False
        _feuilleRecalage = Nothing
        _recalageRefusFeuille = ""
        _ouvNotation = Nothing
        _ouvEtat = Nothing
        _ouvBarre = (0, 0)
        _ouvSorties = (0, 0)
        _ouvEcarts = Nothing
        _etatApresCoupConforme = Nothing
        _desCoupConforme = (0, 0)
        _repriseExigeDesDeplaces = False
        _fileRetraitement = New Queue(Of CoupDiffere)()
        _coupDiffereRetraite = Nothing
        _coupMemoriseRetraite = Nothing
        _nombreRetraitement = 0
        _rangRetraitement = 0
        _suiteRetraitement = Nothing
        _etatFinalAvantRetraitement = Nothing
        _fenetrePhotoRetraitement = Nothing
        _etatAvantRetraite = Nothing
        _departCorrigeSignale = False
        _recalageEnCoursDeMatch = False
        _penduleAvantRecalage = False
        _imagePhotoRetraitement = Nothing
        _periodesDepartVerifie = New HashSet(Of Integer)()
        _fenetrePhotoDepart = Nothing
        _imagePhotoDepart = Nothing
        _xgidAvantRetraitement = New Dictionary(Of String, (String, String, String))()
        _toursCoupIllegal = New HashSet(Of String)()
        _toursJetAuHasard = New HashSet(Of String)()
        ' Bounds 3 and 1 give a 4 by 2 grid of counters, all starting at 0.
        _actionsStatistiques = New Integer(3, 1) {}
        _dateMatchActions = DateTime.MinValue
        _lectureDesEnAttente = Nothing
        _lecturesDesTours = New Dictionary(Of String, Integer())()
        _toursStatistiques = New Dictionary(Of String, TourStatistique)()
        _dateMatchStatistiques = DateTime.MinValue
        _traceFichier = Nothing
        _damesAttenduesPourDes = Nothing
        _campImmobilePourDes = 0
        _damesMaximumPourDes = Nothing
        _campAuTraitPourDes = 0
        _couleurAuTraitPourSlotsDes = 0
        _repriseDesDouteuxDemandeePour = 0
        _detailRefusDesJoues = ""
        _detailRefusDesJouesAffiche = ""
        _ecartsPlateauLive = Nothing
        _ecartsPlateauLiveSauvegarde = Nothing
        _coupRefusePourCouleur = 0
        _ouvertureCorrigeable = False
        _ouvCouleurInscrite = 0
        _correctionOuvertureDemandee = False
        _forcerMeilleurJeuProchaineAnalyse = False
        _videauHorsZoneNeutre = False
        _doubleurAutomatique = BackgammonTypes.PlayerColor.Aucun
        _couleurVideauReference = Nothing
        _couleurVideauPhoto = Nothing
        _placeVideauReference = Nothing
        _surfaceVideauReference = 0
        _surfaceVideauBandeDernierePhoto = 0
        _warpsEnMemoire = New List(Of KeyValuePair(Of String, OpenCvSharp.Mat))()
        _verrouWarps = New Object()
        _videauTrouvePhoto = False
        _videauRefTrouve = False
        _warpCalibration = New WarpCalibration()
        _dernierDiceOutputDirectoryDes = ""
        _dernierBaseFileNameDes = ""
        _warpEngine = New WarpEngine()
        _selectedSourcePoint = 0
        _waitingForSecondDice = False
        _diceAvailable = New List(Of Integer)()
        _matchLength = 1
        _transcriptor = ""
        _tournamentName = ""
        _typeMatch = frmNewMatch.TypeMatch.PartieAmicale
        _signalerCoupsIllegaux = False
        _matchDate = DateTime.Today
        _saveFileName = ""
        _matchInitialized = False
        _firstRollPending = False
        _modeAutomatique = False
        _barrePrecedente = (0, 0)
        _sortiesPrecedentes = (0, 0)
        _barrePrecedenteSauvegarde = (0, 0)
        _sortiesPrecedentesSauvegarde = (0, 0)
        _desLocalisesDerniereCapture = New List(Of DiceDetectionResult)()
        _desLusDerniereCapture = New List(Of (Integer, Double, Double))()
        _desDernierCoupEnregistre = New List(Of (Integer, Double, Double))()
        _joueurDernierCoupEnregistre = BackgammonTypes.PlayerColor.Aucun
        _comparerDesAvecCapturePrecedente = False
        _desImmobilesDerniereCapture = False
        _refusLieAuxDes = False
        _alternativesDesDerniereCapture = New List(Of (Integer, Integer))()
        _desDouteuxDerniereCapture = New List(Of Integer)()
        _dernierJoueurTraite = BackgammonTypes.PlayerColor.Aucun
        _dernierEtaitPremierCoup = False
        _modeDiagnosticParallele = False
        _orientationRetournee = False
        _orientationNormaleConfirmee = False
        _blancEstClair = True
        _firstRollWhite = 0
        _firstRollBlack = 0
        _moveHistory = New Stack(Of MoveHistory)()
        _currentTurnMoves = New List(Of String)()
        _gameLines = New List(Of String)()
        _turnNumber = 0
        _currentTurnDice = ""
        _pendingWhiteLine = ""
        _lignesXgidCoups = New List(Of String)()
        _snapshotAvantCoup = Nothing
        _premierCoupXgidDeManche = False
        _diceDisplayedNotValidated = False
        _isCrawfordGame = False
        _crawfordGameUsed = False
        _inspecting = False
        _savedLiveXGID = ""
        _savedCubeOwner = Nothing
        _savedCubeValue = 0
        _clockWasRunningBeforeInspection = False
        _inspectedItemIndex = -1
        _inspectedIsWhiteColumn = False
        _visionOperationInProgress = False
        _sansPendule = False
        _mutexFemtoPris = False
        _secondFemto = False
        _repriseAnalyseEnCours = False
        _appuiAnalyseEnCours = False
        _matchTermine = False
        ' The parameterless Random seeds itself from the system, so each form instance gets a
        ' different sequence.
        _aleaAbandon = New Random()
        _texteAlerteCamera = ""
        _revalidationDepartEnAttente = False
        _nomCouleurBlanc = ""
        _nomCouleurNoir = ""
        _gaucheConcepteurBarreHaut = Nothing
        _alignementBarreHautEnCours = False
        _barreHautPrete = False
        _texteFinManche = ""
        _lignesMatAvantMancheSuivante = 0
        _lignesListeAvantMancheSuivante = 0
        _fenetreEditeurMat = Nothing
        _editeurMat = Nothing
        _fichierMatEdite = ""
        _pointsErreurDepart = New Dictionary(Of Integer, Integer)()
        _pointsCouleursInverseesDepart = New HashSet(Of Integer)()
        _orientationNormaleErreursDepart = Nothing
        _remarqueControleDepart = ""
        _avertissementContrasteDepart = ""
        _limiteMalletteX = -1
        _limiteBandeReglageTracee = -1
        _epaisseurDameApprise = 0.0
        _hauteurVideauApprise = 0.0
        _presentationEcarteeParDeplacement = BackgammonTypes.PlayerColor.Aucun
        _joueurApresPriseVideau = BackgammonTypes.PlayerColor.Aucun
        _couleursVideauAppris = New List(Of Color)()
        _fondsBandeVideauAppris = New List(Of Color)()
        _videauApprisExigeChiffres = False
        _fondsPlateauVideauAppris = New List(Of Color)()
        _surfaceVideauApprise = 0.0
        _modelesVideau = New Dictionary(Of Integer, OpenCvSharp.Mat)()
        _sourceModelesVideau = New Dictionary(Of Integer, String)()
        _modelesVideauCharges = False
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Uses only Item1 of attendu, the internal colour code, and ignores Item2, the expected count.
    ''' The result is the number of slots whose Etat equals that code. For example, with attendu (2,
    ''' 5) and a zone holding three slots in state 2, the function returns 3; comparing that to 5 is
    ''' left to the caller. Tuples shaped like the values of PositionDepartAttendue fit this
    ''' parameter.
    ''' </summary>
    Private Function CompterZone(zones As List(Of CheckerDetector.ZoneDetectionResult), numeroZone As Integer, attendu As (Integer, Integer)) As Integer
        Dim zonesTrouvees As List(Of CheckerDetector.ZoneDetectionResult) = zones.Where(Function(z) z.NumeroZone = numeroZone).ToList()
        ' A zone number with no detection result returns 0, which looks the same to the caller as
        ' a zone found with no matching checker.
        If zonesTrouvees.Count = 0 Then
            Return 0
        End If
        ' If several results share the zone number, only the first in list order is counted.
        Dim zone As CheckerDetector.ZoneDetectionResult = zonesTrouvees(0)
        Dim couleurAttendue As Integer = attendu.Item1
        Return zone.Slots.Where(Function(s) s.Etat = couleurAttendue).Count()
    End Function

    ''' <summary>
    ''' Scans zones 1 to 24 and, for each die whose centre falls inside a zone's bounding box, works
    ''' out which slot holds it. It adds the keys from CheckerDetector.CleSlot for that slot and
    ''' every higher-indexed slot of the zone. Duplicate keys from several dice collapse in the
    ''' HashSet.
    ''' </summary>
    Private Function ConstruireSlotsOccupesParDes(des As List(Of DiceDetectionResult)) As HashSet(Of String)
        Dim slotsOccupes As New HashSet(Of String)()
        ' No dice, whether the list is Nothing or empty, gives an empty set rather than Nothing.
        If des Is Nothing OrElse des.Count = 0 Then
            Return slotsOccupes
        End If
        ' A non-positive calibrated slot height returns an empty set, so no slot is ever reported
        ' as covered.
        If _warpCalibration.SlotHeight <= 0 Then
            Return slotsOccupes
        End If

        For numeroZone As Integer = 1 To 24
            Dim zone As WarpRectangle = CheckerDetector.GetDetectionZone(_warpCalibration, numeroZone)
            Dim hauteurSlot As Integer = CInt(_warpCalibration.HauteurSlotZone(numeroZone))
            ' A zone whose own slot height rounds to 0 or less is skipped; dice lying over it mark
            ' nothing.
            If hauteurSlot > 0 Then
                ' The box is the axis-aligned bounding rectangle of the four corners. For a
                ' slanted quadrilateral it can take in a die that lies just outside the true zone
                ' shape.
                Dim xMin As Integer = CInt(Math.Min(Math.Min(zone.P1.X, zone.P2.X), Math.Min(zone.P3.X, zone.P4.X)))
                Dim xMax As Integer = CInt(Math.Max(Math.Max(zone.P1.X, zone.P2.X), Math.Max(zone.P3.X, zone.P4.X)))
                Dim yMin As Integer = CInt(Math.Min(Math.Min(zone.P1.Y, zone.P2.Y), Math.Min(zone.P3.Y, zone.P4.Y)))
                Dim yMax As Integer = CInt(Math.Max(Math.Max(zone.P1.Y, zone.P2.Y), Math.Max(zone.P3.Y, zone.P4.Y)))
                Dim hauteurZone As Integer = yMax - yMin
                ' Zones 13 to 24 count slots downward from the top of the box. Zones 1 to 12 count
                ' upward from its bottom, so slot 0 is always at the edge where stacking starts.
                Dim zoneDuHaut As Boolean = numeroZone > 12

                For Each de As DiceDetectionResult In des
                    If de.Center.X >= xMin AndAlso de.Center.X <= xMax AndAlso de.Center.Y >= yMin AndAlso de.Center.Y <= yMax Then
                        Dim decalage As Integer = de.Center.Y - yMin
                        For indexSlot As Integer = 0 To 4
                            Dim debut As Integer
                            Dim fin As Integer
                            If zoneDuHaut Then
                                ' Top zones: slot i covers offsets from i × h up to (i + 1) × h.
                                ' With h = 40, slot 2 covers 80 to 120. The CDec then CInt round
                                ' trip leaves these integer products unchanged.
                                debut = CInt(CDec(indexSlot * hauteurSlot))
                                fin = CInt(CDec((indexSlot + 1) * hauteurSlot))
                            Else
                                ' Bottom zones mirror the layout. With a zone height of 200 and h
                                ' = 40, slot 0 covers 160 to 200 and slot 1 covers 120 to 160.
                                debut = CInt(CDec(hauteurZone - (indexSlot + 1) * hauteurSlot))
                                fin = CInt(CDec(hauteurZone - indexSlot * hauteurSlot))
                            End If
                            ' Each interval includes its start but not its end. A die at offset
                            ' exactly 200 in the bottom-zone example matches no slot. A die beyond
                            ' five slot heights from the starting edge also marks nothing.
                            If decalage >= debut AndAlso decalage < fin Then
                                slotsOccupes.Add(CheckerDetector.CleSlot(numeroZone, indexSlot))
                                ' Marks every slot from the die's own index through index 4. A die
                                ' in slot 2 adds keys for slots 2, 3 and 4.
                                For suivant As Integer = indexSlot + 1 To 4
                                    slotsOccupes.Add(CheckerDetector.CleSlot(numeroZone, suivant))
                                Next
                                ' Stops at the first matching slot. Intervals that touch share
                                ' only an end point, so no second slot could match anyway.
                                Exit For
                            End If
                        Next
                    End If
                Next
            End If
        Next

        Return slotsOccupes
    End Function

    Private Function CouleurInterne(joueur As BackgammonTypes.PlayerColor) As Integer
        ' Compares two Booleans: White while _blancEstClair is True gives 1, and Black while it is
        ' False also gives 1. Any other value, Aucun included, goes down the "not White" branch:
        ' the result is 1 when white is dark and 2 when white is light.
        If (joueur = BackgammonTypes.PlayerColor.White) = _blancEstClair Then
            Return 1
        Else
            Return 2
        End If
    End Function

    Private Function JoueurDepuisCouleurInterne(couleur As Integer) As BackgammonTypes.PlayerColor
        ' Inverse of CouleurInterne for codes 1 and 2. Any code other than 1, including 0, is
        ' treated like 2 and maps to the player opposite to code 1.
        If (couleur = 1) = _blancEstClair Then
            Return BackgammonTypes.PlayerColor.White
        Else
            Return BackgammonTypes.PlayerColor.Black
        End If
    End Function

    Private Function NumeroPourMoveManager(numeroZone As Integer) As Integer
        ' Returns the zone number unchanged, so zone and MoveManager numbering are the same here.
        Return numeroZone
    End Function

    Private Shared Function EnversRetenu(ecartEnvers As Integer, ecartLegal As Integer) As Boolean
        ' Rejects negative error counts and any count not below the legal one. For ecartEnvers 3
        ' and ecartLegal 3 the result is False.
        If ecartEnvers < 0 OrElse ecartEnvers >= ecartLegal Then
            Return False
        End If
        ' Once the first check passes, 0 ≤ ecartEnvers < ecartLegal holds. If ecartLegal is below
        ' 2 that forces ecartEnvers to 0, so this line yields True in every case that reaches it.
        ' Traced: (0, 1) gives True, (1, 2) gives True, and (1, 1) already returned False above.
        Return ecartEnvers = 0 OrElse Not (ecartLegal < 2)
    End Function

End Class
