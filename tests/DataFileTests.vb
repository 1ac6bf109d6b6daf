''' <summary>
''' 入力データファイルの読み込みと書き出し
''' </summary>
<TestFixture>
Public Class DataFileTests

    <Test>
    Public Sub WriteAndReadAgainLosesNothing()
        ' Each field below gets a non-default value, so a field lost on writing or reading shows
        ' up in the assertions.
        LoadExample("box_unsteady.dat")
        '境界条件とステップを増やした全項目のデータ
        Nstep = 2 : ReDim TimeStep(2) : TimeStep(1) = 3 : TimeStep(2) = 4.5 : Ncycle = 5 : Idcycle = 2
        NboundP = 1 : ReDim NrestP(1), ConcFixP(1, 2) : NrestP(1) = 7 : ConcFixP(1, 1) = 0.25 : ConcFixP(1, 2) = 0.75
        NboundS = 1 : ReDim KsurfRest(1, 2), ConcFixS(1, 2) : KsurfRest(1, 1) = 2 : KsurfRest(1, 2) = 3 : ConcFixS(1, 2) = 2
        Nflux = 1 : ReDim KsurfFlux(1, 2), Pnorm(1, 2) : KsurfFlux(1, 1) = 3 : KsurfFlux(1, 2) = 4 : Pnorm(1, 1) = -1.5
        Namb = 1 : ReDim KsurfAmb(1, 2), Alpha(1, 2), ConcAmb(1, 2) : KsurfAmb(1, 1) = 4 : KsurfAmb(1, 2) = 2 : Alpha(1, 2) = 0.5 : ConcAmb(1, 2) = 3
        ' ConcInit(Npoint) is the last node, so the initial-value list must be written to its end.
        InitData = 1 : ConcInit(Npoint) = 0.125
        ReDim NMdiv(2), ConcMat(2, 1), DiffMat(2, 1) : NMdiv(1) = 1 : NMdiv(2) = 0 : ConcMat(1, 1) = 1 : DiffMat(1, 0) = 1 : DiffMat(1, 1) = 2 : DiffMat(2, 0) = 3
        NumMat(2) = 2
        KindFmove = 1 : Tempi = 20 : Kvisc = 2 : KBodyForce = 1 : InitDataV = 1 : Rou = 1000 : Rmyu = 0.001 : Avisc(5) = 0.25
        NboundPV = 1 : ReDim NrestPV(1), JfixP(1, 4), VfixP(1, 4) : NrestPV(1) = 9 : JfixP(1, 4) = 1 : VfixP(1, 4) = 101.5
        NboundSV = 1 : ReDim KsurfRestV(1, 2), JfixS(1, 4), VfixS(1, 4) : KsurfRestV(1, 1) = 1 : KsurfRestV(1, 2) = 5 : JfixS(1, 1) = -1 : VfixS(1, 1) = 0.3
        Accel(3) = -9.8 : ReDim Vinit(Npoint, 4) : Vinit(3, 2) = 0.5
        ' The copy is written beside the example, e.g. box_unsteady.dat becomes
        ' box_unsteady.2.dat, leaving the example unchanged.
        Dim f2 As String = Path.ChangeExtension(Fm, ".2.dat")
        DfileOutputU(f2)
        Dim before As String = File.ReadAllText(f2)
        DfileInputU(f2)
        Assert.That(Title, Iz.EqualTo("直方体の非定常拡散（左端0、右端1）"))
        Assert.That(TimeStep(2), Iz.EqualTo(4.5F))
        ' NMdivMax and NboundPb are not assigned in this test, so their values come from reading
        ' the file; with NMdiv(1) = 1 and NMdiv(2) = 0, the maximum is 1.
        Assert.That(NMdivMax, Iz.EqualTo(1))
        Assert.That(DiffMat(1, 1), Iz.EqualTo(2.0F))
        Assert.That(NumMat(2), Iz.EqualTo(2))
        Assert.That(ConcFixP(1, 2), Iz.EqualTo(0.75F))
        Assert.That(KsurfRest(1, 2), Iz.EqualTo(3))
        Assert.That(Pnorm(1, 1), Iz.EqualTo(-1.5F))
        Assert.That(ConcAmb(1, 2), Iz.EqualTo(3.0F))
        Assert.That(ConcInit(Npoint), Iz.EqualTo(0.125F))
        Assert.That(VfixP(1, 4), Iz.EqualTo(101.5F))
        Assert.That(JfixS(1, 1), Iz.EqualTo(-1))
        Assert.That(Accel(3), Iz.EqualTo(-9.8F))
        Assert.That(Vinit(3, 2), Iz.EqualTo(0.5F))
        Assert.That(Avisc(5), Iz.EqualTo(0.25F))
        Assert.That(NboundPb, Iz.EqualTo(1))
        ' Reading a file leaves the model marked unchanged.
        Assert.That(KdataChange, Iz.EqualTo(0))
        '書き直しても同じファイル
        DfileOutputU(f2)
        ' Writing the data that was just read gives identical text, so a round trip is stable.
        Assert.That(File.ReadAllText(f2), Iz.EqualTo(before))
    End Sub

    <Test>
    Public Sub ReadRefusesAnotherProgramsFile()
        Dim f As String = CopyExample("box_steady.dat")
        ' The first line declares a different data kind, which DfileInputU must reject with
        ' InvalidDataException rather than read.
        File.WriteAllText(f, "データ種類,Other" & vbLf & "0" & vbLf)
        Assert.Throws(Of InvalidDataException)(Sub() DfileInputU(f))
    End Sub

End Class
