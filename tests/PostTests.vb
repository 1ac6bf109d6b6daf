''' <summary>
''' 後処理（Diff3DPost）：解析結果の端数処理と主要値表示。ダイアログはタイマーで既定のボタンを押して閉じる
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class PostTests

    <SetUp>
    Public Sub Init()
        KindBatch = 1
    End Sub

    ''' <summary>開いているうち最も上のモーダル画面の既定ボタンを押す。保存ダイアログのファイル名は target にする</summary>
    Private Shared Function Answer(ByVal target As String) As Windows.Forms.Timer
        ' The timer keeps ticking every 100 ms while a dialog is modal, so it answers each dialog
        ' in turn until Post stops it.
        Dim t As New Windows.Forms.Timer With {.Interval = 100}
        AddHandler t.Tick, Sub()
                               Dim top As Form = Nothing
                               For Each f As Form In Application.OpenForms
                                   ' The last modal form with an accept button, in OpenForms
                                   ' order, is taken as the topmost.
                                   If f.Modal AndAlso f.AcceptButton IsNot Nothing Then top = f
                               Next
                               If top Is Nothing Then Exit Sub
                               For Each c As Control In top.Controls
                                   ' Only a combo box that shows the result file's own name is
                                   ' given the target name.
                                   If TypeOf c Is ComboBox AndAlso c.Text = Path.GetFileName(Fy) Then c.Text = target
                               Next
                               Dim b As IButtonControl = top.AcceptButton
                               ' The click is queued with BeginInvoke, so it runs after this Tick
                               ' handler returns rather than inside it.
                               top.BeginInvoke(New MethodInvoker(AddressOf b.PerformClick))
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>画面の「設定」ボタンを押す（kind 3：端数処理、4：主要値表示）。端数処理の写しは target</summary>
    Private Shared Sub Post(ByVal kind As Integer, ByVal fmx As String, ByVal fyx As String, Optional ByVal target As String = "")
        KindPost = kind
        Dim f As New Diff3DPost
        f.Show()
        f.TextBox1.Text = fmx
        f.TextBox2.Text = fyx
        ' Fy is set here because Answer compares the save dialog's file name with the file name of
        ' Fy.
        Fy = fyx
        ' The timer starts before the click because the handler does not return while its modal
        ' dialogs are open.
        Dim t As Windows.Forms.Timer = Answer(target)
        Try
            CallPrivate(f, "Button1_Click")
        Finally
            ' Stopping the timer in Finally keeps a failing handler from leaving the timer
            ' clicking dialogs in later tests.
            t.Stop()
        End Try
    End Sub

    ''' <summary>
    ''' 写しは元と同じ行数で、数値のない行はそのまま、数値の欄は expect の同じ欄の値、文字の欄は同じ文字
    ''' </summary>
    Private Shared Sub AssertCopy(ByVal orig() As String, ByVal copy() As String, ByVal expect() As String)
        Assert.That(copy.Length, Iz.EqualTo(orig.Length), "行数")
        For i As Integer = 0 To orig.Length - 1
            Dim a() As String = orig(i).Split(","c), b() As String = copy(i).Split(","c), e() As String = expect(i).Split(","c)
            ' A line with no numeric field, such as a heading, must be copied unchanged.
            If Not Array.Exists(a, Function(x) IsNumeric(x)) Then
                Assert.That(copy(i), Iz.EqualTo(orig(i)), "行" & (i + 1))
                Continue For
            End If
            Assert.That(b.Length, Iz.EqualTo(a.Length), "行" & (i + 1) & ": " & orig(i))
            For j As Integer = 0 To a.Length - 1
                If IsNumeric(a(j)) Then
                    ' Numbers are compared as Single values, so the same value written
                    ' differently, such as .5 and 0.5, still matches.
                    Assert.That(CSng(Val(b(j))), Iz.EqualTo(CSng(Val(e(j)))), "行" & (i + 1) & " 欄" & j & ": " & orig(i))
                Else
                    Assert.That(b(j).Trim(), Iz.EqualTo(a(j).Trim()), "行" & (i + 1))
                End If
            Next
        Next
    End Sub

    ''' <summary>10 進の値 v を小数点以下 n 桁（n &lt; 0 は 10^-n の倍数）に四捨五入した値の文字列</summary>
    Private Shared Function RoundText(ByVal v As Decimal, ByVal n As Integer) As String
        ' Rounding is done on Decimal with AwayFromZero, so a written half rounds up exactly. For
        ' example, .2345675 to 6 places gives .234568.
        If n >= 0 Then Return Str(CSng(Math.Round(v, n, MidpointRounding.AwayFromZero)))
        Dim p As Decimal = CDec(10 ^ -n)
        ' For n below 0, the value is rounded in units of 10^-n. With n = -1, 359551 becomes
        ' 35955.1, then 35955, then 359550.
        Return Str(CSng(Math.Round(v / p, MidpointRounding.AwayFromZero) * p))
    End Function

    ''' <summary>各行の数値の欄を小数点以下 n 桁に丸めた行</summary>
    Private Shared Function RoundAll(ByVal lines() As String, ByVal n As Integer) As String()
        ' Every comma field that IsNumeric accepts is replaced by its rounded text, and other
        ' fields stay as they are.
        Return Array.ConvertAll(lines, Function(s) String.Join(",", Array.ConvertAll(s.Split(","c), Function(x) If(IsNumeric(x), RoundText(CDec(Val(x)), n), x))))
    End Function

    ''' <summary>拡散の結果の写しは、どの数値も濃度の最大値の百万分の一の桁まで（最大値 1 は小数点以下 6 桁、.9999999 は 7 桁）</summary>
    Private Shared Sub AssertRoundedCopy(ByVal orig() As String, ByVal target As String)
        ' The maximum concentration is taken from the value field of the next-to-last line of the
        ' result file.
        Dim cmax As Double = Val(orig(orig.Length - 2).Split(","c)(1))
        ' The number of digits is 6 - floor(log10(cmax)), so a cmax of .05 gives 6 + 2 = 8. A cmax
        ' of 0 makes Log10 return -Infinity, which CInt cannot convert.
        AssertCopy(orig, File.ReadAllLines(target), RoundAll(orig, 6 - CInt(Math.Floor(Math.Log10(cmax)))))
    End Sub

    <Test>
    Public Sub RoundingCopiesSteadyAndUnsteadyResults()
        For Each name As String In {"box_steady.dat", "box_unsteady.dat"}
            LoadExample(name)
            Dim cal As New Diff3DCal3
            cal.Show()
            Dim orig() As String = File.ReadAllLines(Fy)
            Dim target As String = Path.Combine(DirOpen, "rounded.rep")
            Post(3, Fm, Fy, target)
            AssertRoundedCopy(orig, target)
            Assert.That(File.ReadAllLines(Fy), Iz.EqualTo(orig), "元の結果ファイルはそのまま")
            Assert.That(File.Exists(Path.Combine(DirOpen, "ResFileBuf.dat")), Iz.False)
        Next
        '次に開く画面には前回のファイル名が入る
        Dim fm0 As String = Fm, fy0 As String = Fy
        ' Fm and Fy are emptied so that the names the new screen shows cannot come from these two
        ' fields.
        Fm = "" : Fy = ""
        KindPost = 4
        Dim f As New Diff3DPost
        f.Show()
        Assert.That(f.TextBox1.Text, Iz.EqualTo(fm0))
        Assert.That(f.TextBox2.Text, Iz.EqualTo(fy0))
        f.Close()
    End Sub

    <Test>
    Public Sub KeyValuesShowLowestAndHighestConcentration()
        LoadExample("box_steady.dat")
        Dim cal As New Diff3DCal4
        cal.Show()
        Dim lines() As String = File.ReadAllLines(Fy)
        Post(4, Fm, Fy)
        Dim k As Integer = Array.IndexOf(lines, "＜最低・最高濃度データ＞")
        ' CalcRes is expected to hold the title and the four lines of the minimum and maximum
        ' block, each ended by Cr.
        Dim expect As String = String.Join(Cr, {Title, lines(k), lines(k + 1), lines(k + 2), lines(k + 3)}) & Cr
        Assert.That(CalcRes, Iz.EqualTo(expect))
        ' In the steady example, the maximum concentration 1 is at node 9.
        StringAssert.StartsWith("濃度Max,       1,                  9", lines(k + 3))
        ' The same text goes to the clipboard, which needs the STA apartment set on the fixture.
        Assert.That(Clipboard.GetText(), Iz.EqualTo(expect))
    End Sub

    <Test>
    Public Sub CycleCountNotDividedByIntervalRoundsEveryOutput()
        '計算サイクル 3、出力間隔 2、ステップ 2：時間 0 と、サイクル 2 と 3 の各ステップの出力
        LoadExample("box_unsteady.dat")
        Dim d() As String = File.ReadAllLines(Fm)
        d(6) = "計算サイクル数,3,出力サイクル間隔,2"
        d(7) = "境界条件のステップ数,2,ステップの時間,2,3"
        For i As Integer = 112 To 115
            ' Each of d(112) to d(115) gets its last field repeated, so "a,1" becomes "a,1,1" and
            ' the line carries one more value to match the two steps.
            d(i) = d(i) & d(i).Substring(d(i).LastIndexOf(","c))
        Next
        Dim fc As String = Path.Combine(DirOpen, "cycles.dat")
        File.WriteAllLines(fc, d)
        DfileInputU(fc)
        Fm = fc : Fy = Path.ChangeExtension(fc, ".rep")
        Dim cal As New Diff3DCal4
        cal.Show()
        ' The output at time 0 plus both steps of cycles 2 and 3 gives 5 tables, numbered 0 to 4.
        Assert.That(ConcTable(Fy, 4), Iz.Not.Null)
        Assert.That(ConcTable(Fy, 5), Iz.Null)
        Dim orig() As String = File.ReadAllLines(Fy)
        Dim target As String = Path.Combine(DirOpen, "rounded.rep")
        '画面には一つのステップの元のデータを指定する：後処理は結果ファイルの時間設定に従う
        Post(3, Path.Combine(DirOpen, "box_unsteady.dat"), Fy, target)
        Assert.That(Nstep, Iz.EqualTo(2))
        AssertRoundedCopy(orig, target)
    End Sub

    ''' <summary>
    ''' 移流ありの結果ファイル（別の流れ解析プログラムが書くもの）。並びは Diff3DPost の ResDataTreat、ResFileMakeFU/FTU、
    ''' ResDataKeyDisp、Diff3DPos1.CfileInputU、Diff3DDat2F.CfileSpecU/CfileInputU が読むとおり：見出し、出力時間ごとに
    ''' 「＊＊ 速度・圧力等の出力 ＊＊」と節点ごとの U、V、W、P、濃度、（定常と非定常の時間 1 以降は）節点の量 A、B、C、
    ''' （非定常では時間ごと、定常では最大値の後に）要素面の流出入量と流入側・流出側の合計、最大値、最低・最高濃度。
    ''' rounded のときは数値を各グループの桁に丸めて書く（端数処理の写しの期待値）
    ''' </summary>
    Private Shared Function AdvRep(ByVal mstat As Integer, ByVal rounded As Boolean) As String()
        Dim r As New List(Of String)
        Dim nt, k, j As Integer
        Dim s As String
        'グループの最大値から桁（99 は丸めない）：流速 2.5 → 6、圧力 0、A 3.2E+07 → 10 の倍数、B .0011 → 9（非ニュートン流のみ）、C 45.6 → 5、濃度 .3333333 → 7
        Dim nU As Integer = 6, nB As Integer = If(mstat = 0, 99, 9)
        ' Rounding starts from the Str text of the Single, so it acts on the digits the file
        ' shows.
        Dim V As Func(Of Single, Integer, String) = Function(x, n) If(rounded And n <> 99, RoundText(CDec(Val(Str(x))), n), Str(x))
        Dim Faces As Action(Of Integer) =
            Sub(t)
                r.Add("＊＊ 要素面の流出入量の出力 ＊＊") : r.Add("要素番号、面番号、面積、向き、流量")
                For e As Integer = 1 To 3
                    ' Face area and direction are never rounded, and only the flow column uses the
                    ' velocity digits.
                    r.Add(Str(e) & ",  6,  " & V(0.5F, 99) & ",  " & V(-1, 99) & ",  " & V(-0.7654321F * e, nU))
                Next
                ' Totals scale with the time t, so each time's totals differ and the key-value
                ' test can pick out the last ones.
                r.Add("［流入側合計］") : r.Add("（流入する要素面）") : r.Add("項目、値") : r.Add("流量合計," & V(0.3456789F * t, nU))
                r.Add("［流出側合計］") : r.Add("（流出する要素面）") : r.Add("項目、値") : r.Add("流量合計," & V(-0.3456789F * t, nU))
            End Sub
        r.Add("＜＜３次元移流拡散解析の計算結果＞＞") : r.Add("移流のある直方体") : r.Add("［入力データファイル］,box.dat")
        r.Add("解析種類（0:定常、1:非定常）," & Str(mstat))
        If mstat > 0 Then r.Add("計算打切り時間, 2,出力時間メッシュ数, 2")
        r.Add(If(mstat = 0, "ニュートン流", "非ニュートン流")) : r.Add("密度, 1,粘性係数, .001")
        If mstat = 0 Then r.Add("初期値からの定常解析")
        r.Add("対流項あり") : r.Add("-----------------------------------------------")
        For nt = 0 To 2 * mstat
            If mstat > 0 Then r.Add("＜時間メッシュ番号、時間＞," & Str(nt) & "," & Str(nt))
            r.Add("＊＊ 速度・圧力等の出力 ＊＊") : r.Add("節点番号、U、V、W、P、濃度")
            For k = 1 To 89
                ' The 89 nodes give the group maxima: U is 89/35.6 = 2.5, V is -1.25 and
                ' concentration is 89/267 = .3333333. Node 1's W of .2345675 is the largest W and
                ' is a half case at 6 places.
                r.Add(Str(k) & ",  " & V(k / 35.6F, nU) & ",  " & V(-k / 71.2F, nU) & ",  " & V(If(k = 1, 0.2345675F, k / 1000.0F), nU) & ",  " & V(0, 0) & ",  " & V(k / 267.0F, 7))
            Next
            If nt > 0 Or mstat = 0 Then
                r.Add("＊＊ 節点の量の出力 ＊＊") : r.Add("節点番号、A、B、C")
                For k = 1 To 89
                    ' A reaches 89*359551 = 32000039, B reaches 89*.00001234567 ≈ .0011 and C
                    ' reaches about -45.6, which give the digits -1, 9 and 5.
                    r.Add(Str(k) & ",  " & V(k * 359551.0F, -1) & ",  " & V(k * 0.00001234567F, nB) & ",  " & V(-k * 0.5123457F, 5))
                Next
            End If
            ' Unsteady files list face flows after each time from 1 on, while steady files list
            ' them once after the maximum block.
            If nt > 0 Then Faces(nt)
            r.Add("-----------------------------------------------")
        Next
        r.Add("＜最大値データ＞") : r.Add("（絶対値の最大）") : r.Add("変数項目、 値、 節点番号" & If(mstat = 0, "", "、 時間"))
        Dim mx() As Single = {89 / 35.6F, -89 / 71.2F, 0.2345675F, 0, 89 * 359551.0F, 89 * 0.00001234567F, -89 * 0.5123457F}
        For j = 0 To 6
            s = "UVWPABC".Substring(j, 1) & ",  "
            ' Fields are padded with spaces to columns 10, 30 and 42, and only U, V and W are
            ' rounded in this block.
            s = s & Space(10 - Len(s)) & V(mx(j), If(j < 3, nU, 99)) & ",  "
            s = s & Space(30 - Len(s)) & Str(If(j = 2 Or j = 3, 1, 89))
            If mstat > 0 Then s = s & ",  " : s = s & Space(42 - Len(s)) & Str(2)
            r.Add(s)
        Next
        If mstat = 0 Then Faces(1)
        r.Add("＜最低・最高濃度データ＞") : r.Add("変数項目、    値、            節点番号" & If(mstat = 0, "", "、   時間"))
        For j = 1 To 2
            s = If(j = 1, "濃度Min", "濃度Max") & ",  "
            ' The minimum, 1/267, is rounded to 7 places, and the maximum is left as written.
            s = s & Space(12 - Len(s)) & V(If(j = 1, 1, 89) / 267.0F, If(j = 1, 7, 99)) & ",  "
            s = s & Space(32 - Len(s)) & Str(If(j = 1, 1, 89))
            If mstat > 0 Then s = s & ",  " : s = s & Space(42 - Len(s)) & Str(2)
            r.Add(s)
        Next
        r.Add("END")
        Return r.ToArray()
    End Function

    <TestCase(0), TestCase(1)>
    Public Sub AdvectionResultRoundsAndShowsKeyValues(ByVal mstat As Integer)
        '移流ありのデータ（定常、時間メッシュ 1 のまま：後処理は結果ファイルの解析種類と時間設定に従う）
        LoadExample("box_steady.dat")
        Dim d As New List(Of String)(File.ReadAllLines(Fm))
        d(3) = "移流（0:拡散のみ、1:移流あり）,1"
        d(5) = "計算打切り時間,1,出力時間メッシュ数,1"
        ' The appended lines supply density, viscosity and the other flow settings that advection
        ' data carries.
        d.AddRange({"初期温度,20,粘性式,0,物体力,0,速度・圧力の初期値,0", "密度,1,粘性係数,.001", "粘性式の係数,0,0,0,0,0,0", "速度・圧力固定節点数,0,速度・圧力固定面数,0"})
        File.WriteAllLines(Fm, d)
        Dim orig() As String = AdvRep(mstat, False)
        File.WriteAllLines(Fy, orig)
        Dim target As String = Path.Combine(DirOpen, "rounded.rep")
        Post(3, Fm, Fy, target)
        AssertCopy(orig, File.ReadAllLines(target), AdvRep(mstat, True))

        Post(4, Fm, Fy)
        Dim k As Integer = Array.IndexOf(orig, "＜最大値データ＞")
        ' In the maximum block, k+3 is the U row and k+9 is the C row, and Length-2 is the maximum
        ' concentration row. The totals are those of time 1+mstat, the last one written. Each line
        ' is wrapped in Cr so that only whole lines match.
        For Each line As String In {orig(k + 3), orig(k + 9), orig(orig.Length - 2), "流量合計," & Str(0.3456789F * (1 + mstat)), "流量合計," & Str(-0.3456789F * (1 + mstat))}
            StringAssert.Contains(Cr & line & Cr, CalcRes)
        Next
        If mstat > 0 Then StringAssert.DoesNotContain("流量合計," & Str(0.3456789F) & Cr, CalcRes, "最後の時間の合計だけ")
    End Sub

End Class
