''' <summary>
''' 二つのソルバーとバッチ計算：例題の直方体は両端の面の濃度 0 と 1 の間で x に線形な分布が厳密解
''' </summary>
<TestFixture, Apartment(Threading.ApartmentState.STA)>
Public Class SolverTests

    <SetUp>
    Public Sub Init()
        KindBatch = 1
        ' Kfinish is cleared so that a test expecting 1 sees the value set by its own run.
        Kfinish = 0
    End Sub

    Private Shared Sub AssertLinear(ByVal c() As Double, ByVal tol As Double)
        ' Index 0 of the table is padding, so node i is at c(i) and the table has Npoint + 1
        ' entries.
        Assert.That(c.Length - 1, Iz.EqualTo(Npoint))
        For i As Integer = 1 To Npoint
            ' The exact solution is x/4, running from 0 at x=0 to 1 at x=4.
            Assert.That(c(i), Iz.EqualTo(Xdata(i) / 4.0).Within(tol), "節点" & i)
        Next
    End Sub

    <Test>
    Public Sub IccgSteadyGivesLinearProfile()
        LoadExample("box_steady.dat")
        Dim f As New Diff3DCal3
        f.Show()
        Assert.That(Kfinish, Iz.EqualTo(1))
        AssertLinear(ConcTable(Fy, 0), 0.00001)
        StringAssert.Contains("＊＊＊ 計算結果（反復法） ＊＊＊", File.ReadAllText(Fy))
    End Sub

    <Test>
    Public Sub BandSteadyGivesLinearProfileAfterRenumbering()
        LoadExample("box_steady.dat")
        ' The x of node 9 is kept because the band solver renumbers nodes. The check below shows
        ' the coordinates are back in their original order afterwards.
        Dim x1 As Single = Xdata(9)
        Dim f As New Diff3DCal4
        f.Show()
        Assert.That(Kfinish, Iz.EqualTo(1))
        Assert.That(Xdata(9), Iz.EqualTo(x1), "並べ替え後に座標が元に戻る")
        AssertLinear(ConcTable(Fy, 0), 0.000001)
        Dim lines() As String = File.ReadAllLines(Fy)
        Dim k As Integer = Array.IndexOf(lines, "-----------------------------------------------")
        '破線の後の4行（並べ替え、見出し、バンド幅）の次が濃度表
        Assert.That(lines(k + 1), Does.StartWith("節点並べ替え前のバンド幅, 69,並べ替え後のバンド幅, 30"))
        Assert.That(lines(k + 4), Iz.EqualTo("＜節点番号、濃度＞"))
    End Sub

    <Test>
    Public Sub UnsteadyRunApproachesLinearProfile()
        LoadExample("box_unsteady.dat")
        Dim f As New Diff3DCal3
        f.Show()
        Assert.That(Kfinish, Iz.EqualTo(1))
        Dim c0() As Double = ConcTable(Fy, 0)
        ' Node 5 is at the centre, where the steady value is 0.5. It starts at 0 and has not
        ' reached 0.5 by output 1.
        Assert.That(c0(5), Iz.EqualTo(0.0), "時間0は初期値")
        Dim c1() As Double = ConcTable(Fy, 1)
        Assert.That(c1(5), Iz.GreaterThan(0.0).And.LessThan(0.5), "中央はまだ定常値に届かない")
        AssertLinear(ConcTable(Fy, 10), 0.001)
        ' Output 10 is the last one, so asking for an eleventh table returns Nothing.
        Assert.That(ConcTable(Fy, 11), Iz.Null)
    End Sub

    <Test>
    Public Sub BandAndIccgAgreeOnUnsteadyRun()
        LoadExample("box_unsteady.dat")
        Dim f3 As New Diff3DCal3
        f3.Show()
        Dim c3() As Double = ConcTable(Fy, 3)
        Dim f4 As New Diff3DCal4
        f4.Show()
        ' Both solvers write the same Fy, so c3 is read before Diff3DCal4 overwrites it.
        Dim c4() As Double = ConcTable(Fy, 3)
        For i As Integer = 1 To Npoint
            Assert.That(c4(i), Iz.EqualTo(c3(i)).Within(0.0001), "節点" & i)
        Next
    End Sub

    <Test>
    Public Sub BatchRunWritesResultBesideEachFile()
        Dim a As String = CopyExample("box_steady.dat")
        Dim b As String = CopyExample("box_unsteady.dat")
        ' The first argument names the solver and the rest are data files, each of which gets a
        ' .rep file beside it.
        Diff3DDat0.BatchRun(New String() {"band", a, b})
        Assert.That(KindBatch, Iz.EqualTo(0))
        Assert.That(Environment.ExitCode, Iz.EqualTo(0))
        Assert.That(ConcTable(Path.ChangeExtension(a, ".rep"), 0)(5), Iz.EqualTo(0.5).Within(0.000001))
        Assert.That(ConcTable(Path.ChangeExtension(b, ".rep"), 10)(5), Iz.EqualTo(0.5).Within(0.001))
    End Sub

    <Test>
    Public Sub BatchRunStopsAtAFileItCannotRead()
        Dim a As String = CopyExample("box_steady.dat")
        Try
            Diff3DDat0.BatchRun(New String() {"ICCG", Path.ChangeExtension(a, ".none.dat"), a})
            Assert.That(Environment.ExitCode, Iz.EqualTo(1))
        Finally
            ' ExitCode belongs to the whole process, so it is reset even when the assertion fails.
            Environment.ExitCode = 0
        End Try
        Assert.That(KindBatch, Iz.EqualTo(0))
        ' A file that cannot be read stops the run, so the readable file after it gets no result.
        Assert.That(File.Exists(Path.ChangeExtension(a, ".rep")), Iz.False)
    End Sub

End Class
