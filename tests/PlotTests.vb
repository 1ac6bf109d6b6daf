''' <summary>
''' 図：等濃度線図、スライドショー、流れベクトル図、メイン画面のモデル。例題の直方体（4x2x1、8要素）は
''' x=0 の面が濃度0、x=4 の面が濃度1
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class PlotTests

    <SetUp>
    Public Sub Init()
        ' Each test starts with KindBatch at 1, since the batch tests in SolverTests expect
        ' BatchRun to leave it at 0.
        KindBatch = 1
    End Sub

    <TearDown>
    Public Sub CloseAll()
        ' The forms are copied to a list first because closing one removes it from
        ' Application.OpenForms, which must not change while it is being enumerated.
        Dim forms As New List(Of Form)
        For Each f As Form In Application.OpenForms
            forms.Add(f)
        Next
        For Each f As Form In forms
            f.Close()
        Next
    End Sub

    '結果ファイル Fy を開く図の画面：Diff3DPost の「設定」（等濃度線図ではさらに Diff3DPos1 の「設定」）
    Private Shared Function PostOpen(ByVal kind As Integer) As Diff3DPos1
        ' Kinds 0 and 1 lead through Diff3DPos1 to the contour plot and the slide show. Kind 2
        ' opens a flow view directly, and callers that pass 2 ignore the returned form.
        KindPost = kind
        Dim post As New Diff3DPost
        post.Show()
        CallPrivate(post, "Button1_Click")
        Return Opened(Of Diff3DPos1)()
    End Function

    Private Shared Function Pixel(ByVal pic As PictureBox, ByVal x As Double, ByVal y As Double, ByVal z As Double) As Integer
        ' Gives the ARGB value of the pixel at the rounded picture position of model point (x, y,
        ' z), so it can be compared with Color.ToArgb.
        Dim p As PointF = ProjPoint(x, y, z)
        Return DirectCast(pic.Image, Bitmap).GetPixel(CInt(p.X), CInt(p.Y)).ToArgb()
    End Function

    '点 (x, y, z) から画面上で (dx, dy) の所（±1ドット）に矢印の赤がある
    Private Shared Function RedAt(ByVal pic As PictureBox, ByVal ip As Integer, ByVal dx As Integer, ByVal dy As Integer) As Boolean
        Dim p As PointF = ProjPoint(Xdata(ip), Ydata(ip), Zdata(ip))
        For i As Integer = -1 To 1
            For j As Integer = -1 To 1
                ' The 3 by 3 search, with red meaning R above 200 and G and B below 100, lets a
                ' one-pixel shift pass. For example, a node at (100, 50) with dx 20 checks x from
                ' 119 to 121 and y from 49 to 51.
                Dim c As Color = DirectCast(pic.Image, Bitmap).GetPixel(CInt(p.X) + dx + i, CInt(p.Y) + dy + j)
                If c.R > 200 And c.G < 100 And c.B < 100 Then Return True
            Next
        Next
        Return False
    End Function

    '移流ありのデータ（KindFmove=1）と、出力 k ごとに一様な流速 v(k, 0..2) の結果ファイル
    Private Shared Sub FlowFiles(ByVal unsteady As Integer, ByVal v(,) As Double)
        LoadExample("box_steady.dat")
        KindFmove = 1
        DfileOutputU(Fm)
        ' One row of v gives nt 0 and a single output. Three rows give nt 2, and then outputs 1
        ' and 2 are labelled with times 5 and 10 by 10*k/nt.
        Dim nt As Integer = UBound(v, 1)
        Dim sw As New StreamWriter(Fy)
        sw.WriteLine("＜＜３次元移流拡散解析の計算結果＞＞")
        sw.WriteLine(Title)
        sw.WriteLine("［入力データファイル］," & Fm)
        sw.WriteLine("解析種類（0:定常、1:非定常）," & Str(unsteady))
        If unsteady > 0 Then sw.WriteLine("計算打切り時間, 10,出力時間メッシュ数," & Str(nt))
        sw.WriteLine("ニュートン流")
        For k As Integer = 0 To nt
            If k > 0 Then sw.WriteLine("＜時間メッシュ番号、時間＞," & Str(k) & "," & Str(10 * k / nt))
            sw.WriteLine("＊＊ 速度・圧力等の出力 ＊＊")
            sw.WriteLine("節点番号、U、V、W、P、濃度")
            For ip As Integer = 1 To Npoint
                ' Concentration x/4 matches the example, with 0 at x=0 and 1 at x=4.
                sw.WriteLine(Str(ip) & "," & Str(v(k, 0)) & "," & Str(v(k, 1)) & "," & Str(v(k, 2)) & ", 0," & Str(Xdata(ip) / 4))
            Next
            sw.WriteLine("-----------------------------------------------")
        Next
        sw.WriteLine("＜最低・最高濃度データ＞")
        sw.WriteLine("変数項目、    値、            節点番号")
        sw.WriteLine("濃度Min,  0,  1")
        sw.WriteLine("濃度Max,  1,  3")
        sw.Close()
    End Sub

    <Test>
    Public Sub ContourOfSteadyResultFilledAndAsLines()
        LoadExample("box_steady.dat")
        Dim cal As New Diff3DCal3
        cal.Show()
        Dim pos1 As Diff3DPos1 = PostOpen(0)
        CallPrivate(pos1, "Button1_Click")
        Dim pic As PictureBox = Opened(Of Diff3DPos2)().PictureBox1
        ' With 10 bands, x=0.2 gives 0.05 in band 0 and x=3.8 gives 0.95 in band 9.
        Assert.That(NDisp, Iz.EqualTo(10))
        Assert.That(Pixel(pic, 0.2, 0, 0.75), Iz.EqualTo(BandColor(0).ToArgb()), "x=0 の近くは最低の帯")
        Assert.That(Pixel(pic, 3.8, 0, 0.75), Iz.EqualTo(BandColor(9).ToArgb()), "x=4 の近くは最高の帯")
        Assert.That(Pixel(pic, 4, 0.5, 0.75), Iz.EqualTo(BandColor(9).ToArgb()), "x=4 の面")
        '線だけ：帯の中は白、x=0.4 に濃度0.1の線
        pos1.CheckBox1.Checked = False
        CallPrivate(pos1, "Button1_Click")
        pic = Opened(Of Diff3DPos2)().PictureBox1
        Assert.That(Pixel(pic, 0.2, 0, 0.75), Iz.EqualTo(Color.White.ToArgb()))
        Dim p As PointF = ProjPoint(0.4, 0, 0.75)
        Dim found As Boolean = False
        ' One pixel either side is accepted because the projected position is rounded.
        For i As Integer = -1 To 1
            found = found Or DirectCast(pic.Image, Bitmap).GetPixel(CInt(p.X) + i, CInt(p.Y)).ToArgb() = BandColor(1).ToArgb()
        Next
        Assert.That(found, "濃度0.1の線")
    End Sub

    <Test>
    Public Sub SlideShowStepsThroughEveryOutputAndStops()
        LoadExample("box_unsteady.dat")
        Dim cal As New Diff3DCal3
        cal.Show()
        Dim pos1 As Diff3DPos1 = PostOpen(1)
        CallPrivate(pos1, "Button1_Click")
        Dim show As Diff3DPos3 = Opened(Of Diff3DPos3)()
        Assert.That(show.Label1.Text, Does.Contain("出力 0").And.Contain("時間 0"))
        show.Timer1.Interval = 10
        Dim t0 As Date = Now
        ' Messages are pumped until the timer turns itself off after output 10. The 20-second cap
        ' makes a timer that never stops fail the assertion instead of hanging the run.
        Do While show.Timer1.Enabled And (Now - t0).TotalSeconds < 20
            Application.DoEvents()
        Loop
        Assert.That(show.Label1.Text, Does.Contain("出力 10").And.Contain("時間 20").And.Contain("終了"))
        Assert.That(Pixel(show.PictureBox1, 0.2, 0, 0.75), Iz.EqualTo(BandColor(0).ToArgb()))
        Assert.That(Pixel(show.PictureBox1, 3.8, 0, 0.75), Iz.EqualTo(BandColor(9).ToArgb()))
        show.Close()
        '停止してから閉じる
        CallPrivate(pos1, "Button1_Click")
        show = Opened(Of Diff3DPos3)()
        CallPrivate(show, "Button1_Click")
        Assert.That(show.Timer1.Enabled, Iz.False)
        CallPrivate(show, "Button2_Click")
        Assert.That(show.IsDisposed)
    End Sub

    <Test>
    Public Sub SteadyFlowAlongXGivesEqualArrowsAlongX()
        FlowFiles(0, New Double(,) {{2.5, 0, 0}})
        PostOpen(2)
        Dim pic As PictureBox = Opened(Of Diff3DPos6)().PictureBox1
        For ip As Integer = 1 To Npoint
            ' Red at both 20 and 37 pixels to the right of every node means each arrow points
            ' along +x and reaches equally far for every node.
            Assert.That(RedAt(pic, ip, 20, 0) And RedAt(pic, ip, 37, 0), "節点" & ip)
        Next
    End Sub

    <Test>
    Public Sub UnsteadyFlowShowsChosenOutput()
        FlowFiles(1, New Double(,) {{1, 0, 0}, {0, 0, 2}, {-3, 0, 0}})
        PostOpen(2)
        Dim pos0 As Diff3DPos0 = Opened(Of Diff3DPos0)()
        ' Output 2 has velocity (-3, 0, 0), so the arrow of node 1 points left.
        Assert.That(pos0.TextBox1.Text, Iz.EqualTo("2"), "最後の出力から")
        Assert.That(RedAt(pos0.PictureBox1, 1, -20, 0) And RedAt(pos0.PictureBox1, 1, -37, 0), "出力2は -x へ")
        pos0.TextBox1.Text = "1"
        CallPrivate(pos0, "Button1_Click")
        For ip As Integer = 1 To Npoint
            ' Output 1 has velocity (0, 0, 2), so the arrows point up the screen, where picture y
            ' decreases.
            Assert.That(RedAt(pos0.PictureBox1, ip, 0, -20) And RedAt(pos0.PictureBox1, ip, 0, -37), "出力1は z へ：節点" & ip)
        Next
    End Sub

    <Test>
    Public Sub MainWindowDrawsOuterFacesOfTheBox()
        Dim main As New Diff3DDat0
        main.Show()
        main.DataOpen(CopyExample("box_steady.dat"))
        '外表面 2*(4*2)+2*(4*1)+2*(2*1)
        Assert.That(NFace, Iz.EqualTo(28))
        Dim bmp As Bitmap = DirectCast(main.PictureBox1.Image, Bitmap)
        ' This point lies on the element edge x=2 of the front face y=0. The point (2.5, 0, 0.5)
        ' below lies inside a face.
        Dim p As PointF = ProjPoint(2, 0, 0.5)
        Assert.That(bmp.GetPixel(CInt(p.X), CInt(p.Y)).ToArgb(), Iz.EqualTo(Color.DimGray.ToArgb()), "前の面の要素の辺")
        p = ProjPoint(2.5, 0, 0.5)
        Assert.That(bmp.GetPixel(CInt(p.X), CInt(p.Y)).ToArgb(), Iz.EqualTo(Color.White.ToArgb()))
    End Sub

    '設定した出力を読んだ時の時間（Diff3DPos2 と同じ読み方）
    Private Shared Function ShownTime() As String
        Dim sr As New StreamReader(Fy)
        Dim s As String = ""
        ' Each call reads Fy from the top through output OutputNo(), so s ends holding the time
        ' text of that output.
        For k As Integer = 0 To OutputNo()
            OutputNext(sr, k, s)
        Next
        sr.Close()
        Return s
    End Function

    <Test>
    Public Sub OutputChosenByTimeMeshOrCycleAndStep()
        LoadExample("box_unsteady.dat")
        Dim cal As New Diff3DCal3
        cal.Show()
        Ktime = 3
        ' Ktime 3 expecting time 6 fits the slide show, where output 10 is at time 20.
        Assert.That(ShownTime(), Iz.EqualTo("6"))
        '2ステップ（時間1と2）を5周期、2周期ごとに出力：周期0、2、4、5
        Nstep = 2 : ReDim TimeStep(2) : TimeStep(1) = 1 : TimeStep(2) = 2 : Ncycle = 5 : Idcycle = 2
        ' Step 2 gets a copy of the step 1 fixed concentrations, so both steps hold the same
        ' boundary values.
        ReDim Preserve ConcFixS(NboundS, 2)
        For i As Integer = 1 To NboundS
            ConcFixS(i, 2) = ConcFixS(i, 1)
        Next
        cal = New Diff3DCal3
        cal.Show()
        Assert.That(Kfinish, Iz.EqualTo(1))
        CfileIn1U(Fy)
        ' Each case is cycle, step and expected time. Steps of 1 and 2 make a cycle 3 long, so
        ' cycle 4 step 1 is at 3*3+1 = 10 and cycle 5 step 2 is at 4*3+3 = 15. Cycles 3 and 1 are
        ' not output, and they expect 6 and 0, the times of cycles 2 and 0.
        For Each c As Integer() In {({4, 1, 10}), ({5, 2, 15}), ({3, 1, 6}), ({1, 2, 0}), ({0, 0, 0})}
            Kcycle = c(0) : Kstep = c(1)
            Assert.That(ShownTime(), Iz.EqualTo(CStr(c(2))), "周期" & c(0) & "ステップ" & c(1))
        Next
    End Sub

    <Test>
    Public Sub BandAtAndPastTheDisplayRange()
        VdispMin = 0.5 : VdispMax = 1.5 : NDisp = 8
        ' Bands are 0.125 wide here, so 0.625 starts band 1 and 0.62 is still band 0. Values below
        ' 0.5 give band 0, and 1.5 or more gives the last band, 7.
        Assert.That({BandNo(0.5), BandNo(-3), BandNo(0.625), BandNo(0.62), BandNo(1.5), BandNo(7), BandNo(1.49)},
                    Iz.EqualTo({0, 0, 1, 0, 7, 7, 7}))
        NDisp = 256
        Assert.That({BandNo(0.5), BandNo(1.5), BandNo(2)}, Iz.EqualTo({0, 255, 255}))
    End Sub

End Class
