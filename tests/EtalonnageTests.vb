Imports System.Reflection
Imports System.Text.Json.Nodes
Imports Femto
Imports OpenCvSharp
Imports OpenCvSharp.Extensions

' The tests share ModuleCapture's camera, the current profile and the WinForms thread of Mono.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

' The calibration window (frmWarpCalibrationV2) and the rules it rests on.
Public Class EtalonnageTests

    Private Const Depart As String = "-b----E-C---eE---c-e----B-"
    ' The camera stand-in's port: each class has its own (a port stays taken a while after use).
    Private Const PortCamera As String = "8220"

    Private Shared Function Trouver(Of T As Control)(parent As Control, condition As Func(Of T, Boolean)) As T
        For Each c As Control In parent.Controls
            If TypeOf c Is T AndAlso condition(CType(c, T)) Then Return CType(c, T)
            Dim trouve = Trouver(c, condition)
            If trouve IsNot Nothing Then Return trouve
        Next
        Return Nothing
    End Function

    <Fact>
    Public Sub LaVerificationDonneLeBilanDeLInstallationAvecLesBonsComptes()
        ' Starting position with dice and cube, served by the camera stand-in; the profile a user
        ' has at the end of step 7.
        Dim dossier = Path.Combine(Path.GetTempPath(), "femto-etalonnage")
        Directory.CreateDirectory(dossier)
        PhotosPlateau.EcrirePhoto(Path.Combine(dossier, "01.jpg"), Depart, 3, 1, 1)
        Dim camera = Serveurs.Demarrer({"--camera", PortCamera, dossier})
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        profil.CameraIpWebcamUrl = "http://127.0.0.1:" & PortCamera
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        Dim rapport = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.MyDocuments), "Femto", "Bilan_installation.txt")
        If File.Exists(rapport) Then File.Delete(rapport)
        Dim bilanAffiche As String = Nothing
        ' xunit's own context would run the window's awaits on other threads.
        Dim contexte = Threading.SynchronizationContext.Current
        Try
            Threading.SynchronizationContext.SetSynchronizationContext(New WindowsFormsSynchronizationContext())
            Using fenetre As New frmWarpCalibrationV2()
                ' The user waits for the first photo, clicks step 8 (the check starts by itself),
                ' reads the report and closes it. A second timer pumps the continuations Mono
                ' leaves queued; a report opened inside its tick does not stop the first one.
                Dim minuteur As New Timer With {.Interval = 100}, pompe As New Timer With {.Interval = 100}
                Dim chrono = Stopwatch.StartNew()
                AddHandler pompe.Tick, Sub()
                                           Application.DoEvents()
                                           If chrono.Elapsed.TotalSeconds < 60 Then Return
                                           minuteur.Stop() : pompe.Stop()
                                           For Each ouverte In Application.OpenForms.Cast(Of Form)().ToList()
                                               ouverte.Close()
                                           Next
                                       End Sub
                Dim etape8Demandee = False
                AddHandler minuteur.Tick,
                    Sub()
                        Dim source = Trouver(Of PictureBox)(fenetre, Function(p) p.Name = "picSource")
                        Dim dialogue = Application.OpenForms.Cast(Of Form)().FirstOrDefault(Function(d) d.Text = "Vérification de l'étalonnage")
                        If dialogue IsNot Nothing Then
                            If dialogue.Visible Then
                                bilanAffiche = Trouver(Of RichTextBox)(dialogue, Function(r) True).Text
                                Trouver(Of Button)(dialogue, Function(b) b.Text = "Fermer").PerformClick()
                            End If
                        ElseIf bilanAffiche IsNot Nothing Then
                            minuteur.Stop() : pompe.Stop()
                            fenetre.Close()
                        ElseIf Not etape8Demandee AndAlso source.Image IsNot Nothing Then
                            etape8Demandee = True
                            Trouver(Of Button)(fenetre, Function(b) b.Text = "8").PerformClick()
                        End If
                    End Sub
                AddHandler fenetre.Shown, Sub()
                                              minuteur.Start()
                                              pompe.Start()
                                          End Sub
                fenetre.ShowDialog()
            End Using
        Finally
            Threading.SynchronizationContext.SetSynchronizationContext(contexte)
            camera.Stop()
            Directory.Delete(dossier, True)
        End Try
        Assert.NotNull(bilanAffiche)
        Dim texte = File.ReadAllText(rapport)
        Assert.Contains("Cadres des zones : 4 cadre(s) sur 4 vérifié(s) sur 30 dames", texte)
        Assert.Contains("Dames : 15 claire(s) et 15 foncée(s) vues sur 15 et 15", texte)
    End Sub

    <Fact>
    Public Sub LaCouleurEstLueAuPointCliqueMalgreLesReperesDuPlateau()
        ' The straightened board as the window shows it: the checkers found are circled and
        ' dotted in their centre.
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        Using warp = New WarpEngine().CorrectPerspective(PhotosPlateau.DessinerPhoto(Depart), profil), image As Mat = warp.ToMat(), analyse As Mat = image.Clone()
            CheckerDetector.DessinerResultatsResolus(profil, image, CheckerDetector.AnalyserPlateau(profil, image, analyse))
            Using marque As Bitmap = image.ToBitmap()
                Dim analyser = GetType(frmWarpCalibrationV2).GetMethod("AnalyzeObjectColor", BindingFlags.NonPublic Or BindingFlags.Static)
                ' Centre of the first white checker of point 13 (top left), under its dot.
                Dim zone = CheckerDetector.GetDetectionZone(profil, 13)
                Dim centre As New Drawing.Point(CInt((zone.P1.X + zone.P2.X) / 2), CInt(zone.P1.Y + profil.HauteurSlotZone(13) / 2))
                Dim echantillon = CType(analyser.Invoke(Nothing, {marque, centre}), WarpCheckerSample)
                Dim c = echantillon.DisplayColor, voulu = PhotosPlateau.DameClaire
                Assert.InRange(Math.Abs(CInt(c.R) - voulu.R) + Math.Abs(CInt(c.G) - voulu.G) + Math.Abs(CInt(c.B) - voulu.B), 0, 12)
                ' OpenCV's HSV of the light checker (240, 235, 220): H 21, S 21, V 240.
                Assert.InRange(echantillon.MeanHSV.Val2, 236.0, 244.0)
                Assert.InRange(echantillon.MeanHSV.Val1, 15.0, 27.0)
                Assert.Null(analyser.Invoke(Nothing, {marque, New Drawing.Point(-3, 10)}))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub LeProfilEnregistreSeRelitEtGardeLesClesInconnues()
        Dim fichier = Path.Combine(Path.GetTempPath(), "femto-profil-essai.json")
        File.WriteAllText(fichier, "{""CleFuture"": {""Seuil"": 7}, ""ResidualPerspective"": 3, ""CameraIpWebcamUrl"": ""http://192.168.1.20:8080""}")
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        profil.SourceRotation = 90
        Assert.True(profil.SaveModel(fichier))
        Dim json = CType(JsonNode.Parse(File.ReadAllText(fichier)), JsonObject)
        Assert.Equal(7, json("CleFuture")("Seuil").GetValue(Of Integer)())
        Assert.False(json.ContainsKey("ResidualPerspective"))
        Dim relu As New WarpCalibration()
        Assert.True(relu.LoadModel(fichier))
        Assert.Equal("http://127.0.0.1:8080", relu.CameraIpWebcamUrl)
        Assert.Equal(90, relu.SourceRotation)
        Assert.True(relu.SourceBoardCalibrated)
        Assert.Equal(profil.SourceRightBottomRight, relu.SourceRightBottomRight)
        Assert.Equal(PhotosPlateau.DameFoncee.ToArgb(), relu.Checker.Player2Color.ToArgb())
        Assert.Equal(PhotosPlateau.Videau.ToArgb(), relu.CubeColor.ToArgb())
        Assert.Equal(PhotosPlateau.CoteDe, relu.Dice1AverageWidth)
        File.Delete(fichier)
    End Sub

    <Fact>
    Public Sub LeCompteurDeRotationMontreSesChiffres()
        Using r As New Repondeur(), fenetre As New frmWarpCalibrationV2()
            fenetre.Show()
            ' The photo the window takes once shown is over before it closes (left running, it
            ' stalled the next window's timers).
            Dim statut = CType(Champ(fenetre, "StatusStrip1"), StatusStrip)
            Attendre(Function() statut.Items(0).Text.Contains("photo prise") OrElse statut.Items(0).Text.StartsWith("Pas de nouvelle photo"))
            Dim compteur = Trouver(Of NumericUpDown)(fenetre, Function(n) n.Name = "nudRotation")
            Dim texte = compteur.Controls.OfType(Of TextBox)().Single()
            Dim fleches = compteur.Controls.Cast(Of Control)().Single(Function(c) c IsNot texte)
            ' The digits are drawn, all of them where the arrows leave them seen.
            Dim vus = PixelsDuTexte(texte, New Rectangle(0, 0, Math.Min(fleches.Left, texte.Width), texte.Height))
            Assert.True(vus > 0, compteur.Text)
            Assert.Equal(PixelsDuTexte(texte), vus)
        End Using
    End Sub

End Class
