Imports System.Drawing
Imports System.IO
Imports System.Xml.Serialization
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

''' <summary>
''' Orchestre la session de saisie différée Femto (spéc §5).
'''
''' Responsabilités :
'''   - décrocher (ouvrir une nouvelle période) ;
'''   - ajouter les coups (photo sauvegardée sous Pnn_LnnnB.jpg ou
'''     Pnn_LnnnN.jpg, dans un dossier par match, persisté en XML à mesure) ;
'''   - resynchroniser ;
'''   - gérer la navigation CoupsARetraiter() / MarquerRetraite(),
'''     la suppression et le contrôle de resynchronisation ;
'''   - fournir PeriodeDe()/XgidAvant() pour l'affichage de la période d'un
'''     coup (en-tête grisé, §5.9).
'''
''' Portée d'étape (étape 2) : ce gestionnaire ne persiste rien côté
''' classeur et n'impose aucune validation de pont (étape 3), d'ending (4),
''' de décompte de pions (5) ou de déplacement (6).
''' </summary>
Public Class GestionnaireDiffere

    ' ------------------------------------------------------------------
    ' Statique — fabriques, chargement, nettoyage
    ' ------------------------------------------------------------------

    Private Const NomFichierSession As String = "session.xml"

    ''' <summary>Dossier racine des résultats différés : %LocalAppData%\Femto\Differe.</summary>
    Public Shared ReadOnly Property DossierRacine() As String
        Get
            Return Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), "Femto", "Differe")
        End Get
    End Property

    ''' <summary>Horodatage daté utilisé comme identifiant de match (spéc §5.4).</summary>
    Public Shared Function NouvelIdMatch() As String
        ' Precision is to the second, so two calls within the same second return the same id.
        Return DateTime.Now.ToString("yyyyMMdd_HHmmss")
    End Function

    Public Shared Function CreerPourMatch(idMatch As String, nomMatch As String) As GestionnaireDiffere
        ' Characters invalid in a file name become '_'. A blank id gets a new timestamp for the
        ' folder, while the session's IdMatch stays empty.
        Dim dossier As String = Path.Combine(DossierRacine, NomSansCaracteresInterdits(idMatch))
        Dim session As New SessionDiffere() With {.IdMatch = If(idMatch, ""),
                                                  .NomMatch = If(nomMatch, ""),
                                                  .Creation = DateTime.Now}
        Return New GestionnaireDiffere(dossier, session)
    End Function

    ''' <summary>Charge un match mis de côté depuis son dossier ; Nothing si la session est absente ou inexploitable.</summary>
    Public Shared Function Charger(dossier As String) As GestionnaireDiffere
        Dim xml As String = Path.Combine(dossier, NomFichierSession)
        If Not File.Exists(xml) Then Return Nothing
        Try
            Dim serie As New XmlSerializer(GetType(SessionDiffere))
            Using fs As New FileStream(xml, FileMode.Open, FileAccess.Read, FileShare.Read)
                Dim session As SessionDiffere = DirectCast(serie.Deserialize(fs), SessionDiffere)
                Return New GestionnaireDiffere(dossier, session)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Matchs mis de côté encore à retraiter (bandeau de reprise, §5.10).</summary>
    Public Shared Function ChercherMatchsInterrompus() As List(Of GestionnaireDiffere)
        Dim resultat As New List(Of GestionnaireDiffere)()
        ' With no root folder, no match was ever saved, so the list is empty.
        If Not Directory.Exists(DossierRacine) Then Return resultat
        For Each dossier As String In Directory.GetDirectories(DossierRacine)
            Dim g As GestionnaireDiffere = Charger(dossier)
            If g IsNot Nothing AndAlso g.ResteARetraiter Then resultat.Add(g)
        Next
        Return resultat
    End Function

    ''' <summary>Supprime les dossiers orphelins (session absente ou plus aucun coup à retraiter).</summary>
    Public Shared Sub NettoyerOrphelins()
        If Not Directory.Exists(DossierRacine) Then Return
        For Each dossier As String In Directory.GetDirectories(DossierRacine)
            Dim g As GestionnaireDiffere = Charger(dossier)
            ' This deletes folders without a readable session and also matches that are fully
            ' reprocessed.
            If g Is Nothing OrElse Not g.ResteARetraiter Then
                Try
                    Directory.Delete(dossier, True)
                Catch
                    ' Fichier verrouillé : sera retenté au prochain nettoyage.
                End Try
            End If
        Next
    End Sub

    ' ------------------------------------------------------------------
    ' État de l'instance
    ' ------------------------------------------------------------------

    Private ReadOnly _dossier As String
    Private ReadOnly _session As SessionDiffere
    ''' <summary>
    ''' Maps a cell key from CleCellule to the move recorded on that cell.
    ''' </summary>
    Private ReadOnly _parCellule As New Dictionary(Of Integer, CoupDiffere)()

    Private Sub New(dossier As String, session As SessionDiffere)
        _dossier = dossier
        _session = session
        ' The index is not serialized. It is rebuilt from the periods every time the instance is
        ' created.
        ReconstruireIndex()
    End Sub

    ''' <summary>Session de persistance (lecture seule côté appelants).</summary>
    Public ReadOnly Property Session() As SessionDiffere
        Get
            Return _session
        End Get
    End Property

    ''' <summary>Dossier de résultats du match.</summary>
    Public ReadOnly Property Dossier() As String
        Get
            Return _dossier
        End Get
    End Property

    ''' <summary>Période ouverte (pas encore rattrapée), Nothing si aucune.</summary>
    Public ReadOnly Property PeriodeEnCours() As PeriodeDiffere
        Get
            ' Decrocher never opens a second period while one is open, so at most one period is
            ' not closed.
            Return _session.Periodes.LastOrDefault(Function(p) Not p.EstFermee)
        End Get
    End Property

    Public ReadOnly Property EnDiffere() As Boolean
        Get
            Return PeriodeEnCours IsNot Nothing
        End Get
    End Property

    ''' <summary>Nombre total de décrochages (= périodes ouvertes).</summary>
    Public ReadOnly Property NombreDecrochages() As Integer
        Get
            Return _session.Periodes.Count
        End Get
    End Property

    ''' <summary>Nombre total de coups différés (toutes périodes).</summary>
    Public ReadOnly Property NombreCoupsDifferes() As Integer
        Get
            Return _session.Periodes.Sum(Function(p) p.Coups.Count)
        End Get
    End Property

    Public ReadOnly Property NombreARetraiter() As Integer
        Get
            ' Only moves in state ARetraiter count. Reprocessed moves are left out.
            Return _session.Periodes.Sum(Function(p) p.Coups.Where(Function(c) c.Etat = EtatDiffere.ARetraiter).Count())
        End Get
    End Property

    Public ReadOnly Property ResteARetraiter() As Boolean
        Get
            Return NombreARetraiter > 0
        End Get
    End Property

    ''' <summary>Dernier coup enregistré (Nothing s'il n'y en a pas).</summary>
    Public ReadOnly Property DernierCoup() As CoupDiffere
        Get
            ' The last period that holds a move is examined, so a newly opened empty period does
            ' not hide moves recorded in earlier periods.
            Dim periode As PeriodeDiffere = _session.Periodes.LastOrDefault(Function(p) p.Coups.Count > 0)
            If periode Is Nothing OrElse periode.Coups.Count = 0 Then Return Nothing
            Return periode.Coups(periode.Coups.Count - 1)
        End Get
    End Property

    ' ------------------------------------------------------------------
    ' §5.5 — décrocher // §5.6 — ajouter un coup
    ' ------------------------------------------------------------------

    ''' <summary>Décrocher : ouvre une nouvelle période (ou retourne la période déjà ouverte).</summary>
    Public Function Decrocher(xgidDepart As String) As PeriodeDiffere
        Dim periode As PeriodeDiffere = PeriodeEnCours
        ' Calling this again while in deferral returns the same period, and xgidDepart is ignored.
        If periode IsNot Nothing Then Return periode
        periode = New PeriodeDiffere() With {
            .Numero = If(_session.Periodes.Count = 0, 0, _session.Periodes.Max(Function(p) p.Numero)) + 1,
            .XgidDepart = If(xgidDepart, ""),
            .Debut = DateTime.Now}
        _session.Periodes.Add(periode)
        Enregistrer()
        Return periode
    End Function

    ''' <summary>Photo de départ (décrochage sans coup de l'adverse, §5.3).</summary>
    Public Sub EnregistrerPhotoDepart(photo As Mat)
        Dim periode As PeriodeDiffere = PeriodeEnCours
        ' Outside deferral, or without an image, nothing is saved.
        If periode Is Nothing OrElse photo Is Nothing OrElse photo.Empty() Then Return
        AssurerDossier()
        Dim nom As String = $"P{periode.Numero:00}_depart.jpg"
        photo.SaveImage(Path.Combine(_dossier, nom))
        periode.FichierPhotoDepart = nom
        Enregistrer()
    End Sub

    ''' <summary>
    ''' Valide et enregistre un coup différé à partir d'une photo capturée
    ''' (Mat), sauvegardée dans le dossier de session sous le nom
    ''' Pnn_LnnnB.jpg ou Pnn_LnnnN.jpg.
    ''' </summary>
    Public Function AjouterCoup(coup As CoupDiffere, photo As Mat) As CoupDiffere
        Dim periode As PeriodeDiffere = ExigerPeriode()
        PreparerCoup(coup, periode)
        If photo IsNot Nothing AndAlso Not photo.Empty() Then
            AssurerDossier()
            photo.SaveImage(Path.Combine(_dossier, coup.FichierPhoto))
        Else
            ' An empty name means no photo. SupprimerFichier then ignores it, and ChargerPhoto
            ' returns Nothing.
            coup.FichierPhoto = ""
        End If
        Return ValiderAjout(coup, periode)
    End Function

    ''' <summary>Validation alternative : copie une photo déjà présente sur disque dans le dossier de session.</summary>
    Public Function AjouterCoup(coup As CoupDiffere, cheminPhoto As String) As CoupDiffere
        Dim periode As PeriodeDiffere = ExigerPeriode()
        PreparerCoup(coup, periode)
        If Not String.IsNullOrEmpty(cheminPhoto) AndAlso File.Exists(cheminPhoto) Then
            AssurerDossier()
            ' An existing file with the same name is overwritten.
            File.Copy(cheminPhoto, Path.Combine(_dossier, coup.FichierPhoto), True)
        Else
            ' Same rule as the Mat overload: a missing source file leaves the move without a
            ' photo.
            coup.FichierPhoto = ""
        End If
        Return ValiderAjout(coup, periode)
    End Function

    ' ------------------------------------------------------------------
    ' §5.7 — resynchronisation
    ' ------------------------------------------------------------------

    Public Sub Resynchroniser(xgidResynchro As String, photoResynchro As Mat)
        Dim periode As PeriodeDiffere = PeriodeEnCours
        ' Without an open period, nothing is recorded, and the XGID and photo are ignored.
        If periode Is Nothing Then Return
        If photoResynchro IsNot Nothing AndAlso Not photoResynchro.Empty() Then
            AssurerDossier()
            Dim nom As String = $"P{periode.Numero:00}_resynchro.jpg"
            photoResynchro.SaveImage(Path.Combine(_dossier, nom))
            periode.FichierPhotoResynchro = nom
        End If
        periode.XgidResynchro = If(xgidResynchro, "")
        periode.HeureResynchro = DateTime.Now
        ' Once closed, the period is no longer PeriodeEnCours, so the next Decrocher opens a new
        ' one.
        periode.EstFermee = True
        Enregistrer()
    End Sub

    ' ------------------------------------------------------------------
    ' §5.8 — rattrapage d'une période dépassée
    ' ------------------------------------------------------------------

    ''' <summary>
    ''' Efface la période ouverte ET tous ses coups (photos comprises).
    ''' Le compteur de rattrapages est incrémenté. Les coups issus
    ''' des périodes précédentes (fermées) sont conservés.
    ''' </summary>
    Public Sub AbandonnerPeriodeRattrapee()
        Dim periode As PeriodeDiffere = PeriodeEnCours
        If periode Is Nothing Then Return
        For Each coup As CoupDiffere In periode.Coups
            SupprimerFichier(coup.FichierPhoto)
        Next
        SupprimerFichier(periode.FichierPhotoResynchro)
        SupprimerFichier(periode.FichierPhotoDepart)
        _session.Periodes.Remove(periode)
        ' The counter is kept in the session and shown by LigneStatistiques.
        _session.NombreRattrapages += 1
        ReconstruireIndex()
        ' With no period left, Enregistrer would write nothing and the old session.xml would
        ' remain. Deleting the folder keeps the match from being reloaded as interrupted.
        If _session.Periodes.Count = 0 Then
            Try
                If Directory.Exists(_dossier) Then Directory.Delete(_dossier, True)
            Catch
            End Try
        Else
            Enregistrer()
        End If
    End Sub

    ' ------------------------------------------------------------------
    ' §5.10 — état instantané et restauration par annulation (Ctrl+Z)
    ' ------------------------------------------------------------------

    ''' <summary>Capture l'état instantané de la session de différé, à prendre AVANT une action modificatrice (ajout ou suppression de coup), afin de pouvoir l'annuler par Ctrl+Z.</summary>
    Public Function PrendreInstantane() As InstantaneDiffere
        ' Only counts and the last period's resynchronisation fields are captured. Changes made in
        ' place, such as MarquerRetraite, are not undone by RestaurerInstantane.
        Dim i As New InstantaneDiffere() With {.NombrePeriodes = _session.Periodes.Count}
        Dim derniere As PeriodeDiffere = _session.Periodes.LastOrDefault()
        If derniere IsNot Nothing Then
            i.NombreCoupsDernierePeriode = derniere.Coups.Count
            i.DernierePeriodeFermee = derniere.EstFermee
            i.XgidResynchro = derniere.XgidResynchro
            i.FichierPhotoResynchro = derniere.FichierPhotoResynchro
        End If
        Return i
    End Function

    ''' <summary>Restaure l'état instantané capturé par PrendreInstantane, en supprimant les coups et les périodes effectivement créés (fichiers photos compris) ; sans effet si aucune modification depuis la capture.</summary>
    Public Sub RestaurerInstantane(i As InstantaneDiffere)
        If i Is Nothing Then Return
        ' Supprime les périodes créées depuis la capture, en partant de la fin.
        While _session.Periodes.Count > i.NombrePeriodes
            Dim periode As PeriodeDiffere = _session.Periodes(_session.Periodes.Count - 1)
            For Each coup As CoupDiffere In periode.Coups
                SupprimerFichier(coup.FichierPhoto)
            Next
            SupprimerFichier(periode.FichierPhotoResynchro)
            SupprimerFichier(periode.FichierPhotoDepart)
            _session.Periodes.RemoveAt(_session.Periodes.Count - 1)
        End While
        ' Annule les coups et la resynchro ajoutés sur la dernière période.
        If _session.Periodes.Count > 0 AndAlso _session.Periodes.Count = i.NombrePeriodes Then
            Dim derniere As PeriodeDiffere = _session.Periodes(_session.Periodes.Count - 1)
            ' Moves added after the capture are always at the end of the last period, so they are
            ' removed from the end.
            While derniere.Coups.Count > i.NombreCoupsDernierePeriode
                SupprimerFichier(derniere.Coups(derniere.Coups.Count - 1).FichierPhoto)
                derniere.Coups.RemoveAt(derniere.Coups.Count - 1)
            End While
            ' The resynchronisation photo is deleted only if its name changed since the snapshot.
            ' A file already referenced at capture is kept.
            If derniere.FichierPhotoResynchro <> i.FichierPhotoResynchro Then
                SupprimerFichier(derniere.FichierPhotoResynchro)
            End If
            derniere.EstFermee = i.DernierePeriodeFermee
            derniere.XgidResynchro = i.XgidResynchro
            derniere.FichierPhotoResynchro = i.FichierPhotoResynchro
        End If
        ReconstruireIndex()
        If _session.Periodes.Count = 0 Then
            Try
                If Directory.Exists(_dossier) Then Directory.Delete(_dossier, True)
            Catch
            End Try
        Else
            Enregistrer()
        End If
    End Sub

    Public Sub MarquerFinMatch()
        ' The open period is closed without a position or photo before the match is marked as
        ' ended.
        If EnDiffere Then Resynchroniser("", Nothing)
        _session.MatchTermine = True
        Enregistrer()
    End Sub

    ' ------------------------------------------------------------------
    ' Accès par cellule (§5.3, geste porteur d'info — utilisé au §5.10)
    ' ------------------------------------------------------------------

    ''' <summary>Le coup différé porté par une cellule, Nothing s'il n'y en a pas.</summary>
    Public Function CoupParCellule(indexLigne As Integer, colonneBlanc As Boolean) As CoupDiffere
        Dim resultat As CoupDiffere = Nothing
        If _parCellule.TryGetValue(CleCellule(indexLigne, colonneBlanc), resultat) Then Return resultat
        Return Nothing
    End Function

    Public Function EstCoupDiffere(indexLigne As Integer, colonneBlanc As Boolean) As Boolean
        Return _parCellule.ContainsKey(CleCellule(indexLigne, colonneBlanc))
    End Function

    ' ------------------------------------------------------------------
    ' §5.9 — période d'un coup (en-tête grisé, position d'avant)
    ' ------------------------------------------------------------------

    Public Function PeriodeDe(coup As CoupDiffere) As PeriodeDiffere
        Return _session.Periodes.FirstOrDefault(Function(p) p.Coups.Contains(coup))
    End Function

    ''' <summary>
    ''' Position XGID d'un coup différé AVANT qu'il soit joué : le XGID de
    ''' départ de la période pour son premier coup, sinon le XGID après du
    ''' coup précédent de la même période.
    ''' Chaîne vide si la période du coup est inconnue.
    ''' </summary>
    Public Function XgidAvant(coup As CoupDiffere) As String
        Dim periode As PeriodeDiffere = PeriodeDe(coup)
        If periode Is Nothing Then Return ""
        Dim index As Integer = periode.Coups.IndexOf(coup)
        ' Index 0 is the period's first move, whose position before is the period's departure
        ' XGID.
        If index <= 0 Then Return periode.XgidDepart
        Return periode.Coups(index - 1).XgidApres
    End Function

    ' ------------------------------------------------------------------
    ' §5.11 — navigation des coups à retraiter
    ' ------------------------------------------------------------------

    ''' <summary>Coups à retraiter, dans l'ordre de traitement d'un match (numéro de ligne, colonne blanche d'abord).</summary>
    Public Function CoupsARetraiter() As List(Of CoupDiffere)
        Return _session.Periodes.SelectMany(Function(p) p.Coups).Where(Function(c) c.Etat = EtatDiffere.ARetraiter).OrderBy(Function(c) c.IndexLigne).ThenBy(Function(c) If(c.ColonneBlanc, 0, 1)).ToList()
    End Function

    Public Sub MarquerRetraite(coup As CoupDiffere, desSaisis As String, coupValide As String, xgidApres As String)
        coup.DesSaisis = If(desSaisis, "")
        coup.CoupValide = If(coupValide, "")
        coup.XgidApres = If(xgidApres, "")
        coup.Etat = EtatDiffere.Retraite
        Enregistrer()
    End Sub

    ' ------------------------------------------------------------------
    ' §5.12 — suppression de coups différés
    ' ------------------------------------------------------------------

    ''' <summary>Retire des coups différés (sans aucun contrôle) et nettoie les périodes devenues vides.</summary>
    Public Sub RetirerCoups(coups As IEnumerable(Of CoupDiffere))
        If coups Is Nothing Then Return
        Dim liste As New List(Of CoupDiffere)(coups)
        If liste.Count = 0 Then Return
        For Each periode As PeriodeDiffere In _session.Periodes
            For Each coup As CoupDiffere In liste
                ' Remove returns True only for the period that held the move, so each photo is
                ' deleted once.
                If periode.Coups.Remove(coup) Then SupprimerFichier(coup.FichierPhoto)
            Next
        Next
        ' ToList copies the selection before Remove changes the collection. Every period left with
        ' no move is removed, except the open period.
        For Each periode As PeriodeDiffere In _session.Periodes.Where(Function(x) x.Coups.Count = 0 AndAlso x IsNot PeriodeEnCours).ToList()
            SupprimerFichier(periode.FichierPhotoResynchro)
            SupprimerFichier(periode.FichierPhotoDepart)
            _session.Periodes.Remove(periode)
        Next
        ReconstruireIndex()
        If _session.Periodes.Count = 0 Then
            Try
                If Directory.Exists(_dossier) Then Directory.Delete(_dossier, True)
            Catch
            End Try
        Else
            Enregistrer()
        End If
    End Sub

    ' ------------------------------------------------------------------
    ' §5.13 — contrôle de resynchronisation
    ' ------------------------------------------------------------------

    ''' <summary>
    ''' Vrai si le dernier coup de la période, une fois retraité, aboutit à
    ''' la position de la resynchronisation. Une période sans coup ou sans
    ''' resynchronisation ne pose aucun problème.
    ''' </summary>
    Public Function ControleResynchro(periode As PeriodeDiffere) As Boolean
        If periode Is Nothing OrElse periode.Coups.Count = 0 Then Return True
        ' This also covers a period closed by MarquerFinMatch, which stores an empty
        ' resynchronisation XGID.
        If String.IsNullOrEmpty(periode.XgidResynchro) Then Return True
        Dim dernierCoup As CoupDiffere = periode.Coups(periode.Coups.Count - 1)
        ' A last move not yet reprocessed always fails the check.
        If dernierCoup.Etat <> EtatDiffere.Retraite Then Return False
        ' Only the position part is compared, so the fields after the first colon may differ. For
        ' example, "XGID=P:1:0" and "P:0:1" both reduce to "P".
        Return String.Equals(PartiePosition(dernierCoup.XgidApres), PartiePosition(periode.XgidResynchro), StringComparison.Ordinal)
    End Function

    ' ------------------------------------------------------------------
    ' Photos et fichiers du dossier
    ' ------------------------------------------------------------------

    ''' <summary>Charge une photo du dossier de session comme Bitmap ; Nothing si absente ou illisible.</summary>
    Public Function ChargerPhoto(nomFichier As String) As Bitmap
        If String.IsNullOrEmpty(nomFichier) Then Return Nothing
        Dim chemin As String = Path.Combine(_dossier, nomFichier)
        If Not File.Exists(chemin) Then Return Nothing
        Try
            ' The bytes are read into memory and copied into a new Bitmap, so the returned image
            ' keeps no file open. The photo can then still be deleted or overwritten.
            Dim octets() As Byte = File.ReadAllBytes(chemin)
            Using flux As New MemoryStream(octets), imageLue As Image = Image.FromStream(flux)
                Return New Bitmap(imageLue)
            End Using
        Catch
            Return Nothing
        End Try
    End Function

    ''' <summary>Copie les fichiers du dossier de session vers un dossier cible (archivage d'un classeur).</summary>
    Public Function ArchiverVers(dossierCible As String) As Boolean
        Try
            ' A match that never wrote to disk has nothing to copy, which counts as success.
            If Not Directory.Exists(_dossier) Then Return True
            Directory.CreateDirectory(dossierCible)
            For Each fichier As String In Directory.GetFiles(_dossier)
                File.Copy(fichier, Path.Combine(dossierCible, Path.GetFileName(fichier)), True)
            Next
            Return True
        Catch
            Return False
        End Try
    End Function

    ' ------------------------------------------------------------------
    ' Annulations utilisateur
    ' ------------------------------------------------------------------

    ''' <summary>Efface l'index des coups et le dossier du match.</summary>
    Public Sub ToutSupprimer()
        ' Only the index and the folder are cleared. The session stays in memory, so a later
        ' Enregistrer writes the folder again.
        _parCellule.Clear()
        Try
            If Directory.Exists(_dossier) Then Directory.Delete(_dossier, True)
        Catch
        End Try
    End Sub

    ' ------------------------------------------------------------------
    ' §5.14 — libellé discret
    ' ------------------------------------------------------------------
    Public Function LigneStatistiques() As String
        Return $"Différés : {NombreDecrochages} période(s) ouverte(s), {NombreCoupsDifferes} coup(s), {NombreARetraiter} à retraiter, {_session.NombreRattrapages} rattrapage(s) réussi(s)"
    End Function

    ' ------------------------------------------------------------------
    ' Persistance XML
    ' ------------------------------------------------------------------

    Public Sub Enregistrer()
        ' With no period there is no session.xml. Charger then returns Nothing, and
        ' NettoyerOrphelins deletes the folder.
        If _session.Periodes.Count = 0 Then Return  ' aucune activité : rien à persister
        AssurerDossier()
        Dim cible As String = Path.Combine(_dossier, NomFichierSession)
        ' The file is serialized to a temporary file first, so a serialization failure leaves the
        ' previous session.xml untouched.
        Dim tmp As String = cible & ".tmp"
        Dim serie As New XmlSerializer(GetType(SessionDiffere))
        Using fs As New FileStream(tmp, FileMode.Create, FileAccess.Write, FileShare.None)
            serie.Serialize(fs, _session)
        End Using
        If File.Exists(cible) Then File.Delete(cible)
        File.Move(tmp, cible)
    End Sub

    ' ------------------------------------------------------------------
    ' Interne
    ' ------------------------------------------------------------------

    Private Shared Function CleCellule(indexLigne As Integer, colonneBlanc As Boolean) As Integer
        Return (indexLigne * 2) + If(colonneBlanc, 0, 1)
    End Function

    Private Function ExigerPeriode() As PeriodeDiffere
        Dim periode As PeriodeDiffere = PeriodeEnCours
        ' Adding a move requires an open period. Decrocher must come first.
        If periode Is Nothing Then Throw New InvalidOperationException("AjouterCoup appelé hors différé : appeler Decrocher d'abord.")
        Return periode
    End Function

    Private Sub PreparerCoup(coup As CoupDiffere, periode As PeriodeDiffere)
        ' A missing move is rejected before anything is written to disk.
        If coup Is Nothing Then Throw New ArgumentNullException(NameOf(coup))
        ' A timestamp set by the caller is kept. Only the default value is replaced.
        If coup.Horodatage = DateTime.MinValue Then coup.Horodatage = DateTime.Now
        ' Every added move starts as to be reprocessed, whatever state the caller passed.
        coup.Etat = EtatDiffere.ARetraiter
        coup.FichierPhoto = $"P{periode.Numero:00}_L{Math.Max(coup.IndexLigne, 0):000}{If(coup.ColonneBlanc, "B", "N")}.jpg"
    End Sub

    Private Function ValiderAjout(coup As CoupDiffere, periode As PeriodeDiffere) As CoupDiffere
        periode.Coups.Add(coup)
        ' When two moves share a cell, the later one replaces the earlier one in the index. A move
        ' with a negative line is stored but cannot be found by cell.
        If coup.IndexLigne >= 0 Then _parCellule(CleCellule(coup.IndexLigne, coup.ColonneBlanc)) = coup
        Enregistrer()
        Return coup
    End Function

    Private Sub ReconstruireIndex()
        _parCellule.Clear()
        For Each periode As PeriodeDiffere In _session.Periodes
            For Each coup As CoupDiffere In periode.Coups
                ' Same rule as ValiderAjout, so the index after a reload or a removal matches the
                ' one built by successive additions.
                If coup.IndexLigne >= 0 Then _parCellule(CleCellule(coup.IndexLigne, coup.ColonneBlanc)) = coup
            Next
        Next
    End Sub

    Private Sub AssurerDossier()
        If Not Directory.Exists(_dossier) Then Directory.CreateDirectory(_dossier)
    End Sub

    Private Sub SupprimerFichier(nomFichier As String)
        ' An empty name means no photo, so there is nothing to delete.
        If String.IsNullOrEmpty(nomFichier) Then Return
        Try
            Dim chemin As String = Path.Combine(_dossier, nomFichier)
            If File.Exists(chemin) Then File.Delete(chemin)
        Catch
        End Try
    End Sub

    ''' <summary>Partie position d'un XGID (avant le premier deux-points, sans le préfixe XGID=).</summary>
    Private Shared Function PartiePosition(xgid As String) As String
        If String.IsNullOrEmpty(xgid) Then Return ""
        Dim valeur As String = xgid
        ' The prefix is matched case-insensitively and its 5 characters are removed.
        If valeur.StartsWith("XGID=", StringComparison.OrdinalIgnoreCase) Then valeur = valeur.Substring(5)
        Dim index As Integer = valeur.IndexOf(":"c)
        Return If(index >= 0, valeur.Substring(0, index), valeur)
    End Function

    Private Shared Function NomSansCaracteresInterdits(nom As String) As String
        Dim proprete As String = If(String.IsNullOrWhiteSpace(nom), NouvelIdMatch(), nom)
        For Each caractere As Char In Path.GetInvalidFileNameChars()
            proprete = proprete.Replace(caractere, "_"c)
        Next
        Return proprete
    End Function

End Class
