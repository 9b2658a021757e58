Imports Microsoft.Web.WebView2.Core
Imports Microsoft.Web.WebView2.WinForms
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

Partial Public Class frmMatch
    Inherits System.Windows.Forms.Form

    Partial Private NotInheritable Class ko
        ''' <summary>
        ''' Report lines, appended in order; every step of the analysis adds its messages here,
        ''' including anomalies, and nothing is ever removed.
        ''' </summary>
        Public cth As List(Of String)
        ''' <summary>
        ''' Dice detections already available; when it holds at least one entry it is used as-is,
        ''' and the fallback dice detection is skipped.
        ''' </summary>
        Public cti As List(Of DiceDetectionResult)
        ''' <summary>
        ''' Points passed to DetecterDesPourMasqueRepli; they are used only when cti is empty.
        ''' </summary>
        Public ctj As List(Of OpenCvSharp.Point)
        ''' <summary>
        ''' Dice result. It is first set from the read dice (values above zero) or from
        ''' reconstructed distances, then replaced by etatFinal.DesJoues, or by Nothing when that
        ''' list is missing or empty.
        ''' </summary>
        Public ctk As List(Of Integer)
        ''' <summary>
        ''' Reconstructed moves as (source point, destination point, distance). They are applied to
        ''' dicoDernierPasse2, then cleared once the application-state analysis has run.
        ''' </summary>
        Public ctl As List(Of (Integer, Integer, Integer))
        ''' <summary>
        ''' ctm, ctn and cto are handed unchanged to AnalyserTourParEtatApplicatif; this method
        ''' neither reads nor assigns them otherwise.
        ''' </summary>
        Public ctm As List(Of (Integer, Integer))
        Public ctn As List(Of Integer)
        Public cto As Integer
        ''' <summary>
        ''' Moves returned by the application-state analysis (etatFinal.Coups).
        ''' </summary>
        Public ctp As List(Of CoupApplicatif)
        ''' <summary>
        ''' Control summary from the final analysis (etatFinal.ResumeControle).
        ''' </summary>
        Public ctq As String
        ''' <summary>
        ''' Final status. It is read after the analysis block to decide whether the previous-state
        ''' history is rotated; "CoupRefuse" leaves that history untouched.
        ''' </summary>
        Public ctr As String
        ''' <summary>
        ''' Game state built at the very end from dicoDernierPasse2, with both extra pairs set to
        ''' (0, 0). It is assigned whatever the status.
        ''' </summary>
        Public cts As EtatJeu
        Public ctt As frmMatch.kn

        ''' <summary>
        ''' Analyse automatique du premier coup à partir de l'image redressée du plateau.
        ''' </summary>
        Friend Sub AnalyserPremierCoup()
            ' The warp Mat is disposed at End Using. An empty image logs one line and leaves
            ' before any field is changed.
            Using image As Mat = ctt.csy.LireWarp(ctt.csu)
                If image.Empty() Then
                    cth.Add("Impossible de charger le warp.")
                    Exit Sub
                End If

                Using imageEnCours As Mat = image.Clone()
                    ' Existing detections take priority; otherwise dice are detected again on this
                    ' image, using the points in ctj.
                    Dim detections As List(Of DiceDetectionResult) = If(cti.Count > 0, cti, ctt.csy.DetecterDesPourMasqueRepli(image, ctj))
                    ' Slots covered by dice; this set is passed to every board and zone detection
                    ' below so those slots are treated apart.
                    Dim slotsOccupesParDes As HashSet(Of String) = ctt.csy.ConstruireSlotsOccupesParDes(detections)

                    Dim zonesDetectPlateauDepart As New List(Of CheckerDetector.ZoneDetectionResult)

                    ' Expected start position, keyed by point 1..24. Here couleur is the owning
                    ' player (1 or 2) and nombre the checker count. The table depends on the
                    ' orientation found earlier.
                    Dim zonesDetectGlobal As Dictionary(Of Integer, (couleur As Integer, nombre As Integer))
                    If ctt.csy._orientationRetournee Then
                        zonesDetectGlobal = PositionDepartAttendueRetournee
                    Else
                        zonesDetectGlobal = PositionDepartAttendue
                    End If

                    cth.Add($"Orientation : {If(ctt.csy._orientationRetournee, "retournée", "normale")} (déterminée au contrôle de départ)")
                    cth.Add("")

                    ' Only colours 1 and 2 are accepted; any other value stops the analysis after
                    ' a report line.
                    If ctt.csv <> 1 AndAlso ctt.csv <> 2 Then
                        cth.Add("Couleur du joueur non fournie — analyse impossible.")
                        Exit Sub
                    Else
                        Dim zonesDetect1 As List(Of CheckerDetector.ZoneDetectionResult) = Nothing

                        ' Unlike zonesDetectGlobal, the tuple here holds (colour-1 count, colour-2
                        ' count) per point, despite the field names. It is always filled from the
                        ' reversed start table, whatever the orientation. Points absent from that
                        ' table stay (0, 0).
                        Dim hpdReel As New Dictionary(Of Integer, (couleur As Integer, nombre As Integer))
                        '—— hpdReel : état de départ en repère jeu
                        For i = 1 To 24
                            hpdReel(i) = (0, 0)
                        Next
                        Dim zonesDetect2 As Dictionary(Of Integer, (couleur As Integer, nombre As Integer))
                        zonesDetect2 = PositionDepartAttendueRetournee
                        For Each paire In zonesDetect2
                            hpdReel(paire.Key) = If(
                                paire.Value.couleur = 1,
                                (paire.Value.nombre, 0),    ' Brun → colonne Brun (premier)
                                (0, paire.Value.nombre)     ' Crème → colonne Crème (deuxième)
                            )
                        Next

                        ' Dice-occupied slots converted into the game frame, for the final
                        ' application-state analysis.
                        Dim slotsDansReperejeu As HashSet(Of String) = ctt.csy.SlotsDansRepereJeu(slotsOccupesParDes)

                        ' Integers returned here are passed only to the final analysis, which
                        ' receives them as its last argument.
                        Dim flechesSlot0Ignores As HashSet(Of Integer) = ctt.csy.FlechesSlot0ChangeesSelonDecor(image, slotsOccupesParDes, cth)

                        ' First board pass, with no expected or maximum matrices (Nothing, 0,
                        ' Nothing). Its zones are used only to determine the first player's
                        ' colour. Each pass works on its own clone, disposed at End Using.
                        Using imageEnCours2 As Mat = image.Clone()
                            zonesDetect1 = ctt.csy.ZonesDansRepereJeu(CheckerDetector.AnalyserPlateau(
                                ctt.csy._warpCalibration,
                                imageEnCours2, imageEnCours,
                                slotsOccupesParDes,
                                PasAngleModeleVideau,
                                PasAngleModeleVideau,
                                True, True, Nothing, 0, Nothing))
                        End Using

                        ' The detected colour may differ from csv. In that case csv is overwritten
                        ' and csx is set to True, so everything below uses the corrected colour.
                        Dim ResultatDetection As Integer =
                            ctt.csy.DeterminerCouleurPremierCoup(zonesDetect1, hpdReel, ctt.csv, ctt.csw, cth)

                        If ResultatDetection <> ctt.csv Then
                            ctt.csv = ResultatDetection
                            ctt.csx = True
                        End If

                        ' Second pass, run only for a valid colour: the expected and maximum
                        ' checker matrices derived from hpdReel constrain detection. Its zones
                        ' replace the first pass's in zonesDetect1.
                        If ctt.csv = 1 OrElse ctt.csv = 2 Then
                            ' Les damiers attendu et maximum sont déduits de hpdReel et de la couleur ainsi déterminée.
                            Dim damiersAttendus(,) As Integer = ctt.csy.DamesAttenduesCameraDepuisEtat(hpdReel)

                            Dim damiersMax(,) As Integer = ctt.csy.DamesMaximumCameraDepuisEtat(hpdReel, (0, 0), (0, 0), ctt.csv)

                            Using imageEnCours2 As Mat = image.Clone()
                                zonesDetect1 = ctt.csy.ZonesDansRepereJeu(CheckerDetector.AnalyserPlateau(
                                    ctt.csy._warpCalibration,
                                    imageEnCours2,
                                    imageEnCours,
                                    slotsOccupesParDes,
                                    PasAngleModeleVideau,
                                    PasAngleModeleVideau,
                                    True, True,
                                    damiersAttendus, ctt.csv, damiersMax))
                            End Using

                        End If

                        ' --- Départs : les zones hôtes du joueur actif ---
                        Dim listeHotesActifs = zonesDetectGlobal.Where(Function(kvp) kvp.Value.couleur = ctt.csv).ToList()
                        ' The start zone holding the fewest expected checkers (first such one on
                        ' ties) is kept as a reference. It is excluded from the reinforcement
                        ' check further down.
                        Dim hoteRef = listeHotesActifs.OrderBy(Function(k) k.Value.nombre).First()
                        Dim premierDepartRef As Integer = hoteRef.Key
                        cth.Add("=== Départs (4 zones du joueur actif uniquement) ===")

                        Dim horsPlateauTotal As Integer = 0
                        ' Départs détectés retenus pour la reconstruction : (point, nombre de dames parties)
                        Dim departsPasse2 As New List(Of (Integer, Integer))
                        ' Start zones are read in ascending point order, each with a fresh circle
                        ' detection in its own zone rectangle.
                        For Each paire In listeHotesActifs.OrderBy(Function(k) k.Key)
                            Dim couchePlat As Integer = paire.Key
                            Dim departAttenduAffichage As Integer = paire.Value.nombre

                            Dim detect As WarpRectangle = CheckerDetector.GetDetectionZone(ctt.csy._warpCalibration, couchePlat)
                            Dim zone As CheckerDetector.ZoneDetectionResult = CheckerDetector.DetectCirclesInZone(
                                ctt.csy._warpCalibration, image, imageEnCours,
                                detect, couchePlat, slotsOccupesParDes,
                                True)
                            zonesDetectPlateauDepart.Add(zone)

                            ' --- Lecture du départ par les slots image ---
                            ' Slot d'index départ-1 : s'il ne porte pas de dame du joueur, on regarde le slot précédent.
                            Dim etatDepart As Integer = zone.Slots(departAttenduAffichage - 1).Etat
                            Dim etatPrecedent As Integer = zone.Slots(Math.Max(0, departAttenduAffichage - 2)).Etat
                            Dim departDetecte As Integer
                            If etatDepart = ctt.csv Then
                                departDetecte = departAttenduAffichage
                            ElseIf etatPrecedent = ctt.csv Then
                                departDetecte = departAttenduAffichage - 1
                            Else
                                departDetecte = departAttenduAffichage - 2
                            End If
                            ' Guards the expected-minus-two branch when only one checker was
                            ' expected.
                            If departDetecte < 0 Then departDetecte = 0

                            ' --- Nombre de dames parties = dames attendues − dames trouvées ---
                            Dim nombreParties As Integer = departAttenduAffichage - departDetecte
                            horsPlateauTotal += nombreParties
                            If nombreParties > 0 Then departsPasse2.Add((couchePlat, nombreParties))

                            Dim Ligne As String = $"Point {ctt.csy.NumeroPourAffichageJoueur(couchePlat, ctt.csv)} : {departDetecte} dame(s) trouvée(s) (départ : {departAttenduAffichage}) — {nombreParties} partie(s)"
                            ' Slot state 3 marks an uncertain reading; the line is still counted.
                            If etatDepart = 3 OrElse etatPrecedent = 3 Then Ligne &= " — slot incertain"
                            cth.Add(Ligne)
                        Next
                        ' Jamais plus de 2 départs sur le premier coup.
                        If horsPlateauTotal > 2 Then
                            cth.Add($"ANOMALIE : {horsPlateauTotal} départs détectés, plus de 2 impossible sur ce premier coup.")
                        End If

                        cth.Add("")
                        cth.Add("=== Arrivées ===")
                        Dim arriveeTotaleTotal As Integer = 0
                        ' Arrivées détectées retenues pour la reconstruction : (point, nombre de dames arrivées)
                        Dim arriveesPasse2 As New List(Of (Integer, Integer))

                        ' Candidate arrival points lie 1 to 6 pips from each start zone. Colour 1
                        ' moves toward lower numbers, colour 2 toward higher ones. Off-board
                        ' targets and any point of the start table are dropped. The SortedSet
                        ' removes duplicates and orders the points; for example, colour 2 from
                        ' point 1 gives 2..7 minus the start points.
                        Dim orientationsArrivee As New SortedSet(Of Integer)
                        For Each paire In listeHotesActifs
                            For dist = 1 To 6
                                Dim arrivee As Integer = If(ctt.csv = 1, paire.Key - dist, paire.Key + dist)
                                If arrivee >= 1 AndAlso arrivee <= 24 AndAlso Not zonesDetectGlobal.ContainsKey(arrivee) Then
                                    orientationsArrivee.Add(arrivee)
                                End If
                            Next
                        Next
                        ' Seuls les 2 premiers slots de chaque zone d'arrivée sont examinés.
                        For Each couche In orientationsArrivee
                            Dim detect As WarpRectangle = CheckerDetector.GetDetectionZone(ctt.csy._warpCalibration, couche)
                            Dim zone As CheckerDetector.ZoneDetectionResult = CheckerDetector.DetectCirclesInZone(
                                ctt.csy._warpCalibration, image, imageEnCours,
                                detect, couche, slotsOccupesParDes,
                                True
                            )

                            zonesDetectPlateauDepart.Add(zone)

                            ' Only the two nearest slots are counted, so a single zone contributes
                            ' at most 2 arrivals.
                            Dim nombreArrivees As Integer = zone.Slots.Take(2).Where(Function(s) s.Etat = ctt.csv).Count()
                            If nombreArrivees > 0 Then
                                arriveeTotaleTotal += nombreArrivees
                                arriveesPasse2.Add((couche, nombreArrivees))
                                cth.Add($"Point {ctt.csy.NumeroPourAffichageJoueur(couche, ctt.csv)} : " &
                                    $"{nombreArrivees} dame(s) trouvée(s) (zone vide en P-1).")
                            End If
                        Next
                        ' Renforts sur les autres zones hôtes : une zone déjà à 5 dames n'est pas analysable
                        ' par les slots ; elle est mémorisée comme arrivée indéterminée.
                        Dim arriveesIndeterminees As New List(Of Integer)
                        ' Reinforcement check on the player's other start zones. The slot at index
                        ' "expected count" is the first one past the original stack. For example,
                        ' with 3 expected, slot 3 holding the player's colour means one checker
                        ' arrived. Each zone adds at most 1.
                        For Each paire In listeHotesActifs.OrderBy(Function(k) k.Key)
                            Dim depart As Integer = paire.Key
                            If depart = premierDepartRef Then Continue For
                            Dim ecart As Integer = paire.Value.nombre

                            ' With 5 or more expected, the needed slot index is not read; the
                            ' point is recorded for later deduction through the moves.
                            If ecart >= 5 Then
                                arriveesIndeterminees.Add(depart)
                                Continue For
                            End If

                            Dim detect As WarpRectangle = CheckerDetector.GetDetectionZone(ctt.csy._warpCalibration, depart)
                            Dim zone As CheckerDetector.ZoneDetectionResult = CheckerDetector.DetectCirclesInZone(
                                ctt.csy._warpCalibration, image, imageEnCours,
                                detect, depart, slotsOccupesParDes,
                                True
                            )
                            zonesDetectPlateauDepart.Add(zone)
                            If zone.Slots(ecart).Etat = ctt.csv Then
                                arriveeTotaleTotal += 1
                                arriveesPasse2.Add((depart, 1))
                                cth.Add($"Point {ctt.csy.NumeroPourAffichageJoueur(depart, ctt.csv)} : 1 dame(s) de renfort trouvée(s) (départ : {ecart}).")
                            End If
                        Next

                        If arriveesIndeterminees.Count > 0 Then
                            Dim indetCres = arriveesIndeterminees.Select(Function(c) ctt.csy.NumeroPourAffichageJoueur(c, ctt.csv)).ToList()
                            cth.Add("Zones déjà pleines à 5 en P-1 (indétectables par les slots) : " & $"{String.Join(", ", indetCres)} — la déduction par les dés tranchera si besoin.")
                        End If

                        ' Vérification : jamais plus de 2 arrivées.
                        If arriveeTotaleTotal > 2 Then
                            cth.Add($"ANOMALIE : {arriveeTotaleTotal} arrivées détectées, plus de 2 impossible sur ce premier coup.")
                        End If

                        cth.Add("")
                        cth.Add($"=== Résumé === Départs : {horsPlateauTotal} — Arrivées : {arriveeTotaleTotal}")

                        ' Starting board for applying the moves, converted from the
                        ' orientation-dependent start table into the (colour-1 count, colour-2
                        ' count) form used by hpdReel.
                        Dim dicoDernierPasse2 As New Dictionary(Of Integer, (couleur As Integer, nombre As Integer))
                        For i = 1 To 24 : dicoDernierPasse2(i) = (0, 0) : Next
                        For Each kvp In zonesDetectGlobal
                            Dim ancien = dicoDernierPasse2(kvp.Key)
                            If kvp.Value.couleur = 1 Then
                                dicoDernierPasse2(kvp.Key) = (kvp.Value.nombre, ancien.nombre)
                            Else
                                dicoDernierPasse2(kvp.Key) = (ancien.couleur, kvp.Value.nombre)
                            End If
                        Next

                        ' === Coups reconstruits ===
                        ' La reconstruction du coup corrige les dés lus si le déplacement détecté
                        ' ne leur correspond pas ; sinon elle s'y conforme.
                        cth.Add("")
                        cth.Add("=== Coups reconstruits ===")

                        ' csv can only be 0 here if DeterminerCouleurPremierCoup returned 0.
                        If ctt.csv = 0 Then
                            cth.Add("(couleur du joueur non fournie — pas de reconstruction)")
                        Else
                            ' Missing dice become an empty list. Zero values are dropped from the
                            ' displayed dice but passed unfiltered to ReconstruireCoups.
                            Dim desListe = If(ctt.csw, New List(Of Integer))
                            Dim dieDie = String.Join("-", desListe.Where(Function(v) v > 0))
                            Dim _rdecor = ctt.csy.ReconstruireCoups(departsPasse2, arriveesPasse2, ctt.csv, desListe)
                            ' ReconstruireCoups returns (moves, status, message). "AucunCoup" and
                            ' "Echec" only log the message and leave ctk and ctl as they were. The
                            ' reconstructed statuses derive dice by splitting each move distance
                            ' with DecomposerDistanceAffichage.
                            Select Case _rdecor.Item2
                                Case "AucunCoup", "Echec"
                                    cth.Add(_rdecor.Item3)
                                Case "Conforme"
                                    cth.Add($"Déplacement conforme aux dés lus ({dieDie}).")
                                    For Each c In _rdecor.Item1
                                        cth.Add(ctt.csy.FormaterCoup(c, ctt.csv))
                                    Next
                                    ctk = desListe.Where(Function(v) v > 0).ToList()
                                    ctl = _rdecor.Item1
                                Case "ReconstruitAvecDes"
                                    cth.Add($"Le déplacement ne correspond pas aux dés lus ({dieDie}) — dés reconstruits à partir du déplacement.")
                                    For Each c In _rdecor.Item1
                                        cth.Add(ctt.csy.FormaterCoup(c, ctt.csv))
                                    Next
                                    ctk = _rdecor.Item1.SelectMany(Function(c) ctt.csy.DecomposerDistanceAffichage(c.Item3, 4)).ToList()
                                    cth.Add($"Dés reconstruits : {String.Join("-", ctk)}")
                                    ctl = _rdecor.Item1
                                Case "ReconstruitSansDes"
                                    cth.Add("Aucun dé détecté — dés entièrement reconstruits à partir du déplacement.")
                                    For Each c In _rdecor.Item1
                                        cth.Add(ctt.csy.FormaterCoup(c, ctt.csv))
                                    Next
                                    ctk = _rdecor.Item1.SelectMany(Function(c) ctt.csy.DecomposerDistanceAffichage(c.Item3, 4)).ToList()
                                    cth.Add($"Dés reconstruits : {String.Join("-", ctk)}")
                                    ctl = _rdecor.Item1
                            End Select

                            ' 6ème dame déduite : un coup arrive sur une zone déjà pleine à 5 en P-1.
                            If _rdecor.Item1 IsNot Nothing Then
                                For Each c In _rdecor.Item1
                                    If arriveesIndeterminees.Contains(c.Item2) Then
                                        cth.Add($"Point {ctt.csy.NumeroPourAffichageJoueur(c.Item2, ctt.csv)} : " & "6ème dame déduite (affichage : +6).")
                                    End If
                                Next
                            End If
                        End If

                        ' --- Application des coups reconstruits sur l'état de départ ---
                        If ctl IsNot Nothing Then
                            For Each c In ctl
                                Dim src = dicoDernierPasse2(c.Item1)
                                Dim dst = dicoDernierPasse2(c.Item2)
                                If ctt.csv = 1 Then
                                    dicoDernierPasse2(c.Item1) = (Math.Max(0, src.couleur - 1), src.nombre)
                                    dicoDernierPasse2(c.Item2) = (dst.couleur + 1, dst.nombre)
                                Else
                                    dicoDernierPasse2(c.Item1) = (src.couleur, Math.Max(0, src.nombre - 1))
                                    dicoDernierPasse2(c.Item2) = (dst.couleur, dst.nombre + 1)
                                End If
                            Next
                        End If

                        ' --- Vérification du total des dames du joueur actif ---
                        Dim totalActif = dicoDernierPasse2.Values.Sum(Function(v) If(ctt.csv = 1, v.couleur, v.nombre))
                        If totalActif <> PasAngleModeleVideau Then
                            cth.Add($"ANOMALIE : {totalActif} dames du joueur actif au total, 15 attendues.")
                        End If

                        ' --- Analyse par état applicatif ---
                        If zonesDetect1 IsNot Nothing Then
                            cth.Add("")
                            cth.Add("##### Reconstruction retenue : état de la partie + dés (ActiverEtatApplicatif) #####")
                            Dim etatFinal = ctt.csy.AnalyserTourParEtatApplicatif(
                                zonesDetect1,
                                hpdReel,
                                (0, 0),
                                (0, 0),
                                ctt.csv,
                                ctt.csw,
                                cth,
                                True,
                                False,
                                False,
                                False,
                                slotsDansReperejeu,
                                ctm,
                                ctn,
                                cto,
                                flechesSlot0Ignores
                            )

                            dicoDernierPasse2 = etatFinal.EtatFinal.VersDictionnaire()

                            ctl = Nothing
                            ctp = etatFinal.Coups
                            ctk = If(etatFinal.DesJoues IsNot Nothing AndAlso etatFinal.DesJoues.Count > 0, etatFinal.DesJoues, Nothing)
                            ctq = etatFinal.ResumeControle
                            ctr = etatFinal.Statut

                            If etatFinal.Statut <> "CoupRefuse" Then
                                ' The reference update is started on the thread pool and not
                                ' awaited, so this method can finish before it does. It is skipped
                                ' for "CoupRefuse".
                                Task.Run(Sub() ctt.csy.MettreAJourReferenceDecorTour(ctt.csu, zonesDetect1, etatFinal, slotsOccupesParDes))
                            End If

                            ' On ne mémorise l'image que si la reconstruction a été acceptée.
                            If StatutsCoupEnregistre.Contains(etatFinal.Statut) Then
                                ctt.csy.MemoriserPhotoAvantCoup(ctt.csu, "premier coup " & etatFinal.Statut,
                                                               String.IsNullOrEmpty(etatFinal.Recalage))
                            End If
                        End If

                        ' En CoupRefuse, l'état précédent est conservé tel quel.
                        If ctr <> "CoupRefuse" Then
                            ' Retour arrière : l'état courant devient l'état précédent
                            ctt.csy._etatPrecedentSauvegarde = ctt.csy._etatPrecedent
                            ctt.csy._etatPrecedent = dicoDernierPasse2
                            ctt.csy._barrePrecedenteSauvegarde = ctt.csy._barrePrecedente
                            ctt.csy._sortiesPrecedentesSauvegarde = ctt.csy._sortiesPrecedentes
                            ctt.csy._barrePrecedente = (0, 0)
                            ctt.csy._sortiesPrecedentes = (0, 0)
                        End If

                        ' Built even after "CoupRefuse", from dicoDernierPasse2 as it stands at
                        ' this point.
                        cts = EtatJeuDepuisReference(dicoDernierPasse2, (0, 0), (0, 0))
                    End If
                End Using
            End Using

        End Sub

    End Class

End Class
