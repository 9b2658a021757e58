' Small nested helper classes of frmMatch each hold a few captured values and expose predicates,
' projections or event handlers that are handed to LINQ calls or stored as delegates. Together
' they filter dice candidates found in a board image, compare expected and detected checkers per
' point, format moves, and drive a round-outcome form. Most have a constructor that copies
' selected fields from another instance while leaving links to parent holders or to the form
' unset, so callers must assign those links (bto, bth, btl, bua, bwq, bxv and the like) before
' calling any method. Chains such as dw → dv → dt → du → frmMatch let an inner predicate reach
' thresholds and form methods stored on outer holders.
Imports System.Math
Imports System.Text.RegularExpressions
Imports OpenCvSharp
Imports FemtoTypes = Femto.BackgammonTypes

Partial Public Class frmMatch
    Inherits Form

    Friend NotInheritable Class dq

        Public bsv As dr

    End Class

    Friend NotInheritable Class dr

        ''' <summary>
        ''' Scale read by ds.btf: a candidate counts as near when its center lies within half this
        ''' value of ds.btd.
        ''' </summary>
        Public btc As Double

    End Class

    Partial Friend NotInheritable Class ds

        Public btd As OpenCvSharp.Point
        Public bte As dq

        ''' <summary>
        ''' Plain Euclidean distance test against btd. Example: btc = 40 and btd = (100,100); a
        ''' center at (115,110) is √325 ≈ 18.0 away, under 20, so True. A missing candidate or
        ''' analysis gives False before bte is touched.
        ''' </summary>
        Private Function btf(candidat As DiceCandidateEvaluation) As Boolean
            If candidat Is Nothing OrElse candidat.Analysis Is Nothing Then
                Return False
            Else
                Return Math.Sqrt((candidat.Analysis.Center.X - btd.X) ^ 2 + (candidat.Analysis.Center.Y - btd.Y) ^ 2) < 0.5 * bte.bsv.btc
            End If
        End Function

    End Class

    Partial Private NotInheritable Class dt

        Public btg As DiceCandidateEvaluation
        Public bth As du

        ''' <summary>
        ''' Copies only the reference candidate; bth stays Nothing until the caller sets it.
        ''' </summary>
        Public Sub New(other As dt)
            If other IsNot Nothing Then
                btg = other.btg
            End If
        End Sub

        ''' <summary>
        ''' Reference comparison: only the very instance held in btg is excluded, not a different
        ''' candidate with equal values.
        ''' </summary>
        Private Function bti(s As DiceCandidateEvaluation) As Boolean
            Return s IsNot btg
        End Function

    End Class

    Partial Private NotInheritable Class du

        ''' <summary>
        ''' Candidates already taken; dv.btp rejects any candidate found in this list.
        ''' </summary>
        Public btj As List(Of DiceCandidateEvaluation)
        ''' <summary>
        ''' Minimum center spacing: dw.bts treats any candidate closer than this as a clash.
        ''' </summary>
        Public btk As Double
        Public btl As frmMatch

        Public Sub New(other As du)
            If other IsNot Nothing Then
                btj = other.btj
                btk = other.btk
            End If
        End Sub

    End Class

    Partial Private NotInheritable Class dv

        ''' <summary>
        ''' Minimum MaxResponse a candidate needs to pass btp.
        ''' </summary>
        Public btm As Double
        ''' <summary>
        ''' Candidates checked for proximity in the final step of btp; an empty list lets every
        ''' otherwise valid candidate through.
        ''' </summary>
        Public btn As List(Of DiceCandidateEvaluation)
        ''' <summary>
        ''' Gives btp the reference candidate (btg) and, through bth, the taken list, spacing and
        ''' form.
        ''' </summary>
        Public bto As dt

        Public Sub New(other As dv)
            If other IsNot Nothing Then
                btm = other.btm
                btn = other.btn
            End If
        End Sub

        ''' <summary>
        ''' Rejection cascade: the first failing test returns False, so cheap null and membership
        ''' checks run before form lookups. True only when the candidate passes every test and lies
        ''' no closer than bto.bth.btk to any member of btn.
        ''' </summary>
        Private Function btp(e As DiceCandidateEvaluation) As Boolean
            Dim portee As dw = Nothing
            ' Passing Nothing yields an empty holder; the candidate and this dv are then attached
            ' so portee.bts can reach both the candidate's center and the spacing threshold.
            portee = New dw(portee)
            portee.btr = Me
            portee.btq = e
            If portee.btq Is Nothing OrElse portee.btq.Analysis Is Nothing OrElse bto.bth.btj.Contains(portee.btq) Then
                Return False
            ElseIf Not portee.btq.Analysis.IsValid OrElse Not portee.btq.Analysis.IsReliable Then
                Return False
            ElseIf portee.btq.Analysis.PipCount < 2 OrElse portee.btq.Analysis.PipCount > 6 Then
                Return False
            ElseIf Not portee.btq.Analysis.BrightPips Then
                Return False
            ElseIf portee.btq.Analysis.MaxResponse < btm Then
                Return False
            ElseIf portee.btq.Analysis.MinPeakRatio < 0.8 Then
                Return False
            ElseIf portee.btq.Candidate IsNot Nothing AndAlso bto.btg.Candidate IsNot Nothing AndAlso portee.btq.Candidate.Area < bto.btg.Candidate.Area Then
                Return False
            Else
                Dim circularite As Double = frmMatch.CirculariteMaxPointsRetenus(portee.btq.Analysis)
                ' A NaN circularity passes; only a measured value below 0.4 rejects.
                If Not Double.IsNaN(circularite) AndAlso circularite < 0.4 Then
                    Return False
                ElseIf bto.bth.btl.CandidatEnZoneInchangee(portee.btq) AndAlso Not bto.bth.btl.CandidatEnZoneInchangee(bto.btg) Then
                    Return False
                ElseIf bto.bth.btl.CandidatDeSurDame(portee.btq.Candidate) AndAlso Not bto.bth.btl.CandidatDeSurDame(bto.btg.Candidate) Then
                    Return False
                Else
                    ' Any btn member within btk of this candidate rejects it; Any on an empty list
                    ' is False, so the candidate is accepted.
                    Return Not btn.Any(New Func(Of DiceCandidateEvaluation, Boolean)(AddressOf portee.bts))
                End If
            End If
        End Function

    End Class

    Partial Private NotInheritable Class dw

        Public btq As DiceCandidateEvaluation
        Public btr As dv

        Public Sub New(other As dw)
            If other IsNot Nothing Then
                btq = other.btq
            End If
        End Sub

        ''' <summary>
        ''' Strict less-than on Euclidean distance. Example: btk = 30, dx = 18, dy = 24 gives
        ''' exactly 30, so False. Entries without analysis never clash.
        ''' </summary>
        Friend Function bts(autre As DiceCandidateEvaluation) As Boolean
            If autre.Analysis Is Nothing Then
                Return False
            Else
                Dim dx As Double = autre.Analysis.Center.X - btq.Analysis.Center.X
                Dim dy As Double = autre.Analysis.Center.Y - btq.Analysis.Center.Y
                Return Math.Sqrt(dx * dx + dy * dy) < btr.bto.bth.btk
            End If
        End Function

    End Class

    Friend NotInheritable Class dz

        Public btt As Integer

        Public Sub New(other As dz)
            If other IsNot Nothing Then
                btt = other.btt
            End If
        End Sub

        ''' <summary>
        ''' Matches values equal to btt; btv matches pairs whose first item equals btt and ignores
        ''' the second.
        ''' </summary>
        Friend Function btu(v As Integer) As Boolean
            Return v = btt
        End Function

        Friend Function btv(alt As (Integer, Integer)) As Boolean
            Return alt.Item1 = btt
        End Function

    End Class

    Partial Private NotInheritable Class eb

        ''' <summary>
        ''' Size passed to PlaceOccupeeAvantLeCoupPourRecuperation; a quarter of it is the search
        ''' radius for CaseOccupeeSousDe.
        ''' </summary>
        Public btw As Double
        Public btx As Double
        ''' <summary>
        ''' Distance under which ec.bui compares two candidates' faces.
        ''' </summary>
        Public bty As Double
        ''' <summary>
        ''' Base predicate negated by bue and buf.
        ''' </summary>
        Public btz As Func(Of DiceCandidateEvaluation, Boolean)
        Public bua As frmMatch

        Public Sub New(other As eb)
            If other IsNot Nothing Then
                btw = other.btw
                btx = other.btx
                bty = other.bty
                btz = other.btz
            End If
        End Sub

        ''' <summary>
        ''' Accepts a candidate only if every test passes: valid and reliable analysis, 2 to 6 pips,
        ''' not flagged RelueUnCommeDeux, free before the move, not over an occupied case, strong
        ''' enough response and bright pips.
        ''' </summary>
        Private Function bud(l As DiceCandidateEvaluation) As Boolean
            If l.Analysis Is Nothing OrElse Not l.Analysis.IsValid OrElse Not l.Analysis.IsReliable Then
                Return False
            ElseIf l.Analysis.PipCount < 2 OrElse l.Analysis.PipCount > 6 Then
                Return False
            ElseIf l.Analysis.RelueUnCommeDeux Then
                Return False
            ElseIf bua.PlaceOccupeeAvantLeCoupPourRecuperation(New Point2d(l.Candidate.Center.X, l.Candidate.Center.Y), btw).Item1 <> 0 Then
                Return False
            ElseIf btw > 0 AndAlso bua.CaseOccupeeSousDe(New Point2d(l.Candidate.Center.X, l.Candidate.Center.Y), 0.25 * btw).Item1 > 0 Then
                Return False
            ElseIf l.Analysis.MaxResponse < btx Then
                Return False
            ElseIf Not l.Analysis.BrightPips Then
                Return False
            Else
                Return True
            End If
        End Function

        Private Function bue(s As DiceCandidateEvaluation) As Boolean
            Return Not btz(s)
        End Function

        ''' <summary>
        ''' Narrower than bue: also drops candidates the form judges to show two faces.
        ''' </summary>
        Private Function buf(s As DiceCandidateEvaluation) As Boolean
            Return Not btz(s) AndAlso Not bua.EstDeDeuxFaces(s)
        End Function

    End Class

    Partial Private NotInheritable Class ec

        Public bug As DiceCandidateEvaluation
        Public buh As eb

        ''' <summary>
        ''' Copies only the reference candidate; buh must be set separately.
        ''' </summary>
        Public Sub New(other As ec)
            If other IsNot Nothing Then
                bug = other.bug
            End If
        End Sub

        ''' <summary>
        ''' True for candidates closer than buh.bty to bug whose faces the form does not judge
        ''' opposite faces of two dice. At or beyond that distance the face test is not called at
        ''' all.
        ''' </summary>
        Private Function bui(s As DiceCandidateEvaluation) As Boolean
            Dim dx As Double = s.Analysis.Center.X - bug.Analysis.Center.X
            Dim dy As Double = s.Analysis.Center.Y - bug.Analysis.Center.Y
            Dim ecart As Double
            If Math.Sqrt(dx * dx + dy * dy) >= buh.bty Then
                Return False
            Else
                Return Not buh.bua.FacesOpposeesDeuxDes(s.Analysis, bug.Analysis, ecart)
            End If
        End Function

    End Class

    Friend NotInheritable Class ed

        Public buj As Integer
        Public buk As frmMatch

        ''' <summary>
        ''' Keeps the text before the first space of the formatted move, or the whole text if it has
        ''' no space.
        ''' </summary>
        Private Function bul(c As CoupApplicatif) As String
            Return buk.FormaterCoupApplicatif(c, buj).Split(" "c)(0)
        End Function

    End Class

    Partial Private NotInheritable Class ee

        Public bum As EtatJeu
        Public bun As Integer
        Public buo As Func(Of Integer, Boolean)

        Public Sub New(other As ee)
            If other IsNot Nothing Then
                bum = other.bum
                bun = other.bun
                buo = other.buo
            End If
        End Sub

        ''' <summary>
        ''' True when CoupsPossibles yields no move for state bum, value bun and the given x.
        ''' </summary>
        Friend Function bup(x As Integer) As Boolean
            Return frmMatch.CoupsPossibles(bum, bun, x).Count = 0
        End Function

        Friend Function buq(x As Integer) As Boolean
            Return buo(x)
        End Function

    End Class

    Friend NotInheritable Class ef

        Public bur As Integer

        Public Sub New(other As ef)
            If other IsNot Nothing Then
                bur = other.bur
            End If
        End Sub

    End Class

    Friend NotInheritable Class eg

        Public bus As Integer
        Public but As ef

        ''' <summary>
        ''' Copies bus only; but must be assigned before buu runs.
        ''' </summary>
        Public Sub New(other As eg)
            If other IsNot Nothing Then
                bus = other.bus
            End If
        End Sub

        ''' <summary>
        ''' Matches the single pair (but.bur, bus); order matters, so the swapped pair does not
        ''' match.
        ''' </summary>
        Friend Function buu(paire As (Integer, Integer)) As Boolean
            Return paire.Item1 = but.bur AndAlso paire.Item2 = bus
        End Function

    End Class

    Friend NotInheritable Class eh

        Public buv As Integer()

        Public Sub New(other As eh)
            If other IsNot Nothing Then
                buv = other.buv
            End If
        End Sub

        ''' <summary>
        ''' True when the entry at p is 5 or more; p must be a valid index into buv.
        ''' </summary>
        Friend Function buw(p As Integer) As Boolean
            Return buv(p) >= 5
        End Function

    End Class

    Friend NotInheritable Class ei

        Public bux As Integer

        Public Sub New(other As ei)
            If other IsNot Nothing Then
                bux = other.bux
            End If
        End Sub

        Private Function buy(c As JeuCandidat) As Boolean
            Return c.Coups.Count = bux
        End Function

    End Class

    Friend NotInheritable Class ej

        Public buz As Integer

        Public Sub New(other As ej)
            If other IsNot Nothing Then
                buz = other.buz
            End If
        End Sub

        ''' <summary>
        ''' bva and bvb test the same thing: the first move's die equals buz. Each candidate needs
        ''' at least one move.
        ''' </summary>
        Private Function bva(c As JeuCandidat) As Boolean
            Return c.Coups(0).De = buz
        End Function

        Private Function bvb(c As JeuCandidat) As Boolean
            Return c.Coups(0).De = buz
        End Function

    End Class

    Partial Private NotInheritable Class ek

        Public bvc As CoupDifferePourRattrapage

        Public Sub New(other As ek)
            If other IsNot Nothing Then
                bvc = other.bvc
            End If
        End Sub

        ''' <summary>
        ''' Matches a dice pair when either die equals the deferred move's De1.
        ''' </summary>
        Friend Function bvd(j As (Integer, Integer)) As Boolean
            Return j.Item1 = bvc.De1 OrElse j.Item2 = bvc.De1
        End Function

    End Class

    Partial Private NotInheritable Class el

        Public bve As CoupDifferePourRattrapage
        Public bvf As frmMatch

        Public Sub New(other As el)
            If other IsNot Nothing Then
                bve = other.bve
            End If
        End Sub

        Private Function bvg(c As CoupApplicatif) As String
            Return bvf.FormaterCoupApplicatif(c, bve.Couleur)
        End Function

    End Class

    Friend NotInheritable Class em

        Public bvh As String

        ''' <summary>
        ''' Compares the node's state key with bvh using the = string operator.
        ''' </summary>
        Private Function bvi(nd As NoeudFaisceau) As Boolean
            Return nd.Etape.Etat.Cle() = bvh
        End Function

    End Class

    Partial Private NotInheritable Class en

        Public bvj As CoupDifferePourRattrapage

        Public Sub New(other As en)
            If other IsNot Nothing Then
                bvj = other.bvj
            End If
        End Sub

        Friend Function bvk(j As (Integer, Integer)) As Boolean
            Return j.Item1 = bvj.De1 OrElse j.Item2 = bvj.De1
        End Function

    End Class

    Partial Private NotInheritable Class eo

        Public bvl As CoupDifferePourRattrapage
        Public bvm As frmMatch

        Private Function bvn(c As CoupApplicatif) As String
            Return bvm.FormaterCoupApplicatif(c, bvl.Couleur)
        End Function

    End Class

    Friend NotInheritable Class ep

        Public bvo As String

        ''' <summary>
        ''' Ordinal, case-insensitive key comparison; bvr below applies the same rule to plain
        ''' strings.
        ''' </summary>
        Friend Function bvp(kv As KeyValuePair(Of String, Mat)) As Boolean
            Return String.Equals(kv.Key, bvo, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

    Friend NotInheritable Class eq

        Public bvq As String

        Public Sub New(other As eq)
            If other IsNot Nothing Then
                bvq = other.bvq
            End If
        End Sub

        Friend Function bvr(x As String) As Boolean
            Return String.Equals(x, bvq, StringComparison.OrdinalIgnoreCase)
        End Function

    End Class

    Friend NotInheritable Class er

        Public bvs As Integer()
        Public bvt As Integer()
        Public bvu As HashSet(Of Integer)

        ''' <summary>
        ''' Copies array and set references, so the copy shares the same arrays and set with the
        ''' original.
        ''' </summary>
        Public Sub New(other As er)
            If other IsNot Nothing Then
                bvs = other.bvs
                bvt = other.bvt
                bvu = other.bvu
            End If
        End Sub

        ''' <summary>
        ''' Points where bvs exceeds bvt and that are not excluded by bvu. Example: bvs(p) = 3,
        ''' bvt(p) = 1, p not in bvu gives True, while bvx gives False and bvy gives 1.
        ''' </summary>
        Friend Function bvv(p As Integer) As Boolean
            Return bvs(p) > bvt(p) AndAlso Not bvu.Contains(p)
        End Function

        Friend Function bvw(p As Integer) As Integer
            Return bvs(p)
        End Function

        Friend Function bvx(p As Integer) As Boolean
            Return bvt(p) > bvs(p)
        End Function

        ''' <summary>
        ''' 1 for any nonzero count, negatives included, else 0.
        ''' </summary>
        Friend Function bvy(p As Integer) As Integer
            Return If(bvs(p) <> 0, 1, 0)
        End Function

        Friend Function bvz(p As Integer) As Integer
            Return bvt(p)
        End Function

    End Class

    Friend NotInheritable Class es

        Public bwa As Integer
        Public bwb As Integer(,)
        Public bwc As Integer
        Public bwd As Integer()
        Public bwe As frmMatch

        Public Sub New(other As es)
            If other IsNot Nothing Then
                bwa = other.bwa
                bwb = other.bwb
                bwc = other.bwc
                bwd = other.bwd
            End If
        End Sub

        ''' <summary>
        ''' Formats the count in row bwc at point p, using the display number for player bwa. A "+"
        ''' is added only for positive counts: 2 gives "+2", −1 gives "-1" from the number itself,
        ''' and 0 gives "0".
        ''' </summary>
        Friend Function bwf(p As Integer) As String
            Return String.Format("point {0} {1}{2}", bwe.NumeroPourAffichageJoueur(p, bwa), If(bwb(bwc, p) > 0, "+", ""), bwb(bwc, p))
        End Function

        ''' <summary>
        ''' True only when the count in row bwc and bwd(p) are both positive.
        ''' </summary>
        Friend Function bwg(p As Integer) As Boolean
            Return bwb(bwc, p) > 0 AndAlso bwd(p) > 0
        End Function

    End Class

    Friend NotInheritable Class et

        Public bwh As String
        Public bwi As String

        ''' <summary>
        ''' Reads the die from group "d" and the stable die from bwh up to where group "esp" starts,
        ''' then writes the higher die first. Example: read 3, stable 5 gives "53: ????" followed by
        ''' the reduced spacing. Group "d" must hold an integer or CInt throws.
        ''' </summary>
        Friend Function bwj(m As Match) As String
            Dim lu As Integer = CInt(m.Groups("d").Value)
            Dim stable As Integer = frmMatch.DeStable(bwh.Substring(0, m.Groups("esp").Index), 1)
            Return String.Format("{0}{1}: ????", Math.Max(lu, stable), Math.Min(lu, stable)) & frmMatch.EspacesReduits(m.Groups("esp").Value, 1)
        End Function

        ''' <summary>
        ''' Both dice come from the text of bwi before group "esp"; the output is ordered high then
        ''' low, like bwj, but with reduced spacing argument 4.
        ''' </summary>
        Friend Function bwk(m As Match) As String
            Dim debut As String = bwi.Substring(0, m.Groups("esp").Index)
            Dim de1 As Integer = frmMatch.DeStable(debut, 1)
            Dim de2 As Integer = frmMatch.DeStable(debut, 2)
            Return String.Format("{0}{1}: ????", Math.Max(de1, de2), Math.Min(de1, de2)) & frmMatch.EspacesReduits(m.Groups("esp").Value, 4)
        End Function

    End Class

    Friend NotInheritable Class eu

        Public bwl As Integer
        Public bwm As Integer(,)
        Public bwn As frmMatch

        Public Sub New(other As eu)
            If other IsNot Nothing Then
                bwl = other.bwl
                bwm = other.bwm
            End If
        End Sub

    End Class

    Friend NotInheritable Class ew

        Public bwo As Integer
        Public bwp As Integer()
        Public bwq As eu

        ''' <summary>
        ''' Copies row and array only; bwq must be set so bwr and bws can reach the matrix, player
        ''' and form.
        ''' </summary>
        Public Sub New(other As ew)
            If other IsNot Nothing Then
                bwo = other.bwo
                bwp = other.bwp
            End If
        End Sub

        ''' <summary>
        ''' Same output as es.bwf, but the matrix, player and form come from the shared eu holder.
        ''' </summary>
        Friend Function bwr(p As Integer) As String
            Return String.Format("point {0} {1}{2}", bwq.bwn.NumeroPourAffichageJoueur(p, bwq.bwl), If(bwq.bwm(bwo, p) > 0, "+", ""), bwq.bwm(bwo, p))
        End Function

        Friend Function bws(p As Integer) As Boolean
            Return bwq.bwm(bwo, p) > 0 AndAlso bwp(p) > 0
        End Function

    End Class

    Partial Private NotInheritable Class ex

        ''' <summary>
        ''' Expected position whose per-point checker counts are compared with detection results in
        ''' bwu.
        ''' </summary>
        Public bwt As DepartXgid
        Public bwu As List(Of CheckerDetector.ZoneDetectionResult)
        Public bwv As frmMatch

        Public Sub New(other As ex)
            If other IsNot Nothing Then
                bwt = other.bwt
                bwu = other.bwu
            End If
        End Sub

        ''' <summary>
        ''' Returns a delegate mapping a zone number to the expected (first, second) checker counts,
        ''' each capped at 5. With orientationNormale True, zone z reads point 25 − z.
        ''' </summary>
        Friend Function bww(orientationNormale As Boolean) As Func(Of Integer, (Integer, Integer))
            Dim portee As ey = Nothing
            portee = New ey(portee)
            portee.bwz = Me
            portee.bwy = orientationNormale
            Return New Func(Of Integer, (Integer, Integer))(AddressOf portee.bxa)
        End Function

        ''' <summary>
        ''' Compares, for zones 1 to 24, the expected capped counts with the slots detected in state
        ''' 1 and state 2. Each mismatch adds one line; a zone with no detection result counts as
        ''' zero seen. Example: normale, zone 1 reads point 24; 7 expected first-colour checkers cap
        ''' to 5, so seeing 4 reports a gap.
        ''' </summary>
        Friend Function bwx(normale As Boolean) As List(Of String)
            Dim ecarts As New List(Of String)
            Dim zone As ez = Nothing
            zone = New ez(zone)
            zone.bxb = 1
            ' The body runs before the test, so exactly 24 zones are visited, from 1 to 24.
            Do
                Dim numero As Integer = If(normale, 25 - zone.bxb, zone.bxb)
                Dim dames As (Integer, Integer) = bwv.DamesXgid(bwt.Position, numero)
                Dim clairesAttendues As Integer = Math.Min(dames.Item1, 5)
                Dim fonceesAttendues As Integer = Math.Min(dames.Item2, 5)
                Dim clairesVues As Integer = 0
                Dim fonceesVues As Integer = 0
                ' The holder's current bxb drives bxc, so each pass picks the first result whose
                ' NumeroZone equals this zone.
                Dim resultatZone As CheckerDetector.ZoneDetectionResult = bwu.FirstOrDefault(New Func(Of CheckerDetector.ZoneDetectionResult, Boolean)(AddressOf zone.bxc))
                If resultatZone IsNot Nothing Then
                    clairesVues = resultatZone.Slots.Where(Function(s) s.Etat = 1).Count()
                    fonceesVues = resultatZone.Slots.Where(Function(s) s.Etat = 2).Count()
                End If
                If clairesVues <> clairesAttendues OrElse fonceesVues <> fonceesAttendues Then
                    ecarts.Add(String.Format("point {0} de Blanc : attendu {1} claire(s) / {2} foncée(s), ", numero, clairesAttendues, fonceesAttendues) & String.Format("vu {0} / {1}", clairesVues, fonceesVues))
                End If
                zone.bxb += 1
            Loop While zone.bxb <= 24
            Return ecarts
        End Function

    End Class

    Private NotInheritable Class ey

        Public bwy As Boolean
        Public bwz As ex

        Public Sub New(other As ey)
            If other IsNot Nothing Then
                bwy = other.bwy
            End If
        End Sub

        ''' <summary>
        ''' Same mapping and cap as the loop in ex.bwx, so a zone exposed through bww agrees with
        ''' the gap report.
        ''' </summary>
        Friend Function bxa(numeroZone As Integer) As (Integer, Integer)
            Dim dames As (Integer, Integer) = bwz.bwv.DamesXgid(bwz.bwt.Position, If(bwy, 25 - numeroZone, numeroZone))
            Return (Math.Min(dames.Item1, 5), Math.Min(dames.Item2, 5))
        End Function

    End Class

    Friend NotInheritable Class ez

        Public bxb As Integer

        Public Sub New(other As ez)
            If other IsNot Nothing Then
                bxb = other.bxb
            End If
        End Sub

        Friend Function bxc(z As CheckerDetector.ZoneDetectionResult) As Boolean
            Return z.NumeroZone = bxb
        End Function

    End Class

    Friend NotInheritable Class fa

        Public bxd As List(Of Integer)
        Public bxe As Func(Of Integer, Integer, Integer)
        Public bxf As List(Of Integer)

        ''' <summary>
        ''' Returns 3 when the read value exceeds the true one and is not in bxd (a missing bxd
        ''' counts as empty), else 1. Example: bxd = {4}, read 4 and true 2 gives 1.
        ''' </summary>
        Friend Function bxg(lu As Integer, vrai As Integer) As Integer
            If lu > vrai AndAlso (bxd Is Nothing OrElse Not bxd.Contains(lu)) Then
                Return 3
            End If
            Return 1
        End Function

        ''' <summary>
        ''' Applies bxe with the first element of bxf as its first argument; bxf must not be empty.
        ''' </summary>
        Friend Function bxh(v As Integer) As Integer
            Return bxe(bxf(0), v)
        End Function

        ''' <summary>
        ''' Any non-exempt read value of 2 or more gives 3 whatever the true value; otherwise bxe
        ''' decides.
        ''' </summary>
        Friend Function bxi(lu As Integer, vrai As Integer) As Integer
            If lu >= 2 AndAlso (bxd Is Nothing OrElse Not bxd.Contains(lu)) Then
                Return 3
            End If
            Return bxe(lu, vrai)
        End Function

    End Class

    Friend NotInheritable Class fb

        Public bxj As RadioButton
        Public bxk As RadioButton
        Public bxl As RadioButton
        Public bxm As RadioButton
        Public bxn As NumericUpDown
        Public bxo As RadioButton
        Public bxp As Func(Of FemtoTypes.PlayerColor)
        Public bxq As Func(Of Integer)
        Public bxr As Label
        Public bxs As Label
        Public bxt As Action(Of Integer)
        Public bxu As Action
        Public bxv As fc
        Public bxw As EventHandler

        ''' <summary>
        ''' Copies controls and delegates but not bxv or bxw; bxv must be set before bxy, bya or byb
        ''' run.
        ''' </summary>
        Public Sub New(other As fb)
            If other IsNot Nothing Then
                bxj = other.bxj
                bxk = other.bxk
                bxl = other.bxl
                bxm = other.bxm
                bxn = other.bxn
                bxo = other.bxo
                bxp = other.bxp
                bxq = other.bxq
                bxr = other.bxr
                bxs = other.bxs
                bxt = other.bxt
                bxu = other.bxu
            End If
        End Sub

        Friend Function bxx() As FemtoTypes.PlayerColor
            Return If(bxj.Checked, FemtoTypes.PlayerColor.Black, FemtoTypes.PlayerColor.White)
        End Function

        ''' <summary>
        ''' Points for the round. Example: bye = 2, byf = 3: bxk gives 4, bxl gives 6, bxm gives the
        ''' spinner value, and no checked option gives 2.
        ''' </summary>
        Friend Function bxy() As Integer
            If bxk.Checked Then
                Return 2 * bxv.bye
            ElseIf bxl.Checked Then
                Return bxv.byf * bxv.bye
            ElseIf bxm.Checked Then
                Return CInt(bxn.Value)
            Else
                Return bxv.bye
            End If
        End Function

        ''' <summary>
        ''' Inverse of bxy's option choice: 2 selects bxk, 3 or more selects bxl, and anything
        ''' lower, 0 and negatives included, selects bxo.
        ''' </summary>
        Friend Sub bxz(mult As Integer)
            If mult = 2 Then
                bxk.Checked = True
            ElseIf mult >= 3 Then
                bxl.Checked = True
            Else
                bxo.Checked = True
            End If
        End Sub

        ''' <summary>
        ''' Refreshes the outcome text from the current winner and points: the spinner is enabled
        ''' only in custom mode, and the winner's score gains the points.
        ''' </summary>
        Friend Sub bya()
            bxn.Enabled = bxm.Checked
            Dim vainqueur As FemtoTypes.PlayerColor = bxp.Invoke()
            Dim points As Integer = bxq.Invoke()
            ' The first score gains points only when the winner's numeric value is 0, the second
            ' only when it is Black; if neither holds, neither score changes.
            Dim scoreClair As Integer = bxv.byg + If(CInt(vainqueur) = 0, points, 0)
            Dim scoreFonce As Integer = bxv.byh + If(vainqueur = FemtoTypes.PlayerColor.Black, points, 0)
            Dim texte As String = Traduction.Tr("issueManche.scoreApres", "Score après la manche : {0} {1} – {2} {3}", New Object() {bxv.byi, scoreClair, scoreFonce, bxv.byj})
            ' With byk at 0 or below the end-of-match line is never added. Example: byk = 5, byg =
            ' 3, light winner with 2 points gives 5, so the line appears.
            If bxv.byk > 0 Then
                If scoreClair >= bxv.byk OrElse scoreFonce >= bxv.byk Then
                    texte = texte & vbCrLf & Traduction.Tr("issueManche.finMatch", "Fin du match : {0} le remporte.", New Object() {bxv.byn.NomJoueurCouleur(vainqueur)})
                End If
            End If
            bxr.Text = texte
            ' The warning appears only when byl names a colour and the chosen winner differs from
            ' it; otherwise the label is cleared.
            If bxv.byl <> FemtoTypes.PlayerColor.Aucun AndAlso vainqueur <> bxv.byl Then
                bxs.Text = Traduction.Tr("issueManche.avertSortie", "Le dernier coup inscrit sort toutes les dames de {0}. S'il est faux, corrigez-le plutôt (clic droit sur ce coup > « Corriger ce coup… ») : la manche reprendra ou vous désignerez le vainqueur, et le .mat restera lisible par XG.", New Object() {bxv.byn.NomJoueurCouleur(bxv.byl)})
            Else
                bxs.Text = ""
            End If
        End Sub

        ''' <summary>
        ''' Ignores senders that are not a checked radio button, so the button being unchecked does
        ''' nothing. Unless custom mode is on, bxt first receives the value derived from snapshot
        ''' bym for the current winner, then the display is refreshed.
        ''' </summary>
        Friend Sub byb(s As Object, e As EventArgs)
            Dim bouton As RadioButton = TryCast(s, RadioButton)
            If bouton IsNot Nothing AndAlso bouton.Checked Then
                If Not bxm.Checked Then
                    bxt.Invoke(frmMatch.ValeurSelonPosition(bxv.bym, bxp.Invoke()))
                End If
                bxu.Invoke()
            End If
        End Sub

        Friend Sub byc(s As Object, e As EventArgs)
            bxu.Invoke()
        End Sub

        Friend Sub byd(s As Object, e As EventArgs)
            bxu.Invoke()
        End Sub

    End Class

    Friend NotInheritable Class fc

        ''' <summary>
        ''' Base points for the round, doubled by bxk or multiplied by byf in fb.bxy.
        ''' </summary>
        Public bye As Integer
        Public byf As Integer
        ''' <summary>
        ''' Scores before the round; byi and byj are printed on either side of them in the outcome
        ''' text.
        ''' </summary>
        Public byg As Integer
        Public byh As Integer
        Public byi As String
        Public byj As String
        ''' <summary>
        ''' Score that ends the match; a value of 0 or below disables the end-of-match line.
        ''' </summary>
        Public byk As Integer
        ''' <summary>
        ''' Colour named in the bear-off warning; Aucun suppresses that warning.
        ''' </summary>
        Public byl As FemtoTypes.PlayerColor
        Public bym As FemtoTypes.BoardSnapshot
        Public byn As frmMatch

        ''' <summary>
        ''' Copies every field except byn, so the form reference must be assigned again.
        ''' </summary>
        Public Sub New(other As fc)
            If other IsNot Nothing Then
                bye = other.bye
                byf = other.byf
                byg = other.byg
                byh = other.byh
                byi = other.byi
                byj = other.byj
                byk = other.byk
                byl = other.byl
                bym = other.bym
            End If
        End Sub

    End Class

    Friend NotInheritable Class fd

        Public byo As Integer

        Public Sub New(other As fd)
            If other IsNot Nothing Then
                byo = other.byo
            End If
        End Sub

        Friend Function byp(z As CheckerDetector.ZoneDetectionResult) As Boolean
            Return z.NumeroZone = byo
        End Function

    End Class

    Friend NotInheritable Class fe

        Public byq As Integer
        Public byr As Func(Of CheckerDetector.SlotDetectionResult, Boolean)

        Public Sub New(other As fe)
            If other IsNot Nothing Then
                byq = other.byq
            End If
        End Sub

        ''' <summary>
        ''' Matches slots whose Etat equals byq, e.g. 1 or 2 as counted in ex.bwx.
        ''' </summary>
        Friend Function bys(sl As CheckerDetector.SlotDetectionResult) As Boolean
            Return sl.Etat = byq
        End Function

    End Class

    Partial Private NotInheritable Class ff

        Public byt As Func(Of Integer, ResultatEtatApplicatif)
        Public byu As frmMatch

        Public Sub New(other As ff)
            If other IsNot Nothing Then
                byt = other.byt
            End If
        End Sub

        ''' <summary>
        ''' Builds one status line for a colour: 1 is labelled "claires" and any other value
        ''' "foncées", followed by the player name, status, visible gap count and the moves joined
        ''' by " ; ", or "aucun coup" when there are none.
        ''' </summary>
        Friend Function byv(couleur As Integer) As String
            Dim portee As fg = Nothing
            ' A fresh holder keeps the colour for this call only, so the move formatter byy uses
            ' the same colour as the heading.
            portee = New fg(portee)
            portee.byx = Me
            portee.byw = couleur
            Dim resultat As ResultatEtatApplicatif = byt(portee.byw)
            Dim coups As String = If(resultat.Coups Is Nothing OrElse resultat.Coups.Count = 0, "aucun coup", String.Join(" ; ", resultat.Coups.Select(New Func(Of CoupApplicatif, String)(AddressOf portee.byy))))
            Return String.Format("{0} ({1}) : ", If(portee.byw = 1, "claires", "foncées"), byu.NomJoueurCouleur(byu.JoueurDepuisCouleurInterne(portee.byw))) & String.Format("{0}, {1} écart(s) — {2}", resultat.Statut, resultat.EcartVisible, coups)
        End Function

    End Class

    Private NotInheritable Class fg

        Public byw As Integer
        Public byx As ff

        Public Sub New(other As fg)
            If other IsNot Nothing Then
                byw = other.byw
            End If
        End Sub

        Friend Function byy(c As CoupApplicatif) As String
            Return byx.byu.FormaterCoupApplicatif(c, byw)
        End Function

    End Class

    Friend NotInheritable Class fh

        Public byz As Integer
        Public bza As frmMatch

        ''' <summary>
        ''' Formats with 3 − byz, which swaps colours 1 and 2: byz = 1 formats for colour 2.
        ''' </summary>
        Private Function bzb(c As CoupApplicatif) As String
            Return bza.FormaterCoupApplicatif(c, 3 - byz)
        End Function

    End Class

    Partial Friend NotInheritable Class fi

        Public bzc As String
        Public bzd As Integer
        Public bze As frmMatch

    End Class

End Class
