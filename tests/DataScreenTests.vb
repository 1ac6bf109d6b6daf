''' <summary>
''' 境界データの入力画面：メイン画面から各画面のハンドラーで表を入力し、保存して開き直す
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class DataScreenTests

    <TearDown>
    Public Sub CloseScreens()
        ' KdataChange is cleared before closing, so a main screen that is still open doesn't ask
        ' to save and block the run.
        KdataChange = 0
        For i As Integer = Application.OpenForms.Count - 1 To 0 Step -1
            If Not Application.OpenForms(i).IsDisposed Then Application.OpenForms(i).Close()
        Next
    End Sub

    '表のセルへの入力
    Private Shared Sub Enter(ByVal g As DataGridView, ByVal row As Integer, ByVal col As Integer, ByVal v As String)
        ' Setting the value through the grid raises CellValueChanged, which Diff3DDat2 uses to set
        ' Kchange.
        g.Item(col, row).Value = v
    End Sub

    'Diff3DDat2F, Diff3DDat1Fa はキー入力で表の変更を知る
    Private Shared Sub Key(ByVal f As Form)
        CallPrivate(f, "DataGrid1_KeyDown", f, New KeyEventArgs(Keys.Enter))
    End Sub

    '最後に開いた画面が owner 以外のダイアログなら既定のボタンを押すタイマー。入力欄のある画面には texts を順に入れる
    Private Shared Function Answer(ByVal owner As Form, ParamArray texts() As String) As Timer
        Dim n As Integer = 0
        ' A Windows Forms timer ticks on the UI thread, so it keeps firing while a dialog opened
        ' by the code under test is waiting.
        Answer = New Timer With {.Interval = 200}
        AddHandler Answer.Tick, Sub()
                                    Dim f As Form = Application.OpenForms(Application.OpenForms.Count - 1)
                                    ' Only the newest open form is looked at; the test's own
                                    ' screen and forms without an AcceptButton are left alone.
                                    If f Is owner OrElse f.AcceptButton Is Nothing Then Exit Sub
                                    For Each c As Control In f.Controls
                                        ' n is shared by all ticks, so the texts go to successive
                                        ' dialogs: Answer(f2, "-1", "1") puts -1 in the first
                                        ' prompt and 1 in the one that asks again.
                                        If TypeOf c Is TextBox AndAlso n < texts.Length Then c.Text = texts(n) : n = n + 1
                                    Next
                                    ' The timer is not stopped here, so every dialog opened during
                                    ' the call is answered until the test stops it.
                                    f.AcceptButton.PerformClick()
                                End Sub
        Answer.Start()
    End Function

    <Test>
    Public Sub DiffusionPathIsSavedAndUsedByTheSolver()
        LoadExample("box_steady.dat")
        ' The first node with x = 2, taken by its index in Xdata, is the node to fix.
        Dim node As Integer = Array.IndexOf(Xdata, 2.0F)
        Dim dat0 As New Diff3DDat0
        dat0.Show()
        ' The boundary button opens Diff3DDat1, and dat0 closes itself.
        CallPrivate(dat0, "Button3_Click")
        Dim d1 As Diff3DDat1 = Opened(Of Diff3DDat1)()
        d1.TextBox6.Text = "1" : d1.TextBox8.Text = "1" : d1.TextBox9.Text = "1" : d1.TextBox12.Text = "1"
        CallPrivate(d1, "Button1_Click")
        Dim d2 As Diff3DDat2 = Opened(Of Diff3DDat2)()
        Dim g As DataGridView = d2.DataGrid1
        Enter(g, 0, 1, Str(node)) : Enter(g, 0, 2, "0.8")
        CallPrivate(d2, "Button1_Click")
        Assert.That(d2.Label1.Text, Iz.EqualTo("濃度固定面の入力"))
        ' These four rows come from the example's fixed faces. The next click stores nothing
        ' because Kchange is 0, and KsurfRest(4, 2) = 6 later shows that those faces survived.
        Assert.That(g.Rows.Count, Iz.EqualTo(4))
        CallPrivate(d2, "Button1_Click")
        ' Flux face: element 2, face 3, flux 0.5.
        Enter(g, 0, 1, "2") : Enter(g, 0, 2, "3") : Enter(g, 0, 3, "0.5")
        CallPrivate(d2, "Button1_Click")
        ' Transfer face: element 3, face 4, then Alpha 2 and ambient concentration 0.3 for step 1.
        Enter(g, 0, 1, "3") : Enter(g, 0, 2, "4") : Enter(g, 0, 3, "2") : Enter(g, 0, 4, "0.3")
        CallPrivate(d2, "Button1_Click")
        Assert.That(g.Rows.Count, Iz.EqualTo(Npoint))
        ' Row 1 is node 2, hence ConcInit(2) = 0.1 after reloading.
        Enter(g, 1, 1, "0.1")
        CallPrivate(d2, "Button1_Click")
        Dim back As Diff3DDat0 = Opened(Of Diff3DDat0)()
        ' After the last table, Diff3DDat2 shows a new main screen; dat0 had already closed itself
        ' on Button3.
        Assert.That(back, Iz.Not.Null.And.Not.SameAs(dat0))
        StringAssert.Contains("濃度固定節点 1", back.Label3.Text)
        Assert.That(KdataChange, Iz.EqualTo(1))

        DfileOutputU(Fm)
        DfileInputU(Fm)
        Assert.That(NrestP(1), Iz.EqualTo(node))
        Assert.That(ConcFixP(1, 1), Iz.EqualTo(0.8F))
        Assert.That(KsurfRest(4, 2), Iz.EqualTo(6))
        Assert.That(New Integer() {KsurfFlux(1, 1), KsurfFlux(1, 2), KsurfAmb(1, 1), KsurfAmb(1, 2)}, Iz.EqualTo(New Integer() {2, 3, 3, 4}))
        Assert.That(New Single() {Pnorm(1, 1), Alpha(1, 1), ConcAmb(1, 1), ConcInit(2)}, Iz.EqualTo(New Single() {0.5F, 2.0F, 0.3F, 0.1F}))

        '保存したデータの計算は入力した濃度固定節点を使う
        KindBatch = 1 : Kfinish = 0
        Dim cal As New Diff3DCal3
        cal.Show()
        Assert.That(Kfinish, Iz.EqualTo(1))
        ' The concentration at the fixed node in output 0 of Fy equals the 0.8 that was entered.
        Assert.That(ConcTable(Fy, 0)(node), Iz.EqualTo(0.8).Within(0.000001))
    End Sub

    <Test>
    Public Sub AdvectionPathThroughAllScreensIsSaved()
        LoadExample("box_steady.dat")
        ' KindFmove 1 makes the boundary button open Diff3DDat1F first.
        KindFmove = 1
        Dim dat0 As New Diff3DDat0
        dat0.Show()
        CallPrivate(dat0, "Button3_Click")
        Dim f1 As Diff3DDat1F = Opened(Of Diff3DDat1F)()
        f1.TextBox4.Text = "2" : f1.TextBox5.Text = "1" : f1.TextBox6.Text = "25"
        f1.TextBox8.Text = "1" : f1.TextBox9.Text = "1" : f1.TextBox10.Text = "1"
        CallPrivate(f1, "Button1_Click")
        Dim fa As Diff3DDat1Fa = Opened(Of Diff3DDat1Fa)()
        fa.TextBox1.Text = "998" : fa.TextBox4.Text = "0.002"
        ' Diff3DDat1Fa notices the edit only through Key, so Key follows Enter.
        Enter(fa.DataGrid1, 0, 2, "0.8") : Key(fa)
        CallPrivate(fa, "Button1_Click")

        Dim f2 As Diff3DDat2F = Opened(Of Diff3DDat2F)()
        Dim g As DataGridView = f2.DataGrid1
        Enter(g, 0, 1, "1") : Enter(g, 0, 2, "1") : Enter(g, 0, 3, "0.5")
        ' This is a second fixed node, 9, with column 8 set to 1 and column 9 to 100; after
        ' reloading, these are JfixP(2, 4) = 1 and VfixP(2, 4) = 100.
        Enter(g, 1, 1, "9") : Enter(g, 1, 8, "1") : Enter(g, 1, 9, "100") : Key(f2)
        CallPrivate(f2, "Button1_Click")
        Enter(g, 0, 1, "4") : Enter(g, 0, 2, "6") : Enter(g, 0, 3, "1") : Enter(g, 0, 4, "0.3") : Key(f2)
        CallPrivate(f2, "Button1_Click")
        Enter(g, 0, 3, "-9.8") : Key(f2)
        CallPrivate(f2, "Button1_Click")
        '初期値の表は固定値を示す
        Assert.That(Val(g.Item(1, 0).Value), Iz.EqualTo(0.5))
        Assert.That(Val(g.Item(4, 8).Value), Iz.EqualTo(100))
        Enter(g, 1, 2, "0.7") : Key(f2)
        CallPrivate(f2, "Button1_Click")

        Dim d1 As Diff3DDat1 = Opened(Of Diff3DDat1)()
        Assert.That(d1.TextBox8.Visible, Iz.False)
        d1.TextBox6.Text = "1"
        CallPrivate(d1, "Button1_Click")
        Dim d2 As Diff3DDat2 = Opened(Of Diff3DDat2)()
        Enter(d2.DataGrid1, 0, 1, "33") : Enter(d2.DataGrid1, 0, 2, "0.6")
        ' The first click stores fixed node 33; the second passes the remaining table unchanged
        ' and returns to the main screen.
        CallPrivate(d2, "Button1_Click")
        CallPrivate(d2, "Button1_Click")
        Assert.That(Opened(Of Diff3DDat0)(), Iz.Not.Null)

        DfileOutputU(Fm)
        DfileInputU(Fm)
        Assert.That(New Integer() {KindFmove, Kvisc, KBodyForce, InitDataV, NboundPV, NboundSV}, Iz.EqualTo(New Integer() {1, 1, 1, 1, 2, 1}))
        Assert.That(New Single() {Tempi, Rou, Rmyu, Avisc(2)}, Iz.EqualTo(New Single() {25, 998, 0.002F, 0.8F}))
        Assert.That(New Integer() {NrestPV(1), JfixP(1, 1), NrestPV(2), JfixP(2, 4)}, Iz.EqualTo(New Integer() {1, 1, 9, 1}))
        Assert.That(New Single() {VfixP(1, 1), VfixP(2, 4)}, Iz.EqualTo(New Single() {0.5F, 100}))
        Assert.That(New Integer() {KsurfRestV(1, 1), KsurfRestV(1, 2), JfixS(1, 1)}, Iz.EqualTo(New Integer() {4, 6, 1}))
        Assert.That(New Single() {VfixS(1, 1), Accel(3), Vinit(1, 1), Vinit(9, 4), Vinit(2, 2)}, Iz.EqualTo(New Single() {0.3F, -9.8F, 0.5F, 100, 0.7F}))
        Assert.That(NrestP(1), Iz.EqualTo(33))
        Assert.That(ConcFixP(1, 1), Iz.EqualTo(0.6F))
    End Sub

    <Test>
    Public Sub GrowingCountsKeepRowsAndMinusOneDeletesRows()
        LoadExample("box_steady.dat")
        KindFmove = 1
        NboundPV = 1 : ReDim NrestPV(1), JfixP(1, 4), VfixP(1, 4) : NrestPV(1) = 7 : VfixP(1, 2) = 0.25
        Dim f1 As New Diff3DDat1F
        f1.Show()
        f1.TextBox4.Text = "3" : f1.TextBox5.Text = "2"
        CallPrivate(f1, "Button1_Click")
        ' Raising the count to 3 enlarges the arrays without clearing row 1.
        Assert.That(UBound(NrestPV), Iz.EqualTo(3))
        Assert.That(NrestPV(1), Iz.EqualTo(7))
        Assert.That(VfixP(1, 2), Iz.EqualTo(0.25F))

        CallPrivate(Opened(Of Diff3DDat1Fa)(), "Button1_Click")
        Dim f2 As Diff3DDat2F = Opened(Of Diff3DDat2F)()
        ' -1 in the node column deletes that row: nodes 7, -1 and 9 become 7 and 9, and the count
        ' drops to 2; index 0 is unused.
        Enter(f2.DataGrid1, 1, 1, "-1") : Enter(f2.DataGrid1, 2, 1, "9") : Key(f2)
        CallPrivate(f2, "Button1_Click")
        Assert.That(NboundPV, Iz.EqualTo(2))
        Assert.That(NrestPV, Iz.EqualTo(New Integer() {0, 7, 9}))
        Assert.That(VfixP(1, 2), Iz.EqualTo(0.25F))
        ' The same happens on the fixed-face table: the first of two rows is deleted, and the face
        ' from the second row moves to row 1.
        Enter(f2.DataGrid1, 0, 1, "-1") : Enter(f2.DataGrid1, 1, 1, "4") : Key(f2)
        CallPrivate(f2, "Button1_Click")
        Assert.That(NboundSV, Iz.EqualTo(1))
        Assert.That(KsurfRestV(1, 1), Iz.EqualTo(4))

        '拡散側：濃度固定面を4から5に増やしても4面はそのまま
        Dim d1 As Diff3DDat1 = Opened(Of Diff3DDat1)()
        ' Raising the fixed faces from 4 to 5 adds a zero row 5 and keeps rows 1 to 4 of the
        ' example.
        d1.TextBox7.Text = "5"
        CallPrivate(d1, "Button1_Click")
        Assert.That(UBound(KsurfRest, 1), Iz.EqualTo(5))
        Assert.That(New Integer() {KsurfRest(4, 1), KsurfRest(4, 2), KsurfRest(5, 1)}, Iz.EqualTo(New Integer() {8, 6, 0}))
        Assert.That(ConcFixS(4, 1), Iz.EqualTo(1.0F))
        Assert.That(Opened(Of Diff3DDat2)().DataGrid1.Rows.Count, Iz.EqualTo(5))
    End Sub

    <Test>
    Public Sub ScreensWithoutRowsAreSkipped()
        LoadExample("box_steady.dat")
        KindFmove = 1
        Dim f1 As New Diff3DDat1F
        f1.Show()
        ' With no fixed velocity rows, Diff3DDat2F is skipped.
        CallPrivate(f1, "Button1_Click")
        CallPrivate(Opened(Of Diff3DDat1Fa)(), "Button1_Click")
        '流れの表がなければ Diff3DDat2F は開かずに Diff3DDat1 へ
        Assert.That(Opened(Of Diff3DDat2F)(), Iz.Null)
        Dim d1 As Diff3DDat1 = Opened(Of Diff3DDat1)()
        ' With no diffusion table holding rows, Diff3DDat2 is skipped too, and the main screen
        ' returns.
        d1.TextBox7.Text = "0"
        CallPrivate(d1, "Button1_Click")
        Assert.That(Opened(Of Diff3DDat2)(), Iz.Null)
        Assert.That(Opened(Of Diff3DDat0)(), Iz.Not.Null)
    End Sub

    <Test>
    Public Sub InitialValuesAreReadFromAResultFile()
        LoadExample("box_steady.dat")
        KindFmove = 1 : InitDataV = 1
        NboundP = 1 : ReDim NrestP(1), ConcFixP(1, 1) : NrestP(1) = 5
        NboundPV = 1 : ReDim NrestPV(1), JfixP(1, 4), VfixP(1, 4) : NrestPV(1) = 9 : JfixP(1, 4) = 1 : VfixP(1, 4) = 100
        '移流計算の結果ファイル（非定常、時間メッシュ 0～2）を、ボタンが最初に示す <データ名>.rep に置く
        Dim rep As String = Path.ChangeExtension(Fm, ".rep")
        Dim sw As New StreamWriter(rep)
        ' These are the header lines: 解析種類 1 marks an unsteady run, and output count 2 means time
        ' meshes 0 to 2.
        sw.WriteLine("流れ計算結果" & vbLf & "t" & vbLf & "x" & vbLf & "解析種類,1" & vbLf & "計算打切り時間,10,出力時間メッシュ数,2")
        For k As Integer = 0 To 2
            sw.WriteLine("＊＊ 速度・圧力等の出力 ＊＊" & vbLf & "節点番号,U,V,W,P,濃度")
            For i As Integer = 1 To Npoint
                ' U is the mesh number k and P is k + i, so with the default last mesh k = 2, node
                ' 3 gets U = 2 and node 5 gets P = 2 + 5 = 7.
                sw.WriteLine(i & "," & k & ",0.2,0.3," & (k + i) & ",0.5")
            Next
        Next
        sw.Close()
        Dim f2 As New Diff3DDat2F
        f2.Show()
        '初期値の表へ進み、ファイル選択と時間メッシュ指定（既定値は最後のメッシュ）は OK で答える
        CallPrivate(f2, "Button1_Click")
        Dim t As Timer = Answer(f2)
        CallPrivate(f2, "Button4_Click")
        t.Stop()
        Assert.That(Vinit(3, 1), Iz.EqualTo(2.0F))
        Assert.That(Vinit(5, 4), Iz.EqualTo(7.0F))
        ' From the file, node 9 would get P = 2 + 9 = 11, but as a fixed node it keeps 100.
        Assert.That(Vinit(9, 4), Iz.EqualTo(100.0F), "固定節点は固定値")
        Assert.That(Val(f2.DataGrid1.Item(4, 8).Value), Iz.EqualTo(100))
        Assert.That(KdataChange, Iz.EqualTo(1))
        '負の時間メッシュ番号は問い直す
        t = Answer(f2, "-1", "1")
        CallPrivate(f2, "Button4_Click")
        t.Stop()
        Assert.That(Vinit(3, 1), Iz.EqualTo(1.0F))
        '目印の行のないファイル（拡散の結果）はメッセージを出し、初期値はそのまま
        File.WriteAllLines(rep, {"＜＜３次元拡散解析の計算結果＞＞", "t", "x", "解析種類（0:定常、1:非定常）, 0", "-----"})
        t = Answer(f2)
        CallPrivate(f2, "Button4_Click")
        t.Stop()
        Assert.That(Vinit(3, 1), Iz.EqualTo(1.0F))
    End Sub

    <Test>
    Public Sub CoefficientsPastedWithTheButtonAreStored()
        LoadExample("box_steady.dat")
        KindFmove = 1 : Kvisc = 1
        Dim fa As New Diff3DDat1Fa
        fa.Show()
        ' Two tab-separated values, pasted from the current cell (0, 0) across the row, land in
        ' Avisc(0) and Avisc(1).
        Clipboard.SetText("2.5" & vbTab & "0.1")
        fa.DataGrid1.CurrentCell = fa.DataGrid1.Item(0, 0)
        CallPrivate(fa, "Button4_Click")
        CallPrivate(fa, "Button1_Click")
        Assert.That(New Single() {Avisc(0), Avisc(1)}, Iz.EqualTo(New Single() {2.5F, 0.1F}))
    End Sub

    <Test>
    Public Sub BulkCopyCancelledAfterADeletedRowKeepsTheOtherRows()
        LoadExample("box_steady.dat")
        KindFmove = 1
        NboundPV = 3 : ReDim NrestPV(3), JfixP(3, 4), VfixP(3, 4) : NrestPV(1) = 7 : NrestPV(2) = 8 : NrestPV(3) = 9
        Dim f2 As New Diff3DDat2F
        f2.Show()
        '-1 で消した行は、一括コピーを取り消しても表から除かれ、次の格納で別の行は消えない
        Enter(f2.DataGrid1, 1, 1, "-1") : Key(f2)
        Dim t As Timer = Answer(f2)
        CallPrivate(f2, "Button3_Click")
        t.Stop()
        Assert.That(f2.DataGrid1.Rows.Count, Iz.EqualTo(2))
        CallPrivate(f2, "Button1_Click")
        Assert.That(NrestPV, Iz.EqualTo(New Integer() {0, 7, 9}))
    End Sub

    <Test>
    Public Sub UnreadableFileKeepsTheFileOpenedBefore()
        Dim a As String = CopyExample("box_steady.dat")
        Dim cut As String = CopyExample("box_unsteady.dat")
        Dim lines() As String = File.ReadAllLines(cut)
        ' Only the first 30 lines (indexes 0 to 29) are kept, so the file ends part-way.
        ReDim Preserve lines(29)
        File.WriteAllLines(cut, lines)
        Dim dat0 As New Diff3DDat0
        dat0.Show()
        dat0.DataOpen(a)
        Dim title0 As String = Title
        Dim x0 As Single = Xdata(Npoint)
        'メッセージ「入力データファイルを読み込めません！」は OK で答える
        Dim t As Timer = Answer(dat0)
        ' The failed open must keep Fm, the shared data and the label of the first file.
        dat0.DataOpen(cut)
        t.Stop()
        Assert.That(Fm, Iz.EqualTo(a))
        Assert.That(New Object() {Title, Mstat, Xdata(Npoint)}, Iz.EqualTo(New Object() {title0, 0, x0}))
        StringAssert.Contains(a, dat0.Label1.Text)
    End Sub

End Class
