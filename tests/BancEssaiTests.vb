Imports System.Text
Imports Femto

' The test bench (Banc d'essai): a match archive replayed through the reading, with its report.
Public Class BancEssaiTests

    ' A small archive as a match writes it: straightened photos, Photos.txt and the .xgid.
    Private Shared Sub EcrireArchive(dossier As String, profil As WarpCalibration)
        ' White's move, then Black's reply, in game 1. Each Apres is the position its photo is
        ' drawn from. White's Apres is also the board field of Black's Avant. De1 and De2 repeat
        ' the dice at the head of the notation: 31, then 42.
        Dim coups = {(Numero:=1, Blanc:=True, Notation:="31: 8/5 6/5", Avant:="-b----E-C---eE---c-e----B-:0:0:1:31:0:0:0:0:10", Apres:="-b---BD-B---eE---c-e----B-", De1:=3, De2:=1),
                     (Numero:=1, Blanc:=False, Notation:="42: 8/4 6/4", Avant:="-b---BD-B---eE---c-e----B-:0:0:-1:42:0:0:0:0:10", Apres:="-b---BD-B---eE---b-d-b--B-", De1:=4, De2:=2)}
        Dim photos As New List(Of String), xgid As New List(Of String)
        For i As Integer = 0 To coups.Length - 1
            Dim c = coups(i)
            ' For i=0 this gives warp_20260105_100001_000.png. The same i+1 seconds appear as
            ' 10:00:01.000 in Photos.txt, and the report lines the test counts begin with 10:00:0.
            Dim nom = $"warp_20260105_1000{i + 1:00}_000.png"
            ' Each photo is drawn and then straightened with the test's profile, so the archive
            ' holds warped images.
            Using photo = PhotosPlateau.DessinerPhoto(c.Apres, c.De1, c.De2, videau:=1), warp = New WarpEngine().CorrectPerspective(photo, profil)
                warp.Save(Path.Combine(dossier, nom), Imaging.ImageFormat.Png)
            End Using
            photos.Add($"2026-01-05 10:00:{i + 1:00}.000 ; {nom} ; statut=Conforme ; coup {i + 1} (inscrit) ; moteur={c.Notation}")
            xgid.Add($"{c.Numero}) {If(c.Blanc, "Blanc", "Noir")} — manche 1 — {c.Notation}")
            xgid.Add("    avant le coup : XGID=" & c.Avant)
            ' The after-move XGID gives the turn to the other side: -1 after White's move, 1 after
            ' Black's.
            xgid.Add("    après le coup : XGID=" & c.Apres & ":0:0:" & If(c.Blanc, "-1", "1") & ":0:0:0:0:0:10")
        Next
        ' Photos.txt is written without a byte-order mark, while Encoding.UTF8 below writes one
        ' into Match.xgid.
        File.WriteAllLines(Path.Combine(dossier, "Photos.txt"), photos, New UTF8Encoding(False))
        File.WriteAllLines(Path.Combine(dossier, "Match.xgid"), xgid, Encoding.UTF8)
    End Sub

    <Fact>
    Public Sub LeBancRejoueUnMatchArchiveEtEcritSonRapport()
        Dim dossier = Path.Combine(Path.GetTempPath(), "femto-banc")
        Directory.CreateDirectory(dossier)
        Dim profil = PhotosPlateau.ProfilPourPhoto()
        ' The profile is saved at the current-profile path before the form is built, so the
        ' calibration on disk is the one that straightened the archive photos.
        profil.SaveModel(CalibrationProfileStore.GetCurrentProfilePath())
        EcrireArchive(dossier, profil)
        Try
            Using f As New frmMatch()
                Appeler(f, "InitializeBoard")
                ' The bench's task yields the path of the report file read just below.
                Dim rapport = Attendre(CType(Appeler(f, "ExecuterBancEssaiAsync", dossier, False, False), Task(Of String)))
                Dim lignes = File.ReadAllLines(rapport)
                ' With two photos, two moves and no .mat in the folder, the header names the .xgid
                ' notation as the reference.
                Assert.Contains("2 photo(s) dans Photos.txt, 2 coup(s) dans le .xgid ; pas de .mat (référence : notation du .xgid).", lignes)
                ' Each photo is read as the move the match recorded.
                Assert.Equal(2, lignes.Count(Function(l) l.StartsWith("10:00:0") AndAlso l.EndsWith("| OK")))
                Assert.Contains("  OK : 2", lignes)
            End Using
        Finally
            ' The cleanup is in Finally, so a failed assertion still deletes the temporary archive
            ' folder.
            Directory.Delete(dossier, True)
        End Try
    End Sub

End Class
