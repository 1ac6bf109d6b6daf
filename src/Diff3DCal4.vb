' Runs a three-dimensional finite-element diffusion (concentration) analysis on 20-node
' isoparametric elements, either steady or time-stepped, and writes node concentrations and their
' extremes to a result file. The form's Load handler drives the whole run: it ranks nodes along
' the X, Y or Z axis to narrow the matrix band, merges the constraint lists, sizes a symmetric
' band matrix, adds surface flux and transfer terms, assembles element matrices by 3×3×3 Gauss
' integration, imposes fixed concentrations and solves by band Gaussian elimination. Kcomp gives
' each node's rank in the equation ordering, so it must be final before any routine that indexes
' Tu, Tf or Tk. In unsteady runs the stored matrices Rkc and Rmc and the load Fc are recombined
' every step, the step size adapts to the concentration change, and everything is reassembled when
' diffusivity depends on concentration or the boundary-condition step changes.
Option Strict Off
Option Explicit On 
Imports VB = Microsoft.VisualBasic
Imports System.Math
Imports System.IO

Public Class Diff3DCal4
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Result-file writer opened by ResFile1U; most later routines write to it, and the fatal-error
    ''' exits in JacobElem and MemorySet close it before ending the program.
    ''' </summary>
    Dim SwK As StreamWriter
    ''' <summary>
    ''' Total count of fixed-concentration entries: point conditions plus eight face nodes for each
    ''' constrained surface, as counted in InitialSet1.
    ''' </summary>
    Dim Nbound As Integer
    ''' <summary>
    ''' Progress-bar range: Fw2 stays at 100 while Fw1 moves forward by one output interval's share
    ''' each time an output time is reached.
    ''' </summary>
    Dim Fw1 As Single, Fw2 As Single

    '（クラス変数）
    '---- 境界条件（拘束）
    Dim KConcRange(2) As Integer            '最小・最大濃度を与えた節点番号
    ''' <summary>
    ''' Holds original node numbers; the time loop turns each one into an equation row through Kcomp
    ''' before calling RestCond.
    ''' </summary>
    Dim Nrest() As Integer                  '境界条件数（１＋２，３次元並べ）
    '---- 要素マトリックス
    Dim CE(20) As Double                    '要素節点濃度（仮変数）
    ''' <summary>
    ''' Concentration interpolated at each Gauss point of the current element (27 with three points
    ''' per axis); JacobElem fills it and ElemMatrix reads it back to choose the diffusion
    ''' coefficient.
    ''' </summary>
    Dim CG(27) As Double                    '要素内の濃度（ガウス点上）
    ''' <summary>
    ''' Indexed (constraint, boundary-condition step); the time loop reads the column for the
    ''' current istep.
    ''' </summary>
    Dim ConcFix(,) As Double                '拘束条件下の濃度）
    Dim ConcRange(2) As Single              '最小・最大濃度
    ''' <summary>
    ''' Only the upper triangle (column ≥ row) is filled by ElemMatrix, and Store reads only that
    ''' triangle.
    ''' </summary>
    Dim Ek(20, 20) As Double                'マトリックス
    ''' <summary>
    ''' Load vector made of the flux and transfer terms alone, saved before element assembly so that
    ''' each unsteady step can rebuild its right-hand side from it.
    ''' </summary>
    Dim Fc() As Double                      '係数（拡散方程式）
    Dim Em(20, 20) As Double                'マトリックス
    Dim Qq(20) As Double                    '項（拡散方程式）
    ''' <summary>
    ''' Global diffusion-plus-transfer matrix in the same upper band layout as Tk: Rkc(i, k) is the
    ''' entry at row i, column i + k - 1.
    ''' </summary>
    Dim Rkc(,) As Double                    '全体マトリックス
    ''' <summary>
    ''' Global mass matrix in upper band layout, filled only in unsteady runs.
    ''' </summary>
    Dim Rmc(,) As Double                    '全体マトリックス
    Dim Rkr(,) As Double                    '縮小マトリックス
    Dim Fr() As Double                      '項
    '---- その他
    Dim TConcRange(2) As Single             '最低・最高濃度の発生時間
    ''' <summary>
    ''' Right-hand side of the current system; Solver1 overwrites it during elimination, so it is
    ''' rebuilt before every solve.
    ''' </summary>
    Dim Tf() As Double                      '項
    ''' <summary>
    ''' Working band matrix: Tk(i, 1) is the diagonal of row i and Tk(i, k) the entry at column i +
    ''' k - 1; the lower triangle is never stored and is read by symmetry.
    ''' </summary>
    Dim Tk(,) As Double                     '係数
    ''' <summary>
    ''' Concentrations at the last step-size check; DconcCalc compares Tu against them.
    ''' </summary>
    Dim TUx() As Double                     '前時間濃度
    ''' <summary>
    ''' Current pivot row divided by its diagonal, rebuilt for each row in Solver1; sized to the
    ''' band width in the Load handler.
    ''' </summary>
    Dim Ua() As Double                      '係数

    ''' <summary>
    ''' Scans every pair of nodes in every element and keeps the largest difference of their Kcomp
    ''' ranks, so it is only meaningful after Kcomp is final. nverst is assigned only when KindElem
    ''' is 0.
    ''' </summary>
    Private Sub BandWidth(ByRef mb As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】バンド幅の算定（最大値）
        ' 【引数】mb   （O) バンド幅
        '--------------------------------------------------------------------------------
        Dim k As Integer     '要素番号   
        Dim i As Integer     '節点番号
        Dim m As Integer     '係数
        Dim ke As Integer    '添え字
        Dim m1 As Integer
        Dim m2 As Integer
        Dim ind1 As Integer
        Dim ind2 As Integer
        Dim nverst As Integer

        If KindElem = 0 Then nverst = 20      '構成節点最大数

        '-- 全体バンド幅の最大幅を求める
        mb = 0
        For k = 1 To Nelem
            For m1 = 1 To nverst - 1
                ind1 = NNelem(k, m1)
                For m2 = m1 + 1 To nverst
                    ind2 = NNelem(k, m2)
                    ke = Abs(Kcomp(ind1) - Kcomp(ind2))
                    If ke > mb Then mb = ke
                Next m2
            Next m1
        Next k
        ' Adds one for the diagonal column and scales by the unknowns per node; for example a
        ' largest rank gap of 4 with Ndim 1 gives 5 band columns, which is what Store's column
        ' index ke2 - ke1 + 1 needs.
        mb = Ndim * (mb + 1)
    End Sub

    ''' <summary>
    ''' Copies the coordinates into the work arrays (arrays are reference types, so the caller sees
    ''' these writes despite ByVal), then snaps Xdata, Ydata and Zdata to a grid of one millionth of
    ''' the largest absolute coordinate. Nodes meant to lie on one plane then compare exactly equal
    ''' in ShellSort and MiniSort; PnumImproveNew puts the saved values back afterwards.
    ''' </summary>
    Private Sub AxisValueTreat(ByVal xwork() As Single, ByVal ywork() As Single, ByVal zwork() As Single)
        '--------------------------------------------------------------------------------
        ' 【機能】座標値を保存し、並べ替え用に座標を丸める（同一平面の節点を同じ値にする）
        ' 【引数】xwork, ywork, zwork  （ /O) 元の座標値
        '--------------------------------------------------------------------------------
        Dim i As Integer
        Dim rmax As Double

        rmax = 0
        For i = 1 To Npoint
            xwork(i) = Xdata(i) : ywork(i) = Ydata(i) : zwork(i) = Zdata(i)
            rmax = Max(rmax, Max(Abs(Xdata(i)), Max(Abs(Ydata(i)), Abs(Zdata(i)))))
        Next i
        ' With every coordinate zero there is nothing to scale and the grid step below would be
        ' zero.
        If rmax = 0 Then Exit Sub
        ' Example: a largest coordinate of 2.0 gives a step of 2E-6, so 0.5000013 becomes 0.500002
        ' and 0.4999995 becomes 0.5.
        rmax = rmax * 0.000001
        For i = 1 To Npoint
            Xdata(i) = Round(Xdata(i) / rmax) * rmax
            Ydata(i) = Round(Ydata(i) / rmax) * rmax
            Zdata(i) = Round(Zdata(i) / rmax) * rmax
        Next i
    End Sub

    ''' <summary>
    ''' Same measure as BandWidth, but for a trial ranking passed in as order and with the 20
    ''' element nodes fixed, so PnumImproveNew can compare candidate orderings before Kcomp is
    ''' settled.
    ''' </summary>
    Private Sub BandWidth2(ByRef mb As Integer, ByVal order() As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】節点の計算順位 order によるバンド幅
        ' 【引数】mb     （O) バンド幅
        '         order  （I ) 節点番号に対する計算順位
        '--------------------------------------------------------------------------------
        Dim k, m1, m2, ke As Integer

        mb = 0
        For k = 1 To Nelem
            For m1 = 1 To 19
                For m2 = m1 + 1 To 20
                    ke = Abs(order(NNelem(k, m1)) - order(NNelem(k, m2)))
                    If ke > mb Then mb = ke
                Next m2
            Next m1
        Next k
        ' Uses the same diagonal-plus-one and per-node scaling as BandWidth, so the widths from
        ' both routines can be compared directly.
        mb = Ndim * (mb + 1)
    End Sub

    ''' <summary>
    ''' Tries ranking the nodes by X, then Y, then Z, and keeps whichever ordering gives the
    ''' smallest band width. The ranking passed in through Kcomp is kept unless a sort is strictly
    ''' narrower, and on a tie the earlier axis wins. It leaves the winner in Kcomp, its inverse in
    ''' KRcomp, and the unrounded coordinates back in place.
    ''' </summary>
    Private Sub PnumImproveNew(ByRef bandw As Integer, ByVal bandw1 As Integer, _
                               ByVal xwork() As Single, ByVal ywork() As Single, ByVal zwork() As Single)
        '--------------------------------------------------------------------------------
        ' 【機能】X, Y, Z 座標順の節点並べ替えのうちバンド幅が最小のものを Kcomp, KRcomp とする
        ' 【引数】bandw  （O) 並べ替え後のバンド幅
        '         bandw1 （I ) 並べ替え前のバンド幅
        '         xwork, ywork, zwork  （I ) 元の座標値
        '--------------------------------------------------------------------------------
        Dim i, kind, mb As Integer
        ' Holds the best ranking found so far, because each ShellSort call overwrites Kcomp.
        Dim best(Npoint) As Integer

        bandw = bandw1
        For i = 1 To Npoint
            best(i) = Kcomp(i)
        Next i
        For kind = 1 To 3
            ' Sorting uses the rounded coordinates from AxisValueTreat, so nodes on one plane tie
            ' and MiniSort orders them by node number.
            Call ShellSort(kind)
            Call BandWidth2(mb, Kcomp)
            If mb < bandw Then
                bandw = mb
                For i = 1 To Npoint
                    best(i) = Kcomp(i)
                Next i
            End If
        Next kind
        For i = 1 To Npoint
            Kcomp(i) = best(i)
            ' KRcomp is the inverse of Kcomp: it maps a rank back to its node number.
            KRcomp(best(i)) = i
            ' Restores the coordinates saved before rounding, so element geometry is computed from
            ' the exact input values.
            Xdata(i) = xwork(i) : Ydata(i) = ywork(i) : Zdata(i) = zwork(i)
        Next i
        ' Logs both widths to the result file, so ResFile1U must already have opened SwK.
        SwK.WriteLine("節点並べ替え前のバンド幅," & Str(bandw1) & ",並べ替え後のバンド幅," & Str(bandw))
    End Sub

    ''' <summary>
    ''' Dumps the current element matrix Ek to a text file in the input directory, each row split
    ''' over two lines of ten values, and then reaches Stop, which suspends execution when a
    ''' debugger is attached.
    ''' </summary>
    Private Sub Debug1(ByVal ie As Integer)
        '--------------------------------------------------------------------------------
        '【機能】デバッグデータファイルを出力する（ベクトル変数値）
        '【引数】ie      (INT:I ) 要素番号
        '  【特殊】デバッグ用に使う
        '--------------------------------------------------------------------------------
        Dim irec As Integer
        Dim fn As String, buf As String, i As Integer, j As Integer
        Dim sw As Integer

        sw = FreeFile()
        fn = DirOpen & "\Th3DCal4debug1.dat"
        FileOpen(sw, fn, OpenMode.Output)       'データファイルをオープン

        buf = "要素マトリックスデータ"
        WriteLine(sw, buf)

        buf = "要素" & Str(ie)
        WriteLine(sw, buf)

        For i = 1 To 20
            buf = "行" & Str(i)
            WriteLine(sw, buf)
            buf = Str(Ek(i, 1))
            For j = 2 To 10
                buf = buf & "," & Str(Ek(i, j))
            Next j
            PrintLine(sw, buf)
            buf = Str(Ek(i, 11))
            For j = 12 To 20
                buf = buf & "," & Str(Ek(i, j))
            Next j
            PrintLine(sw, buf)
        Next i

        FileClose(sw)
        Stop
    End Sub

    ''' <summary>
    ''' Dumps mb band columns of Tk and the right-hand side Tf for rows 1 to Npoint to a text file,
    ''' then reaches Stop.
    ''' </summary>
    Private Sub Debug2(ByVal mb As Integer)
        '--------------------------------------------------------------------------------
        '【機能】デバッグデータファイルを出力する（マトリックスデータ）
        '【引数】mb      (INT:I ) バンド幅
        '  【特殊】デバッグ用に使う
        '--------------------------------------------------------------------------------
        Dim irec As Integer
        Dim fn As String, buf As String, i As Integer, j As Integer
        Dim sw As Integer

        sw = FreeFile()
        fn = DirOpen & "\Th3DCal4debug2.dat"
        FileOpen(sw, fn, OpenMode.Output)       'データファイルをオープン

        buf = "バンドマトリックスデータ"
        WriteLine(sw, buf)

        For i = 1 To Npoint
            buf = "行" & Str(i)
            WriteLine(sw, buf)
            buf = Str(Tk(i, 1))
            For j = 2 To mb
                buf = buf & "," & Str(Tk(i, j))
            Next j
            PrintLine(sw, buf)
            WriteLine(sw, "  右辺", Str(Tf(i)))
        Next i

        FileClose(sw)
        Stop
    End Sub

    ''' <summary>
    ''' Dumps Tu for rows 1 to Npoint to a text file, then reaches Stop.
    ''' </summary>
    Private Sub Debug3()
        '--------------------------------------------------------------------------------
        '【機能】デバッグデータファイルを出力する（解データ）
        '  【特殊】デバッグ用に使う
        '--------------------------------------------------------------------------------
        Dim irec As Integer
        Dim fn As String, buf As String, i As Integer, j As Integer
        Dim sw As Integer

        sw = FreeFile()
        fn = DirOpen & "\Th3DCal4debug3.dat"
        FileOpen(sw, fn, OpenMode.Output)       'データファイルをオープン

        buf = "解データ"
        WriteLine(sw, buf)

        For i = 1 To Npoint
            WriteLine(sw, i, Str(Tu(i)))
        Next i

        FileClose(sw)
        Stop
    End Sub

    ''' <summary>
    ''' Returns the largest absolute change between Tu and the saved TUx over all Nall unknowns, or
    ''' zero when nothing changed; the time loop compares it with DconcMax to decide whether the
    ''' step may double.
    ''' </summary>
    Private Sub DconcCalc(ByRef dconcx As Double)
        '--------------------------------------------------------------------------------
        ' 【機能】濃度の時系列変化を計算する
        ' 【戻値】dconcx  （O) 濃度変化割合（１時間メッシュ毎）
        '--------------------------------------------------------------------------------
        Dim i As Integer     '節点番号
        Dim dconc As Double

        dconcx = 0        '濃度変化割合
        For i = 1 To Nall
            dconc = Abs(Tu(i) - TUx(i))
            If dconc > dconcx Then dconcx = dconc
        Next i
    End Sub

    ''' <summary>
    ''' Builds the upper triangles of the element diffusion matrix Ek and, in unsteady runs, the
    ''' mass matrix Em by 3-D Gauss integration, then fills NPrefer with each local variable's
    ''' global equation row for Store. Diffusivity is evaluated at each Gauss point from the current
    ''' Tu, so calling this after a solve picks up concentration dependence.
    ''' </summary>
    Private Sub ElemMatrix(ByVal ie As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】要素マトリックスを求める
        ' 【引数】ie     （I ) 要素番号  
        '--------------------------------------------------------------------------------
        Dim i As Integer          '
        Dim i1 As Integer         '
        Dim ke As Integer         '要素番号
        Dim k1 As Integer         '要素節点並び替え係数
        Dim k2 As Integer         '
        Dim jj As Integer         '（係数）
        Dim l As Integer          '（k1 + jj -1)
        Dim nd As Integer         'ベクトル変数の数（Nvar/Ndim)
        Dim nverst As Integer     '構成節点最大数
        Dim j As Integer          '材料マトリックス数
        Dim ghi As Double
        Dim diff As Double        '
        Dim mc As Double        '
        Dim detjac As Double    'Ｊ−１の行列式
        Dim dgs As Double       '
        Dim ugs As Double       '
        Dim vgs As Double       '
        Dim wgs As Double       '
        Dim igs As Integer      '
        Dim jgs As Integer      '
        Dim kgs As Integer      '
        Dim numg As Integer     'ガウス点番号

        '-- 要素節点座標データの設定、仮変数の設定
        If KindElem = 0 Then nverst = 20      '構成節点最大数
        For k1 = 1 To nverst
            ke = NNelem(ie, k1)
            XE(k1) = Xdata(ke)
            YE(k1) = Ydata(ke)
            ZE(k1) = Zdata(ke)
            ' Tu is stored by equation rank, so the node's value is fetched through Kcomp.
            CE(k1) = Tu(Kcomp(ke))
        Next k1

        '-- 係数にゼロを代入する
        For i = 1 To Nvar
            ' Only j ≥ i is cleared and later summed; the lower triangle is never read.
            For j = i To Nvar
                Ek(i, j) = 0
                If Mstat > 0 Then Em(i, j) = 0
            Next j
        Next i

        '-- 材料番号の設定
        j = NumMat(ie)

        '-- 濃度場の係数をガウス積分により計算する
        If KindElem = 0 Then    ' （20節点アイソパラメトリック要素）
            ' numg counts Gauss points from 1 to Ngaus cubed in igs, jgs, kgs order, matching the
            ' CG index that JacobElem writes.
            numg = 0
            For igs = 1 To Ngaus
                ugs = PosGaus(igs)
                For jgs = 1 To Ngaus
                    vgs = PosGaus(jgs)
                    For kgs = 1 To Ngaus
                        numg = numg + 1
                        wgs = PosGaus(kgs)
                        '（形状関数、その微分値の計算）
                        ShapeFunc(1, ugs, vgs, wgs)
                        '（ヤコビアン行列、その行列式、逆行列の計算）
                        JacobElem(ie, numg, detjac)
                        ' Integration weight of this point: Jacobian determinant times the three
                        ' one-dimensional Gauss weights.
                        dgs = detjac * WeightG(igs) * WeightG(jgs) * WeightG(kgs)
                        ghi = CG(numg)
                        '（拡散係数の計算）
                        StateCalc(j, ghi, diff)
                        For i = 1 To Nvar
                            For i1 = i To Nvar
                                '（ラプラス項）
                                mc = Dx(i) * Dx(i1) + Dy(i) * Dy(i1) + Dz(i) * Dz(i1)
                                ' Diffusion term D (∇Ni · ∇Nj) weighted for this point.
                                Ek(i, i1) = Ek(i, i1) + diff * mc * dgs
                                '（濃度に関する項）
                                If Mstat > 0 Then
                                    ' Mass term Ni Nj, needed only when time derivatives are
                                    ' present.
                                    Em(i, i1) = Em(i, i1) + Shape(i) * Shape(i1) * dgs
                                End If
                            Next i1
                        Next i
                    Next kgs
                Next jgs
            Next igs

        End If

        '-- マトリックス係数の節点番号順の決定
        i1 = 0
        For k1 = 1 To nverst
            ke = NNelem(ie, k1)
            ' A node's equation rows start at Ndim*(rank - 1) + 1; for example rank 7 gives row 7
            ' with Ndim 1, and rows 13 and 14 with Ndim 2.
            k2 = Ndim * (Kcomp(ke) - 1)
            For jj = 1 To Ndim
                i1 = i1 + 1    '（k1 + jj -1)
                k2 = k2 + 1    '（k1 + jj -1)
                NPrefer(i1) = k2
            Next jj
        Next k1

    End Sub

    ''' <summary>
    ''' Integrates a prescribed normal flux over each flux face and subtracts it from Tf at that
    ''' face's eight nodes, using the flux value for boundary-condition step istep. Needs Tf
    ''' allocated and Kcomp final; the Load handler calls it before HeatTrans and before the loads
    ''' are saved into Fc.
    ''' </summary>
    Private Sub HeatFluxSet(ByVal istep As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】指定フラックスの場合における流れを計算する
        ' 【引数】istep  （I ) ステップ番号
        '--------------------------------------------------------------------------------
        Dim i As Integer              '
        Dim ie As Integer             '要素番号
        Dim k As Integer              '節点番号
        Dim k1 As Integer             '要素節点並び替え係数
        Dim ke As Integer             '
        Dim k2 As Integer             '
        Dim k3 As Integer             '
        Dim jj As Integer             '
        Dim l As Integer              '
        Dim l1 As Integer             '
        Dim l2 As Integer             '
        Dim i3 As Integer             '（l - l1 + 1)
        Dim face As Integer           '要素面番号
        Dim nverst As Integer         '要素構成点数
        Dim jp(8) As Integer          '節点順序（要素節点面）
        Dim angl(3) As Double         '面内座標
        Dim igs As Integer            '
        Dim jgs As Integer            '
        Dim dgs As Double             '
        Dim rsign As Double           '
        Dim detjac1 As Double         'Ｊ−１の行列式
        Dim detjac As Double          'Ｊ−１の行列式
        Dim ke1 As Integer            '
        Dim ns As Integer             '節点順序
        Dim rs As Integer             '方向指標
        Dim shapen As Double          '形状関数
        Dim ugs As Single             '
        Dim vgs As Single             '
        Dim wgs As Single             '
        Dim sn As Double              '法線方向
        Dim ks1 As Integer            '
        Dim ks2 As Integer            '
        Dim ks3 As Integer            '

        If KindElem = 0 Then nverst = 20      '構成節点最大数

        '-- 各指定面で繰り返すループ
        For i = 1 To Nflux

            '-- フラックス指定面情報を出す
            ie = KsurfFlux(i, 1)
            face = KsurfFlux(i, 2)         '面番号
            If KindElem = 0 Then       ' （20節点アイソパラメトリック要素）
                ' SurfaceCond returns the orientation index rs, the eight local node positions of
                ' the face in jp, and fixes the face's normal coordinate in angl.
                Call SurfaceCond(face, rs, jp, angl)
            End If

            '-- 指定面の座標データの設定
            For k1 = 1 To nverst
                ke = NNelem(ie, k1)
                XE(k1) = Xdata(ke)
                YE(k1) = Ydata(ke)
                ZE(k1) = Zdata(ke)
            Next k1

            '-- フラックスの規格化
            sn = Pnorm(i, istep)

            '-- 流れを計算する
            If KindElem = 0 Then       ' （20節点アイソパラメトリック要素）
                '--空間座標の設定
                Select Case rs
                    ' rs selects which two natural coordinates vary over the face (ks1, ks2) and
                    ' which one stays at its face value (ks3); for example rs 2 integrates over
                    ' the first and third coordinates with the second held.
                    Case 1
                        ks1 = 1 : ks2 = 2 : ks3 = 3
                    Case 2
                        ks1 = 1 : ks2 = 3 : ks3 = 2
                    Case 3
                        ks1 = 2 : ks2 = 3 : ks3 = 1
                End Select
                '- ガウス求積
                l = 0
                For igs = 1 To Ngaus
                    angl(ks1) = PosGaus(igs)
                    For jgs = 1 To Ngaus
                        angl(ks2) = PosGaus(jgs)
                        ' l numbers the face Gauss points from 1 to Ngaus squared.
                        l = l + 1      '(l - l1 + 1)
                        '（形状関数、その微分値の計算）
                        Call ShapeFunc(1, angl(1), angl(2), angl(3))
                        '（ヤコビアン行列、その逆行列の計算）
                        Call JacobElem2(ie, l, detjac1, jp)
                        '（面積分）
                        detjac = 0.0
                        For k = 1 To 3
                            ' Column ks3 of the adjugate in RinvJ is the cross product of the two
                            ' Jacobian rows along the face, so its length is the local area scale
                            ' of the face.
                            shapen = RinvJ(k, ks3)
                            detjac = detjac + shapen * shapen
                        Next k
                        detjac = Sqrt(detjac) * WeightG(igs) * WeightG(jgs)
                        For ns = 1 To 8
                            k1 = jp(ns)
                            ke = Kcomp(NNelem(ie, k1))
                            ' Subtracts the flux share of each face node; a positive sn lowers the
                            ' right-hand side at those nodes.
                            Tf(ke) = Tf(ke) - sn * Shape(k1) * detjac
                        Next ns
                    Next jgs
                Next igs
            End If

        Next i
    End Sub

    ''' <summary>
    ''' Adds a surface transfer (exchange) condition on each listed face: alpha times the outside
    ''' concentration times Ni goes into Tf, and alpha Ni Nj goes into the upper band of Tk, using
    ''' the values for step istep. Because it writes into Tk, it must run after MemorySet and before
    ''' element assembly; in unsteady runs the Load handler then copies Tk into Rkc.
    ''' </summary>
    Private Sub HeatTrans(ByVal istep As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】伝達面での流れを加える
        ' 【引数】istep  （I ) ステップ番号
        '--------------------------------------------------------------------------------
        Dim i As Integer              '
        Dim ie As Integer             '要素番号
        Dim k As Integer              '節点番号
        Dim ke As Integer             '
        Dim k1 As Integer             '要素節点並び替え係数
        Dim k2 As Integer             '
        Dim k3 As Integer             '
        Dim kb As Integer             '
        Dim kt As Integer             '
        Dim l As Integer              '
        Dim l1 As Integer             '
        Dim l2 As Integer             '
        Dim i3 As Integer             '（l - l1 + 1)
        Dim face As Integer           '要素面番号
        Dim nverst As Integer         '要素構成点数
        Dim jp(8) As Integer          '節点順序（要素節点面）
        Dim angl(3) As Double         '面内座標
        Dim igs As Integer            '
        Dim jgs As Integer            '
        Dim dgs As Double             '
        Dim rsign As Double           '
        Dim detjac1 As Double         'Ｊ−１の行列式
        Dim detjac As Double          'Ｊ−１の行列式
        Dim ke1 As Integer            '
        Dim ns As Integer             '節点順序
        Dim rs As Integer             '方向指標
        Dim shapen As Double          '形状関数
        Dim shapen1 As Double         '
        Dim alp As Double             '
        Dim alphac As Double          '
        Dim concinf As Double         '
        Dim alpconc As Double         '
        Dim alpconc1 As Double        '
        Dim ugs As Single             '
        Dim vgs As Single             '
        Dim wgs As Single             '
        Dim ks1 As Integer            '
        Dim ks2 As Integer            '
        Dim ks3 As Integer            '

        If KindElem = 0 Then nverst = 20      '構成節点最大数

        '-- 各指定面で繰り返すループ
        For i = 1 To Namb

            '-- 伝達面情報を出す
            ie = KsurfAmb(i, 1)
            face = KsurfAmb(i, 2)         '面番号
            If KindElem = 0 Then       ' （20節点アイソパラメトリック要素）
                Call SurfaceCond(face, rs, jp, angl)
            End If

            '-- 指定面の座標データの設定
            For k1 = 1 To nverst
                ke = NNelem(ie, k1)
                XE(k1) = Xdata(ke)
                YE(k1) = Ydata(ke)
                ZE(k1) = Zdata(ke)
            Next k1

            '-- 伝達率と外部濃度を読み取る
            alphac = Alpha(i, istep)
            ' Both values are read for the given boundary-condition step, so a rebuild after a
            ' step change picks up new ones.
            concinf = ConcAmb(i, istep)       '外部濃度

            '-- 流れを計算する
            If KindElem = 0 Then       ' （20節点アイソパラメトリック要素）
                '--空間座標の設定
                Select Case rs
                    Case 1
                        ks1 = 1 : ks2 = 2 : ks3 = 3
                    Case 2
                        ks1 = 1 : ks2 = 3 : ks3 = 2
                    Case 3
                        ks1 = 2 : ks2 = 3 : ks3 = 1
                End Select
                '- ガウス求積
                l = 0
                For igs = 1 To Ngaus
                    angl(ks1) = PosGaus(igs)
                    For jgs = 1 To Ngaus
                        angl(ks2) = PosGaus(jgs)
                        l = l + 1      '(l - l1 + 1)
                        '（形状関数、その微分値の計算）
                        Call ShapeFunc(1, angl(1), angl(2), angl(3))
                        '（ヤコビアン行列、その逆行列の計算）
                        Call JacobElem2(ie, l, detjac1, jp)
                        '（面積分）
                        detjac = 0.0
                        For k = 1 To 3
                            shapen = RinvJ(k, ks3)
                            detjac = detjac + shapen * shapen
                        Next k
                        detjac = Sqrt(detjac) * WeightG(igs) * WeightG(jgs)
                        '- 係数の代入
                        alp = alphac * detjac
                        alpconc = alp * concinf
                        '（外部流入による項（右辺）をベクトルに加える）
                        For ns = 1 To 8
                            k1 = jp(ns)
                            ke = Kcomp(NNelem(ie, k1))
                            Tf(ke) = Tf(ke) + alpconc * Shape(k1)
                        Next ns
                        '（直接マトリックスをマトリックスに加える）
                        For ns = 1 To 8
                            k1 = jp(ns)
                            kb = Kcomp(NNelem(ie, k1))
                            ' k2 starts at ns, so each unordered pair of face nodes is added once
                            ' and the diagonal pair comes in when k2 = ns.
                            For k2 = ns To 8
                                ke1 = kb
                                kt = Kcomp(NNelem(ie, jp(k2)))
                                ' Swapped so the smaller row comes first and the entry lands in
                                ' the stored upper band.
                                If ke1 > kt Then
                                    k3 = ke1
                                    ke1 = kt
                                    kt = k3
                                End If
                                alpconc1 = alp * Shape(k1) * Shape(jp(k2))
                                ' Column kt - ke1 + 1: for example rows 12 and 15 go to Tk(12, 4).
                                Tk(ke1, kt - ke1 + 1) = Tk(ke1, kt - ke1 + 1) + alpconc1
                            Next k2
                        Next ns
                    Next jgs
                Next igs
            End If

        Next i
    End Sub
    ''' <summary>
    ''' Sets the element variable count, allocates the solution and right-hand-side vectors, merges
    ''' point and surface constraints into Nrest and ConcFix, loads the initial concentrations and
    ''' sets the Gauss points. It reads Kcomp, so it must run after PnumImproveNew.
    ''' </summary>
    Private Sub InitialSet1()
        '--------------------------------------------------------------------------------
        ' 【機能】配列変数の設定１
        '--------------------------------------------------------------------------------
        Dim i As Integer     '添字
        Dim j As Integer     '添字
        Dim nverst As Integer   '構成節点数
        Dim i1 As Integer
        Dim i2 As Integer
        Dim i3 As Integer
        Dim i4 As Integer
        Dim face As Integer
        Dim iv() As Integer

        '-- 体積データの場合は節点数を増やす
        If KindElem = 0 Then        ' （20節点アイソパラメトリック要素）
            ' Here nverst counts the eight nodes of one element face, used for surface
            ' constraints.
            nverst = 8              'ベクトル変数の最大数
            Nvar = 20
        End If

        '-- 変数の数、節点順序（要素）、配列の確保
        Nall = Ndim * Npoint            '全体の未知変数数
        ReDim NPrefer(Nvar)             '（要素）
        ReDim Tf(Nall)                  '解ベクトル
        ReDim Tu(Nall)                  '解ベクトル

        '-- 境界条件の数、節点番号、濃度のベクトル値
        Nbound = NboundP                '点境界条件の数
        If NboundS > 0 Then             '面境界条件の数
            ' Each constrained face adds eight node entries; a node shared by two faces appears
            ' twice and is constrained again with the later value.
            Nbound = Nbound + nverst * NboundS
        End If

        '（点・面境界を合わせた境界条件の設定）
        If Nbound > 0 Then
            ' The merged list holds point conditions first, then the faces in order, with ConcFix
            ' values per boundary-condition step.
            ReDim Nrest(Nbound)
            ReDim ConcFix(Nbound, Nstep)
            i3 = 0
            '（節点境界条件）
            If NboundP > 0 Then
                For i1 = 1 To NboundP
                    i3 = i3 + 1
                    Nrest(i3) = NrestP(i1)
                    For i2 = 1 To Nstep
                        ConcFix(i3, i2) = ConcFixP(i1, i2)
                    Next i2
                Next i1
            End If
            '（面境界条件）
            If NboundS > 0 Then
                ReDim iv(8)
                For i1 = 1 To NboundS
                    i = KsurfRest(i1, 1)
                    face = KsurfRest(i1, 2)
                    If KindElem = 0 Then    ' （20節点アイソパラメトリック要素）
                        ' SurfaceSet returns the node numbers of the face's eight nodes in iv.
                        Call SurfaceSet(i, face, iv)
                    End If
                    For i2 = 1 To nverst
                        i3 = i3 + 1
                        Nrest(i3) = iv(i2)
                        For i4 = 1 To Nstep
                            ConcFix(i3, i4) = ConcFixS(i1, i4)
                        Next i4
                    Next i2
                Next i1
            End If
        End If

        '-- 初期設定
        If InitData > 0 Then
            For i = 1 To Npoint
                ' Tu is indexed by equation rank, hence Kcomp(i); without initial data Tu keeps
                ' the zeros from ReDim.
                Tu(Kcomp(i)) = ConcInit(i)
            Next i
        End If

        '-- 定常以外の場合は前時間濃度を設定する
        If Mstat > 0 Then
            ReDim Fc(Nall)
            ReDim TUx(Nall)
            For i = 1 To Nall
                ' The starting concentrations become the first baseline for DconcCalc.
                TUx(i) = Tu(i)
            Next i
        End If

        '-- 積分点座標
        PosGaus(3) = 0.7745967
        PosGaus(1) = -PosGaus(3) : PosGaus(2) = 0.0
        WeightG(1) = 0.5555556 : WeightG(3) = WeightG(1) : WeightG(2) = 0.8888889

    End Sub

    ''' <summary>
    ''' At one Gauss point, interpolates the element concentration into CG(numg), forms the Jacobian
    ''' RJmat from the natural derivatives Ds, Dt, Du and the element coordinates, keeps its
    ''' adjugate in RinvJ, and turns the natural derivatives into global derivatives Dx, Dy, Dz.
    ''' ShapeFunc must already have run for the same point, and CE, XE, YE, ZE must hold the
    ''' element's values.
    ''' </summary>
    Private Sub JacobElem(ByVal ie As Integer, ByVal numg As Integer, ByRef dj As Double)
        '--------------------------------------------------------------------------------
        ' 【機能】Ｊ−１行列、逆行列を求める
        ' 【引数】ie     （I ) 要素番号  
        '         numg   （I ) ガウス点番号
        ' 【要素】dj     （O) Ｊ−１の行列式
        '--------------------------------------------------------------------------------
        Dim i As Integer          '
        Dim j As Integer          '
        Dim k1 As Integer         '
        Dim xsup As Double        '
        Dim nverst As Integer     '要素節点数
        Dim ansc As String        '回答
        Dim dm1 As Double
        Dim dm As Double
        Dim dets As Double

        If KindElem = 0 Then
            nverst = 20
        End If

        For i = 1 To 3
            For j = 1 To 3
                RinvJ(i, j) = 0
                RJmat(i, j) = 0
            Next
        Next

        '-- 各マトリックスの値を求める
        ' 要素内の濃度とヤコビマトリックスを求める
        CG(numg) = 0    'ｶﾞｳｽ点の濃度（各要素）
        For k1 = 1 To nverst
            CG(numg) = CG(numg) + CE(k1) * Shape(k1)
            For j = 1 To 3
                Select Case j
                    Case 1
                        xsup = XE(k1)
                    Case 2
                        xsup = YE(k1)
                    Case 3
                        xsup = ZE(k1)
                End Select
                ' Row 1 of the Jacobian holds the derivatives of x, y, z along the first natural
                ' coordinate; rows 2 and 3 the other two.
                RJmat(1, j) = RJmat(1, j) + Ds(k1) * xsup
                RJmat(2, j) = RJmat(2, j) + Dt(k1) * xsup
                RJmat(3, j) = RJmat(3, j) + Du(k1) * xsup
            Next
        Next
        ' RinvJ holds the adjugate (transposed cofactors), so the inverse Jacobian is RinvJ
        ' divided by dj.
        RinvJ(1, 1) = RJmat(2, 2) * RJmat(3, 3) - RJmat(2, 3) * RJmat(3, 2)
        RinvJ(1, 2) = RJmat(1, 3) * RJmat(3, 2) - RJmat(1, 2) * RJmat(3, 3)
        RinvJ(1, 3) = RJmat(1, 2) * RJmat(2, 3) - RJmat(1, 3) * RJmat(2, 2)
        RinvJ(2, 1) = RJmat(2, 3) * RJmat(3, 1) - RJmat(2, 1) * RJmat(3, 3)
        RinvJ(2, 2) = RJmat(1, 1) * RJmat(3, 3) - RJmat(1, 3) * RJmat(3, 1)
        RinvJ(2, 3) = RJmat(1, 3) * RJmat(2, 1) - RJmat(1, 1) * RJmat(2, 3)
        RinvJ(3, 1) = RJmat(2, 1) * RJmat(3, 2) - RJmat(2, 2) * RJmat(3, 1)
        RinvJ(3, 2) = RJmat(1, 2) * RJmat(3, 1) - RJmat(1, 1) * RJmat(3, 2)
        RinvJ(3, 3) = RJmat(1, 1) * RJmat(2, 2) - RJmat(1, 2) * RJmat(2, 1)
        ' Determinant by expansion along the first row of RJmat.
        dm1 = RJmat(1, 1) * RinvJ(1, 1)
        dets = dm1 + RJmat(1, 2) * RinvJ(2, 1)
        dj = dets + RJmat(1, 3) * RinvJ(3, 1)
        ' The result file is closed as it stands, and End terminates the whole application at once.
        If dj <= 0.0 Then           '行列式の値が負の場合は反転している可能性がある
            ansc = "計算実行エラー"
            ansc = "要素" & LTrim(Str(ie)) & "（ガウス点" & LTrim(Str(numg))
            ansc = ansc & "）でヤコビアン体積が負か０になりました。"
            MsgBox(ansc, , "計算実行エラー")
            SwK.Close()
            End
        End If

        '--全体座標（xyz)に関する偏微分項の値（一つの要素一つのガウス点毎）
        For k1 = 1 To nverst
            For j = 1 To 3
                ' Global derivative along axis j: row j of the adjugate times (Ds, Dt, Du),
                ' divided by the determinant, which is the inverse Jacobian applied to the natural
                ' derivatives.
                dm = RinvJ(j, 1) * Ds(k1) + RinvJ(j, 2) * Dt(k1)
                dets = (dm + RinvJ(j, 3) * Du(k1)) / dj
                Select Case j
                    Case 1
                        Dx(k1) = dets
                    Case 2
                        Dy(k1) = dets
                    Case 3
                        Dz(k1) = dets
                End Select
            Next j
        Next k1

    End Sub

    ''' <summary>
    ''' Face form of JacobElem: builds the Jacobian from only the eight face nodes listed in knode
    ''' and stores its adjugate in RinvJ. No determinant is formed here; callers take the area scale
    ''' from a column of RinvJ.
    ''' </summary>
    Private Sub JacobElem2(ByVal ie As Integer, ByVal numg As Integer, _
             ByRef dj As Double, ByVal knode() As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】Ｊ−１行列、逆行列を求める（面）
        ' 【引数】ie     （I ) 要素番号  
        '         numg   （I ) ガウス点番号
        '         knode  （I ) 節点番号
        '--------------------------------------------------------------------------------
        Dim i As Integer          '
        Dim j As Integer          '
        Dim k1 As Integer         '
        Dim xsup As Double        '
        Dim je As Integer         '
        Dim nverst As Integer     '要素節点数
        Dim ansc As String        '回答

        If KindElem = 0 Then
            nverst = 8
        End If

        '-- ヤコビアン Ｊ の初期化
        For i = 1 To 3
            For j = 1 To 3
                RinvJ(i, j) = 0
                RJmat(i, j) = 0
            Next
        Next

        '-- 各マトリックスの値を求める
        For k1 = 1 To nverst
            je = knode(k1)
            For j = 1 To 3
                Select Case j
                    Case 1
                        xsup = XE(je)
                    Case 2
                        xsup = YE(je)
                    Case 3
                        xsup = ZE(je)
                    End Select
                RJmat(1, j) = RJmat(1, j) + Ds(je) * xsup
                RJmat(2, j) = RJmat(2, j) + Dt(je) * xsup
                RJmat(3, j) = RJmat(3, j) + Du(je) * xsup
            Next j
        Next k1
        RinvJ(1, 1) = RJmat(2, 2) * RJmat(3, 3) - RJmat(2, 3) * RJmat(3, 2)
        RinvJ(1, 2) = RJmat(1, 3) * RJmat(3, 2) - RJmat(1, 2) * RJmat(3, 3)
        RinvJ(1, 3) = RJmat(1, 2) * RJmat(2, 3) - RJmat(1, 3) * RJmat(2, 2)
        RinvJ(2, 1) = RJmat(2, 3) * RJmat(3, 1) - RJmat(2, 1) * RJmat(3, 3)
        RinvJ(2, 2) = RJmat(1, 1) * RJmat(3, 3) - RJmat(1, 3) * RJmat(3, 1)
        RinvJ(2, 3) = RJmat(1, 3) * RJmat(2, 1) - RJmat(1, 1) * RJmat(2, 3)
        RinvJ(3, 1) = RJmat(2, 1) * RJmat(3, 2) - RJmat(2, 2) * RJmat(3, 1)
        RinvJ(3, 2) = RJmat(1, 2) * RJmat(3, 1) - RJmat(1, 1) * RJmat(3, 2)
        RinvJ(3, 3) = RJmat(1, 1) * RJmat(2, 2) - RJmat(1, 2) * RJmat(2, 1)

    End Sub

    ''' <summary>
    ''' Estimates the band matrix as 8 bytes per Double times mb times nx with a 5% margin, compares
    ''' it with FreeMemoryGet scaled by 1000, and ends the program with a message when it does not
    ''' fit; otherwise allocates Tk.
    ''' </summary>
    Private Sub MemorySet(ByVal mb As Integer, ByVal nx As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】メモリーの不足を確認し、そしてメモリーの設定
        ' 【引数】mb    （I ) バンド幅
        '         nx    （I ) 節点数
        '--------------------------------------------------------------------------------
        Dim fre As Single
        Dim mem As Single
        Dim messc As String

        '-- メモリーの不足を確認する
        fre = 1000 * FreeMemoryGet() : mem = 8.0 * mb * nx * 1.05
        ' An unsteady run also allocates Rkc and Rmc, two more matrices of the same size.
        If Mstat > 0 Then mem = 3 * mem
        If mem > fre Then
            ' Rounds the estimate up to tenths of 1E9 for the message: 2.34E9 gives Int(23.4) + 1
            ' = 24, shown as 2.4.
            mem = (Int(mem / 100000000) + 1) / 10
            messc = "変数の数が大き過ぎるため、配列変数のメモリーが足りません！"
            messc = messc & vbCrLf & "バンドマトリックス法で必要な空きメモリー容量は約"
            messc = messc & Str(mem) & "ＧＢです。"
            MsgBox(messc, , "メモリー不足")
            SwK.Close()
            End
        End If

        '-- メモリーのセット
        ReDim Tk(nx, mb)

    End Sub

    ''' <summary>
    ''' After the Shell sort, puts node numbers that share an identical coordinate into ascending
    ''' order, so tied nodes always get the same ranking. It finds each run of equal work values and
    ''' exchange-sorts nsort over that run; work itself is left unchanged.
    ''' </summary>
    Private Sub MiniSort(ByRef nsort() As Integer, ByVal work() As Single)
        '--------------------------------------------------------------------------------
        ' 【機能】配列の並べ替え（番号の場合）
        ' 【引数】nsort （I/O) 並び替え配列（Integer)
        '         work  （I/ ) 比較配列（Single)
        '--------------------------------------------------------------------------------
        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim itemp As Integer
        Dim jd1 As Integer
        Dim jd2 As Integer
        Dim work1 As Single

        '-- 重複節点がある場合の小規模順位系列の置換
        i = 1
        ' The body runs at least once and stops when i reaches Npoint; for example work 1, 2, 2,
        ' 2, 5 with nsort 1, 4, 2, 3, 5 finds the run at positions 2 to 4, reorders it to 2, 3, 4,
        ' and resumes at position 5.
        Do
            If work(i) = work(i + 1) Then
                work1 = work(i)
                jd1 = i
                For j = i + 1 To Npoint
                    If work1 = work(j) Then
                        jd2 = j
                    Else
                        Exit For
                    End If
                Next j
                For j = jd1 To jd2 - 1
                    For k = j + 1 To jd2
                        If nsort(j) > nsort(k) Then
                            itemp = nsort(j)
                            nsort(j) = nsort(k)
                            nsort(k) = itemp
                        End If
                    Next k
                Next j
                i = jd2 + 1
            Else
                i = i + 1
            End If
        Loop Until i >= Npoint

    End Sub

    ''' <summary>
    ''' Estimates the remaining wall-clock time by scaling the seconds spent on the last interval
    ''' (timeperi) by the remaining work over the simulated time that interval covered (dtimer), and
    ''' draws the result in PictureBox1.
    ''' </summary>
    Private Sub ReqTime(ByVal rmesh As Single, ByVal rmeshsum As Single, ByVal dtimer As Double, ByVal timeperi As Single)
        '--------------------------------------------------------------------------------
        ' 【機能】残り計算時間を表示する
        ' 【引数】rmesh     （I ) 計算済みメッシュ
        '         rmeshsum  （I ) 合計メッシュ
        '         dtimer    （I ) タイムインターバル
        '         timeperi  （I ) 実行時間（sec)
        '--------------------------------------------------------------------------------
        Dim g As System.Drawing.Graphics = PictureBox1.CreateGraphics
        Dim messaf As String
        Dim timeS As String = ""
        Dim rmeshr As Single
        Dim treq As Single

        ' A negative lap means midnight was crossed, so one day of seconds is added.
        If timeperi < 0 Then timeperi = timeperi + 86400
        rmeshr = rmeshsum - rmesh
        ' With one boundary-condition step, rmesh and rmeshsum count output meshes, so the
        ' remainder is converted to simulated time: 4 of 10 meshes with TimeMax 100 leaves 60, and
        ' with dtimer 5 and timeperi 2 s the estimate is 24 s.
        If Nstep = 1 Then rmeshr = TimeMax * rmeshr / rmeshsum
        treq = timeperi * rmeshr / dtimer
        Call TimConv(timeS, treq)
        messaf = "残り " & timeS
        Dim font1 As New System.Drawing.Font("ＭＳ ゴシック", 9)
        g.Clear(System.Drawing.Color.White)
        g.DrawString(messaf, font1, System.Drawing.Brushes.Black, 1, 1)
        g.Dispose()
        font1.Dispose()
    End Sub

    ''' <summary>
    ''' Creates the result file at Fy, replacing any existing file, and writes the title, the input
    ''' file name and the run-control values for a steady or unsteady run. It has to run first,
    ''' because most other routines write to SwK.
    ''' </summary>
    Private Sub ResFile1U()
        '--------------------------------------------------------------------------------
        ' 【機能】結果ファイルの出力１（解析概要など）
        '--------------------------------------------------------------------------------
        Dim na As String, nb As String, nc As String
        Dim nd As String, buf As String

        '-- ファイルのオープンと書き出し
        SwK = New StreamWriter(Fy)
        SwK.WriteLine("＜＜３次元拡散解析の計算結果＞＞")
        SwK.WriteLine(Title)
        buf = "［入力データファイル］," & Fm
        SwK.WriteLine(buf)

        buf = "解析種類（0:定常、1:非定常）," & Str(Mstat)
        SwK.WriteLine(buf)
        If Mstat > 0 Then
            If Nstep = 1 Then
                na = "計算打切り時間"
                nb = "出力時間メッシュ数"
                buf = na & "," & Str(TimeMax) & "," & nb & "," & Str(Ntime)
                SwK.WriteLine(buf)
            Else
                na = "計算サイクル数"
                nb = "出力サイクル間隔"
                nc = "境界条件のステップ数"
                buf = na & "," & Str(Ncycle) & "," & nb & "," & Str(Idcycle)
                SwK.WriteLine(buf)
                buf = nc & "," & Str(Nstep)
                SwK.WriteLine(buf)
            End If
            na = "計算時間間隔の初期値"
            nb = "    計算１回の濃度変化許容値"
            buf = na & "," & Str(DtimeInit) & "," & nb & "," & Str(DconcMax)
            SwK.WriteLine(buf)
        End If

        SwK.WriteLine("-----------------------------------------------")
    End Sub

    ''' <summary>
    ''' Marks the start of the results and records the band width actually used by the solver.
    ''' </summary>
    Private Sub ResFile2(ByVal mb As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】結果ファイルの出力2（解析概要など）
        ' 【引数】mb    （I ) バンド幅
        '--------------------------------------------------------------------------------
        Dim na As String, buf As String

        SwK.WriteLine("＊＊＊ 計算結果（バンドマトリックス法） ＊＊＊")

        buf = "バンド幅," & Str(mb)
        SwK.WriteLine(buf)
    End Sub

    ''' <summary>
    ''' Writes a time header in unsteady runs, then each node's concentration in original node
    ''' numbering, looked up through Kcomp, while tracking the lowest and highest values with their
    ''' node and time. The extremes are reset on the first call (steady run or TimeNew 0) and
    ''' accumulate across every later call.
    ''' </summary>
    Private Sub ResFile3(ByVal itime As Integer, ByVal icycle As Integer, ByVal istep As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】結果ファイルの出力3（濃度データ）
        ' 【引数】itime   （I ) 出力時間メッシュ番号（非定常解析、ステップ数１の場合）
        '         icycle  （I ) 出力サイクル（非定常解析、ステップ数が複数の場合）
        '         istep   （I ) 出力ステップ番号
        '--------------------------------------------------------------------------------
        Dim na As String, buf As String, iwh As Integer
        Dim i As Integer, ip As Integer, ue As Single

        '-- 書出し
        If Mstat > 0 Then       '非定常の場合
            If Nstep = 1 Then
                na = "＜時間メッシュ番号、時間＞,"
                buf = na & Str(itime) & "," & Str(TimeNew)
            Else
                na = "＜サイクル番号、ステップ番号、時間＞,"
                buf = na & Str(icycle) & "," & Str(istep) & "," & Str(TimeNew)
            End If
            SwK.WriteLine(buf)
        End If

        SwK.WriteLine("＜節点番号、濃度＞")
        iwh = 0
        If Mstat = 0 Or TimeNew = 0 Then iwh = 1
        For i = 1 To Npoint
            ip = Kcomp(i) : ue = Tu(ip)
            buf = Str(i) & ",  " & Str(ue)
            SwK.WriteLine(buf)
            '-- 最低・最高濃度データ
            If iwh > 0 Then
                ' The first node seeds both extremes; because of the ElseIf chain, each later node
                ' can update only one of them.
                KConcRange(1) = 1 : KConcRange(2) = 1
                ConcRange(1) = ue : ConcRange(2) = ue
                TConcRange(1) = 0 : TConcRange(2) = 0
                iwh = 0
            ElseIf ue < ConcRange(1) Then
                KConcRange(1) = i : ConcRange(1) = ue
                TConcRange(1) = TimeNew
            ElseIf ue > ConcRange(2) Then
                KConcRange(2) = i : ConcRange(2) = ue
                TConcRange(2) = TimeNew
            End If
        Next i
    End Sub

    ''' <summary>
    ''' Writes the minimum and maximum rows, padding with Space so the fields start near columns 12,
    ''' 32 and 44, and builds the same text into CalcRes for the final message box.
    ''' </summary>
    Private Sub ResFile4()
        '--------------------------------------------------------------------------------
        ' 【機能】結果ファイルの出力4（最大・最小濃度のデータ）
        '--------------------------------------------------------------------------------
        Dim na As String, buf As String, iwh As Integer
        Dim ma As String
        Dim nb As String
        Dim i As Integer
        ma = "-------------------------------------------------------"
        If Mstat = 0 Then
            na = "変数項目、    値、            節点番号"
        Else
            na = "変数項目、    値、            節点番号、   時間"
        End If
        SwK.WriteLine(ma)
        SwK.WriteLine("＜最低・最高濃度データ＞")
        SwK.WriteLine(na)
        ' CalcRes starts over here, so only this summary reaches the closing message.
        CalcRes = "＜最低・最高濃度データ＞" & Cr & na
        For i = 1 To 2
            Select Case i
                Case 1
                    na = "濃度Min"
                Case 2
                    na = "濃度Max"
            End Select
            na = na & ",  " : nb = Space(12 - Len(na))
            na = na & nb & Str(ConcRange(i)) & ",  " : nb = Space(32 - Len(na))
            If Mstat = 0 Then
                na = na & nb & Str(KConcRange(i))
            Else
                na = na & nb & Str(KConcRange(i)) & ",  "
                nb = Space(44 - Len(na))
                na = na & nb & Str(TConcRange(i))
            End If
            SwK.WriteLine(na)
            CalcRes = CalcRes & Cr & na
        Next i
    End Sub

    ''' <summary>
    ''' Fixes equation k to ub while keeping the band symmetric: each off-diagonal entry in column k
    ''' (rows above, stored as Tk(i, k - i + 1)) and in row k (stored as Tk(k, k0)) is moved to the
    ''' right-hand side times ub and zeroed. The diagonal then becomes 1 and Tf(k) = ub. Must run
    ''' after assembly and before Solver1.
    ''' </summary>
    Private Sub RestCond(ByVal k As Integer, ByVal mb As Integer, ByVal ub As Double)
        '--------------------------------------------------------------------------------
        ' 【機能】強制条件を付加する（マトリックス）
        ' 【引数】k    （I ) 節点方向行列数
        '         mb   （I ) バンド幅
        '         ub   （I ) 拘束値
        '---------------------------------------------------------------------------------
        Dim k1 As Integer
        Dim k2 As Integer
        Dim k0 As Integer
        Dim k3 As Integer
        Dim i As Integer
        Dim i1 As Integer

        '-- 方程式の右辺（Tf()）の付加
        If k > 1 Then
            ' The rows above k that can reach column k start at k - mb + 1; for example k 5 and mb
            ' 3 touch rows 3 and 4 through Tk(3, 3) and Tk(4, 2).
            k3 = k - mb + 1 : If k3 < 1 Then k3 = 1
            For i = k3 To k - 1
                k0 = k - i + 1
                ' With ub zero the moved terms are zero, so only the zeroing is needed.
                If ub <> 0 Then Tf(i) = Tf(i) - Tk(i, k0) * ub
                Tk(i, k0) = 0.0
            Next i
        End If
        If k < Nall Then
            ' The last band column is clipped at the matrix edge: k 9 with Nall 10 and mb 3 keeps
            ' only k0 = 2, the entry at column 10.
            k3 = mb : If k + mb - 1 > Nall Then k3 = Nall - k + 1
            For k0 = 2 To k3
                If ub <> 0 Then
                    i = k - 1 + k0
                    Tf(i) = Tf(i) - Tk(k, k0) * ub
                End If
                Tk(k, k0) = 0.0
            Next k0
        End If
        ' A later constraint on the same row repeats the process and its value replaces this one.
        Tk(k, 1) = 1.0
        Tf(k) = ub

    End Sub

    ''' <summary>
    ''' Sorts node numbers by the chosen coordinate with a gap-halving Shell sort carried in iwork,
    ''' breaks ties with MiniSort, and writes each node's position into Kcomp. Example: X values 3,
    ''' 1, 2 for nodes 1, 2, 3 sort iwork to 2, 3, 1, giving Kcomp(2) = 1, Kcomp(3) = 2, Kcomp(1) =
    ''' 3.
    ''' </summary>
    Private Sub ShellSort(ByVal kind As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】XYZデータの節点の順位を求める（シェルソート法）
        ' 【引数】kind  （I ) 座標の種類（1:X、2:Y、3:Z）  
        ' 【目的】節点の計算順位 Kcomp の値を求める
        ' 【説明】Kcomp の順番が１，２，３のとき、各節点座標値は Zdata(kcomp(1))、
        '                                    Zdata(kcomp(2))、Zdata(kcomp(3) になる
        '--------------------------------------------------------------------------------
        Dim item As Integer     'インデックスのメモリー
        Dim i As Integer        '節点番号
        Dim j As Integer
        Dim itemp As Integer    'インデックステンポラリー
        Dim work1 As Single     '座標値テンポラリー
        Dim ns As Integer       'ｼｪﾙｿｰﾄ必要変数
        Dim iwork(Npoint) As Integer
        Dim work(Npoint) As Single

        Select Case kind
            Case 1              'X-座標
                For i = 1 To Npoint
                    iwork(i) = i
                    work(i) = Xdata(i)
                Next i
            Case 2              'Y-座標
                For i = 1 To Npoint
                    iwork(i) = i
                    work(i) = Ydata(i)
                Next i
            Case 3              'Z-座標
                For i = 1 To Npoint
                    iwork(i) = i
                    work(i) = Zdata(i)
                Next i
        End Select

        '-- 座標の大きさに順序に数値を与えていく
        Do
            ns = Npoint
            Do While ns > 1
                ns \= 2
                For j = ns + 1 To Npoint
                    work1 = work(j) : itemp = iwork(j) : i = j - ns
                    ' The >= test also moves equal values, so tied coordinates can end up in any
                    ' node order until MiniSort puts them back in ascending node numbers.
                    Do While work(i) >= work1
                        work(i + ns) = work(i) : iwork(i + ns) = iwork(i)
                        i = i - ns
                        If i <= 0 Then Exit Do
                    Loop
                    work(i + ns) = work1 : iwork(i + ns) = itemp
                Next
            Loop

            '-- 重複節点がある場合の小規模順位系列の置換
            MiniSort(iwork, work)

            Exit Do

        Loop

        '-- 計算順位の設定
        For i = 1 To Npoint
            Kcomp(iwork(i)) = i
        Next i

    End Sub

    ''' <summary>
    ''' Forward elimination on the symmetric upper band: for each row i it divides the row and Tf(i)
    ''' by the pivot, keeping the divided row in Ua and the Tk row unscaled, and subtracts multiples
    ''' from the following rows, reading each lower-triangle multiplier Tk(i, k) by symmetry. The
    ''' last row is not processed; the Load handler solves it before Solver2.
    ''' </summary>
    Private Sub Solver1(ByVal mb As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】前進消去（１）を行う
        ' 【引数】mb     （I ) バンド幅
        '--------------------------------------------------------------------------------
        Dim ansb As String, messaf As String
        Dim timeS As String
        Dim i As Integer           '
        Dim i2 As Integer          '最終方程式番号
        Dim j As Integer           '方向指標
        Dim k As Integer           '要素内節点数
        Dim jc As Integer          '
        Dim i3 As Integer          '
        Dim ir As Integer          '対象節点
        Dim ke As Integer          '要素番号
        Dim knode As Integer       '
        Dim tk0 As Double          '作業
        Dim icou As Integer        '

        '-- 計算開始表示
        Dim g As System.Drawing.Graphics = PictureBox2.CreateGraphics
        Dim font1 As New System.Drawing.Font("ＭＳ ゴシック", 9)
        Dim brush1 As System.Drawing.Brush
        brush1 = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        timeS = ""
        messaf = "ｿﾙﾊﾞｰ1 計算中   " : Call TimCal(1, timeS) : messaf = messaf & timeS
        g.Clear(System.Drawing.Color.White)
        g.DrawString(messaf, font1, brush1, 1, 1)
        Application.DoEvents()   'Windows処理優先実行

        '-- 前進消去
        icou = 0
        For i = 1 To Nall - 1
            i2 = mb : If i + mb - 1 > Nall Then i2 = Nall - i + 1
            tk0 = Tk(i, 1)
            For j = 2 To i2
                ' Only Ua is divided; the Tk row keeps its unscaled values because Solver2 divides
                ' by Tk(i, 1) later.
                Ua(j) = Tk(i, j) / tk0
            Next j
            Tf(i) = Tf(i) / tk0
            For k = 2 To i2
                tk0 = Tk(i, k)
                If tk0 <> 0 Then
                    ' jc is the row reached by band column k; its band column ir is full column i
                    ' + i3 - 1, the same column Ua(i3) refers to.
                    jc = k + i - 1
                    For i3 = k To i2
                        If Ua(i3) <> 0 Then
                            ir = i3 - k + 1
                            Tk(jc, ir) = Tk(jc, ir) - tk0 * Ua(i3)
                        End If
                    Next i3
                    Tf(jc) = Tf(jc) - tk0 * Tf(i)
                End If
            Next k
            ' Yields to the message loop every thousand rows so the window keeps repainting.
            If icou < 999 Then
                icou = icou + 1
            Else
                Application.DoEvents()   'Windows処理優先実行
                icou = 0
            End If
        Next i

        g.Dispose()
        font1.Dispose()
        brush1.Dispose()

    End Sub

    ''' <summary>
    ''' Back substitution from row Nall - 1 upward. Solver1 has already divided Tf by each pivot but
    ''' left the Tk row unscaled, so the sum of Tk(i, k) times the solved unknowns is divided by
    ''' Tk(i, 1) before subtracting. Tu(Nall) must be set before the call.
    ''' </summary>
    Private Sub Solver2(ByVal mb As Integer)
        '--------------------------------------------------------------------------------
        ' 【機能】後退代入を行う
        ' 【引数】mb     （I ) バンド幅
        '--------------------------------------------------------------------------------
        Dim ansb As String, messaf As String
        Dim timeS As String
        Dim i As Integer
        Dim jc As Integer
        Dim ir As Integer
        Dim k As Integer
        Dim k2 As Integer
        Dim tku As Double

        '-- 計算開始表示
        Dim g As System.Drawing.Graphics = PictureBox2.CreateGraphics
        Dim font1 As New System.Drawing.Font("ＭＳ ゴシック", 9)
        Dim brush1 As System.Drawing.Brush
        brush1 = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        timeS = ""
        messaf = "ｿﾙﾊﾞｰ2 計算中   " : Call TimCal(1, timeS) : messaf = messaf & timeS
        g.Clear(System.Drawing.Color.White)
        g.DrawString(messaf, font1, brush1, 1, 1)

        '-- 後退代入
        For i = Nall - 1 To 1 Step -1
            tku = 0
            k2 = mb
            If i + mb - 1 > Nall Then k2 = Nall - i + 1
            For k = 2 To k2
                jc = k + i - 1
                tku = tku + Tk(i, k) * Tu(jc)
            Next k
            Tu(i) = Tf(i) - tku / Tk(i, 1)
        Next i

        '-- 終了
        g.Dispose()
        font1.Dispose()
        brush1.Dispose()

    End Sub

    ''' <summary>
    ''' Returns the diffusion coefficient of material kmat at concentration concmesh from a table of
    ''' NMdiv(kmat) segments, interpolating linearly inside and clamping to the end values outside.
    ''' With no segments the single value DiffMat(kmat, 0) is used.
    ''' </summary>
    Private Sub StateCalc(ByVal kmat As Integer, ByVal concmesh As Double, ByRef diffmesh As Double)
        '--------------------------------------------------------------------------------
        ' 【機能】濃度に応じた拡散係数を求める
        ' 【引数】kmat     （I ) 材料番号
        '         concmesh （I ) ガウス点上の濃度
        ' 【戻値】diffmesh （O) 拡散係数
        '--------------------------------------------------------------------------------
        Dim concdiv As Double       '濃度分割範囲
        Dim ic0 As Integer          '
        Dim ic1 As Double           '
        Dim ic2 As Double           '

        If NMdiv(kmat) = 0 Then
            diffmesh = DiffMat(kmat, 0)         '濃度・拡散値マトリックス（０：濃度なしの拡散値 )
            Exit Sub
        End If

        '-- 濃度が範囲より低い場合
        If concmesh < ConcMat(kmat, 0) Then
            diffmesh = DiffMat(kmat, 0)         '濃度、拡散値マトリックス（０：濃度の下限）
            Exit Sub
        End If

        '-- 濃度が範囲より高い場合
        If concmesh > ConcMat(kmat, NMdiv(kmat)) Then
            diffmesh = DiffMat(kmat, NMdiv(kmat))    '濃度・拡散値マトリックス（メッシュ分割数：上限値）
            Exit Sub
        End If

        '-- 濃度が分割範囲内にある場合
        For ic0 = 1 To NMdiv(kmat)
            If concmesh <= ConcMat(kmat, ic0) Then
                ic1 = concmesh - ConcMat(kmat, ic0 - 1)
                ic2 = ConcMat(kmat, ic0) - concmesh
                ' Example: breakpoints 0 and 10 with coefficients 1 and 3 at concentration 2.5
                ' give (2.5·3 + 7.5·1) / 10 = 1.5.
                diffmesh = (ic1 * DiffMat(kmat, ic0) + ic2 * _
                        DiffMat(kmat, ic0 - 1)) / (ic1 + ic2)
                Exit Sub
            End If
        Next ic0

    End Sub

    ''' <summary>
    ''' Adds the current element's upper-triangle matrices into the global upper band using the
    ''' NPrefer rows set by ElemMatrix: straight into Tk for steady runs, into Rkc and Rmc for
    ''' unsteady runs. It must follow ElemMatrix for the same element.
    ''' </summary>
    Private Sub Store()
        '--------------------------------------------------------------------------------
        ' 【機能】全体マトリックスを作成する
        '--------------------------------------------------------------------------------
        Dim i As Integer
        Dim i1 As Integer
        Dim j As Integer
        Dim ke1 As Integer
        Dim ke2 As Integer

        '-- 要素マトリックスを定常、非定常に分けて加える
        For i = 1 To Nvar
            For i1 = i To Nvar
                '--節点順序（要素節点体積）
                ke1 = NPrefer(i) : ke2 = NPrefer(i1)
                ' Swapping keeps the entry in the stored upper band; for example rows 15 and 12 go
                ' to column 4 of row 12.
                If ke1 > ke2 Then
                    j = ke1 : ke1 = ke2 : ke2 = j
                End If
                If Mstat = 0 Then
                    Tk(ke1, ke2 - ke1 + 1) = Tk(ke1, ke2 - ke1 + 1) + Ek(i, i1)
                Else
                    Rkc(ke1, ke2 - ke1 + 1) = Rkc(ke1, ke2 - ke1 + 1) + Ek(i, i1)
                    Rmc(ke1, ke2 - ke1 + 1) = Rmc(ke1, ke2 - ke1 + 1) + Em(i, i1)
                End If
            Next i1
        Next i

    End Sub

    ''' <summary>
    ''' Splits seconds into hours, minutes and seconds and adds one to the seconds: 3725 s gives
    ''' hour 1, leaves 125 s, minute 2, and CInt(125 + 1 - 120) = 6.
    ''' </summary>
    Private Sub TimConv(ByRef tima As String, ByVal rsec As Single)
        '--------------------------------------------------------------------------------
        ' 【機能】秒数を時、分、秒のデータに変換する
        ' 【引数】rsec   （I ) 秒数
        ' 【戻値】tima   （O) 時分秒データ
        '--------------------------------------------------------------------------------
        Dim hour As Single
        Dim minu As Single

        '-- 時分秒に変換する
        hour = Int(rsec / 3600)
        rsec = rsec - hour * 3600
        minu = Int(rsec / 60)
        rsec = CInt(rsec + 1 - minu * 60)
        tima = Str(hour) & "h" & Str(minu) & "min" & Str(rsec) & "s"

    End Sub

    ''' <summary>
    ''' Seconds from date1 to date2 by time of day including milliseconds; when the calendar dates
    ''' differ, one day (86400 s) is added to date2's time. Example: 23:59:50 to 00:00:10 on the
    ''' next day gives 86410 - 86390 = 20.
    ''' </summary>
    Private Function TimeLap(ByVal date1 As Date, ByVal date2 As Date) As Single
        '--------------------------------------------------------------------------------
        ' 【機能】時間の差
        '--------------------------------------------------------------------------------
        Dim timelp As Single        '（sec)
        Dim time1 As Single
        Dim time2 As Single

        If date1.Date <> date2.Date Then
            time2 = 86400           '60 * 60 * 24    '１日の秒
        End If
        time1 = 3600 * date1.Hour + 60 * date1.Minute + date1.Second
        time1 = time1 + 0.001 * date1.Millisecond
        time2 = time2 + 3600 * date2.Hour + 60 * date2.Minute + date2.Second
        time2 = time2 + 0.001 * date2.Millisecond
        timelp = time2 - time1
        Return timelp
    End Function


    ''' <summary>
    ''' Runs the whole analysis when the form loads and closes the form at the end. The setup order
    ''' matters: the result file opens first, the node ranking must be final before InitialSet1,
    ''' BandWidth and MemorySet, and flux and transfer terms go into Tf and Tk before element
    ''' assembly adds to them.
    ''' </summary>
    Private Sub Diff3DCal4_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        '--------------------------------------------------------------------------------
        ' 【機能】計算を行う
        '--------------------------------------------------------------------------------
        Dim messaf As String, timeS As String       '（計算進捗状況）
        Dim i As Integer     '（汎用）
        Dim j As Integer     '
        Dim k As Integer     '節点番号
        Dim k1 As Integer    '
        Dim k2 As Integer    '
        Dim k3 As Integer    '
        Dim k4 As Integer    '
        Dim k5 As Integer    '
        Dim ie As Integer    '要素番号
        Dim istep As Integer '時間のステップ番号
        Dim icycle As Integer    '計算サイクル
        Dim itime As Integer     'メッシュ番号（非定常状態）
        Dim icycout As Integer   '出力サイクル
        Dim ifs As Integer    '中断発生
        Dim isig As Integer      '出力指示
        Dim iflag As Integer     'タイムインターバル再設定指示
        Dim icou As Integer      '
        Dim irestP As Integer    '境界節点番号
        Dim kp As Integer    '節点番号
        Dim nverst As Integer    '要素節点数
        Dim bandw As Integer     '（バンド幅)
        Dim bandw1 As Integer    '（並べ替え前のバンド幅)
        Dim rmesh As Single          '（ステップメッシュ)
        Dim tmeshsum As Single       '（累積メッシュ)
        Dim date1 As Date        '（前時間）
        Dim date2 As Date        '（前々時間）
        Dim date3 As Date        '（現時間）
        Dim timediv As Double    '（出力時間間隔）
        Dim timr2 As Double      '（次の出力時間）
        Dim timerold As Double   '（タイムインターバル候補）
        Dim dtimer As Double     '（タイムインターバル)
        Dim timnew As Double     '（次時間）
        Dim timenew2 As Double   '
        Dim timep As Double      '（前時間）
        Dim timesum As Double    'サイクルタイムの合計
        Dim timeperi As Single   '（実行時間）
        Dim sumstep As Double    '（ステップ時間の合計）
        Dim dd1 As Double        '
        Dim ub As Double         '（拘束値）
        Dim dconcx As Double     '（濃度変化割合)
        Dim rx1 As Single      '（Δメッシュ)
        Dim rx2 As Single      '（合計メッシュ)
        Dim rp1 As Single
        Dim rp2 As Single
        Dim freem As Single
        Dim xwork() As Single, ywork() As Single, zwork() As Single

        '-- 作業ディスプレィの表示
        Dim g As System.Drawing.Graphics = PictureBox2.CreateGraphics
        Dim font1 As New System.Drawing.Font("ＭＳ ゴシック", 9)
        Dim brush1 As System.Drawing.Brush
        brush1 = New System.Drawing.SolidBrush(System.Drawing.Color.Black)
        ' Load runs before the form is visible, so it is shown here to let the progress text be
        ' drawn.
        Me.Show()                               '実行フォームを前面に表示
        timeS = "" : Call TimCal(0, timeS)          '時間測定の零調整

        Label1.Text = "計算実施中！" : Label2.Text = "しばらくお待ちください。"
        Label3.Text = "" : Me.Refresh()
        Fw1 = 0.0 : Fw2 = 100.0
        ' -- 結果出力
        Call ResFile1U()
        messaf = "初期設定処理  " : Call TimCal(1, timeS)
        messaf = messaf & timeS : g.Clear(System.Drawing.Color.White)
        g.DrawString(messaf, font1, brush1, 1, 1)
        '-- 軸データの読み込み
        ReDim xwork(Npoint), ywork(Npoint), zwork(Npoint)
        Call AxisValueTreat(xwork, ywork, zwork)
        '-- バンド幅
        ReDim Kcomp(Npoint), KRcomp(Npoint)
        ' The identity ranking gives the unsorted band width bandw1 as the baseline that a sort
        ' must beat.
        For i = 1 To Npoint     '（通常番号の代入）
            Kcomp(i) = i
        Next i
        Call BandWidth2(bandw1, Kcomp)
        '-- 前処理（節点並べ替え）
        Call PnumImproveNew(bandw, bandw1, xwork, ywork, zwork)
        Erase xwork : Erase ywork : Erase zwork
        Application.DoEvents()       'Windows処理優先実行
        '-- 初期設定
        Call InitialSet1()
        '-- バンド幅
        Call BandWidth(bandw)
        ReDim Ua(bandw)

        '-- 必要に応じてメモリーを設定する（不足の場合は終了する）
        Call MemorySet(bandw, Nall)
        '-- 結果ファイルへの出力
        Call ResFile2(bandw)
        '-- スケール変換率
        If Mstat > 0 Then
            If Nstep = 1 Then
                ' Progress per output mesh: with Ntime 20, each output time moves the bar by 5.
                rx1 = (Fw2 - Fw1) / Ntime            'Δメッシュ 
                rx2 = Ntime
            Else                           '合計タイムステップ 
                sumstep = 0
                For istep = 1 To Nstep
                    sumstep = sumstep + TimeStep(istep)    '（境界条件継続時間）
                Next istep
                ' Total simulated time over all cycles; the bar moves by rx1 per unit of simulated
                ' time.
                rx2 = Ncycle * sumstep    '合計タイムステップ 
                rx1 = (Fw2 - Fw1) / rx2              'Δメッシュ 
            End If
        End If

        '-- 指定流束に起因する発生量を求める
        If Nflux > 0 Then Call HeatFluxSet(1)

        '-- 初期設定（定常以外の場合）
        itime = 0
        If Mstat > 0 Then
            ' The stored matrices exist only in unsteady runs; steady assembly goes straight into
            ' Tk.
            ReDim Rkc(Nall, bandw)
            ReDim Rmc(Nall, bandw)
            TimeNew = 0
            itime = 0    '次の時間メッシュ番号
            icycle = 0    '出力用
            istep = 0    '出力用
            Call ResFile3(itime, icycle, istep)
            '（時間管理の初期化）
            date1 = Now      '初期計算時刻
            timesum = 0
            date3 = date1    '現在時刻
            timnew = 0
            itime = 1        '計算時間メッシュ番号
            icycle = 1     '出力用
            Dtime = DtimeInit    'タイムインターバル初期値
            timerold = Dtime
            If Nstep = 1 Then     'メッシュ毎に出力
                ' timediv is both the output spacing and the upper limit for the adaptive step.
                timediv = TimeMax / Ntime      '出力タイムインターバル
            Else             'サイクル毎に出力
                timediv = TimeStep(1)      'ステップのタイムインターバル
                icycout = Idcycle
                timep = 0
                date2 = date1
            End If
            ' The first solve advances the clock by one initial step.
            TimeNew = Dtime
            timr2 = timediv
            iflag = 0
        End If

        '-- 初期化
        istep = 1    '出力用

        '-- 境界条件の伝達（外部からの流入）
        If Namb > 0 Then
            Call HeatTrans(1)
        End If

        '-- 初期設定の保存（非定常の場合）
        If Mstat > 0 Then
            ' Saves the loads and transfer matrix before element assembly; Store then adds
            ' diffusion into Rkc and mass into Rmc, so Rkc ends up holding transfer plus
            ' diffusion.
            For kp = 1 To Nall
                Fc(kp) = Tf(kp)
                For k = 1 To bandw
                    Rkc(kp, k) = Tk(kp, k)
                Next k
            Next kp
        End If

        '-- 要素マトリックスを計算する
        messaf = "要素計算中   " : Call TimCal(1, timeS)
        messaf = messaf & timeS : g.Clear(System.Drawing.Color.White)
        g.DrawString(messaf, font1, brush1, 1, 1)
        Application.DoEvents()          'Windows処理優先実行
        icou = 0
        For ie = 1 To Nelem
            Call ElemMatrix(ie)
            Call Store()
            ' Yields to the message loop every hundred elements.
            If icou < 99 Then
                icou = icou + 1
            Else
                Application.DoEvents()   'Windows処理優先実行
                icou = 0
            End If
        Next ie

        If Mstat = 0 Then      '定常計算
            ' A steady run shows 30% progress once assembly is done.
            rp1 = Fw1 : rp2 = 0.7 * Fw1 + 0.3 * Fw2
            ProgressBar1.Value = 100 * rp2 / Fw2
        End If
        '----------------【時間変化のループ開始】--------------------
        ifs = 0
        Do
            '-- 非定常項を含む方程式を作成する
            If Mstat > 0 Then         '非定常計算の場合
                Application.DoEvents()   'Windows処理優先実行
                icou = 0
                ' Builds the trapezoidal (Crank–Nicolson) system scaled by two: (K + 2M/Δt) u_new
                ' = 2F - (K - 2M/Δt) u_old, with K from Rkc, M from Rmc and F from Fc; Tu still
                ' holds the previous step's solution here.
                For i = 1 To Nall
                    Tf(i) = 2 * Fc(i)
                    k2 = i - bandw + 1 : If k2 < 1 Then k2 = 1
                    k3 = i + bandw - 1 : If k3 > Nall Then k3 = Nall
                    For k = k2 To k3
                        ' Only the upper band is stored, so entry (i, k) is read from row min(i,
                        ' k) at column |k - i| + 1.
                        If i <= k Then
                            k1 = k - i + 1 : k4 = i
                        Else
                            k1 = i - k + 1 : k4 = k
                        End If
                        dd1 = Rkc(k4, k1)
                        Tf(i) = Tf(i) - (dd1 - Rmc(k4, k1) * 2 / Dtime) * Tu(k)
                    Next k
                    k5 = bandw
                    If i + bandw - 1 > Nall Then k5 = Nall - i + 1
                    '（係数マトリックスの計算）
                    For k = 1 To k5
                        Tk(i, k) = Rkc(i, k) + Rmc(i, k) * 2 / Dtime
                    Next k
                    If icou < 999 Then
                        icou = icou + 1
                    Else
                        Application.DoEvents()   'Windows処理優先実行
                        icou = 0
                    End If
                Next i
            End If
            '-- 拘束条件を課す
            If Nbound > 0 Then       '境界条件がある場合
                ' Constraints are applied again on every pass because Tk and Tf are rebuilt each
                ' time; ConcFix supplies the value for the current boundary-condition step.
                For i = 1 To Nbound
                    irestP = Nrest(i)
                    ie = Kcomp(irestP)
                    ' First equation row of the constrained node, from its rank.
                    k = Ndim * (ie - 1) + 1             '方程式番号
                    ub = ConcFix(i, istep)
                    Call RestCond(k, bandw, ub)
                Next i
            End If

            '-- ソルバー（バンドマトリックス法）
            Call Solver1(bandw)     'ソルバー前段

            ' Solver1 stops at row Nall - 1, so the last unknown is solved here before back
            ' substitution.
            Tu(Nall) = Tf(Nall) / Tk(Nall, 1)
            Call Solver2(bandw)

            Application.DoEvents()       'Windows処理優先実行

            '-- データの出力
            If Mstat = 0 Then
                Call ResFile3(itime, icycle, istep)
                ' A steady run needs a single solve, so the loop ends after writing the result.
                ifs = 1                  'メインループ終了
            Else                            '時間により分岐
                If Nstep = 1 Then
                    date2 = date1 : timep = timesum
                End If
                ' date1/date3 and timesum/timnew now bracket the step just solved, which ReqTime
                ' uses for its estimate.
                date1 = date3 : timesum = timnew : date3 = Now
                timnew = TimeNew
                ' Coming within 0.01% of the output time counts as reaching it, and TimeNew snaps
                ' to it so small differences do not add up.
                If TimeNew > 0.9999 * timr2 Then
                    TimeNew = timr2
                    '-- データの出力
                    If Nstep = 1 Then
                        isig = 1
                    ElseIf icycle = icycout Then    'サイクル毎にファイル出力の場合
                        isig = 1
                        If istep = Nstep Then
                            icycout = icycout + Idcycle
                            If icycout > Ncycle Then icycout = Ncycle
                        End If
                    Else
                        isig = 0
                    End If
                    If isig > 0 Then Call ResFile3(itime, icycle, istep)
                    If Nstep = 1 Then
                        ' tmeshsum tracks completed output meshes, or simulated time reached, and
                        ' rmesh the simulated time since the previous output.
                        tmeshsum = itime
                    Else       ' 時間による分割の場合      
                        rmesh = timr2 - tmeshsum
                        tmeshsum = timr2
                    End If
                    '---- 残り時間の算定
                    If Nstep = 1 Then
                        ' When the span since the previous output covers more than one step, the
                        ' timing uses date2 to date1; otherwise it uses only the last step.
                        dtimer = timesum - timep
                        If dtimer >= Dtime Then
                            timeperi = TimeLap(date2, date1)
                        Else
                            dtimer = Dtime
                            timeperi = TimeLap(date1, date3)
                        End If
                    Else
                        dtimer = timnew - timep
                        timeperi = TimeLap(date2, date3)
                    End If
                    Call ReqTime(tmeshsum, rx2, dtimer, timeperi)
                    rp2 = Fw1
                    If Nstep = 1 Then
                        Fw1 = Fw1 + rx1
                    Else
                        Fw1 = Fw1 + rmesh * rx1
                    End If
                    ProgressBar1.Value = 100 * Fw1 / Fw2

                    '-- 時間の追加
                    If Nstep = 1 Then
                        itime = itime + 1
                        ' Next output time, for example TimeMax 100, Ntime 10 and itime 3 give 30.
                        timr2 = TimeMax * itime / Ntime
                    Else
                        ' After the last step of a cycle the next cycle starts at step 1; iflag
                        ' forces the matrices and the step size to be rebuilt for the new boundary
                        ' conditions.
                        If istep < Nstep Then
                            istep = istep + 1
                        Else
                            icycle = icycle + 1
                            istep = 1
                        End If
                        timr2 = timr2 + TimeStep(istep)
                        iflag = 1
                    End If
                End If

                '-- 繰り返し計算の終了
                If Nstep = 1 Then
                    ' The run ends once the output counter passes its last mesh or cycle.
                    If itime > Ntime Then ifs = 1
                Else
                    If icycle > Ncycle Then ifs = 1
                End If

                If ifs = 0 Then
                    '-- タイムインターバルの調整
                    If timerold < timediv Then
                        Call DconcCalc(dconcx)
                        If timerold = Dtime Then
                            If dconcx = 0 Or dconcx < 0.5 * DconcMax Then
                                timerold = 2 * Dtime
                            End If
                            If timerold > 0.999 * timediv Then timerold = timediv
                        End If
                        ' The new baseline for the next change check.
                        For i = 1 To Nall
                            TUx(i) = Tu(i)
                        Next i
                    End If
                    ' Shortens the step to land exactly on the next output time: TimeNew 8.5,
                    ' timr2 10 and candidate 2 give 1.5, since 1.5 < 2.002.
                    timenew2 = timr2 - TimeNew
                    If iflag = 0 Then
                        If timenew2 < 1.001 * timerold Then
                            Dtime = timenew2
                        Else
                            Dtime = timerold
                        End If
                    Else
                        ' A new boundary-condition step restarts the timing references and the
                        ' step size from DtimeInit, with the new step's duration as the limit.
                        date1 = Now : timesum = TimeNew
                        date3 = date1 : timnew = 0
                        timep = timesum : date2 = date1
                        Dtime = DtimeInit
                        timerold = Dtime
                        timediv = TimeStep(istep)
                    End If
                    TimeNew = TimeNew + Dtime

                    '-- 濃度依存またはステップ変更の場合はマトリックスを作り直す
                    If NMdivMax > 0 Or iflag > 0 Then        'NMdivMax > 0 濃度依存状態の場合
                        iflag = 0
                        For i = 1 To Nall
                            Tf(i) = 0
                            Fc(i) = 0
                            For k = 1 To bandw
                                Tk(i, k) = 0
                                Rkc(i, k) = 0
                                Rmc(i, k) = 0
                            Next k
                        Next i
                        '-- 指定流束に起因する発生量を求める
                        If Nflux > 0 Then Call HeatFluxSet(istep)
                        '-- 伝達に起因する流入を求める
                        If Namb > 0 Then Call HeatTrans(istep)
                        '-- 初期設定の保存
                        For kp = 1 To Nall
                            Fc(kp) = Tf(kp)
                            For k = 1 To bandw
                                Rkc(kp, k) = Tk(kp, k)
                            Next k
                        Next kp
                        '-- 要素マトリックスを求める
                        messaf = "要素計算中   " : Call TimCal(1, timeS)
                        messaf = messaf & timeS : g.Clear(System.Drawing.Color.White)
                        g.DrawString(messaf, font1, brush1, 1, 1)
                        Application.DoEvents()          'Windows処理優先実行
                        icou = 0
                        For ie = 1 To Nelem
                            Call ElemMatrix(ie)
                            Call Store()
                            If icou < 99 Then
                                icou = icou + 1
                            Else
                                Application.DoEvents()   'Windows処理優先実行
                                icou = 0
                            End If
                        Next ie
                    End If
                End If
            End If

            messaf = "ﾙｰﾌﾟ終了   " : Call TimCal(1, timeS)
            messaf = messaf & timeS : g.Clear(System.Drawing.Color.White)
            g.DrawString(messaf, font1, brush1, 1, 1)

        Loop Until ifs = 1        'メインループ終了

        '----------------【タイムループ終了】--------------------
        Call ResFile4()
        ProgressBar1.Value = 100
        Call TimCal(1, timeS)
        ' Free memory is appended to the closing line of the result file and to Label3.
        freem = Int(FreeMemoryGet() / 1000.0)       '空きメモリー
        messaf = "END   " & timeS & "   " & Str(freem) & "MB free"
        SwK.WriteLine(messaf)
        SwK.Close()
        Label1.Text = "計算終了！" : Label2.Text = "計算結果をファイルへ出力しました。"
        Label3.Text = messaf

        '-- 計算結果の発表
        messaf = "計算が終了しました。"
        Me.BringToFront()
        messaf = messaf & vbCrLf & CalcRes
        ' In batch mode no message box is shown, and Kfinish = 1 signals completion instead.
        If KindBatch = 0 Then
            MsgBox(messaf, , "計算確認")
        Else
            Kfinish = 1
        End If
        g.Dispose()

        ' Closing the form ends this run once results are written.
        Me.Close()
    End Sub

End Class
