' Solves three-dimensional diffusion of concentration by the finite element method on 20-node
' hexahedral elements, either as one steady solve (Mstat = 0) or as a time-stepping unsteady run,
' and writes node concentrations and the extremes found to a result file. The form's Load handler
' drives every step in order: open the result file, size arrays, build a compressed lower-triangle
' storage pattern (Krowpos row starts, Jcolnum ascending columns, diagonal last in each row), add
' face flux and transfer terms, assemble element matrices through ElemMatrix and Store, impose
' fixed concentrations with RestCond and solve with ICCGsolver. StoreIndex maps a (row, column)
' pair with row >= column to its slot in Tk, Rkc, Rmc and Rld. Shared class fields carry data
' between these routines, so their call order matters. For unsteady runs Rkc and Rmc keep
' stiffness and mass apart, and each time step rebuilds Tk and Tf from them before solving.
Imports System.IO

Public Class Diff3DCal3 'SOR反復法(ICCG反復法)

    ''' <summary>
    ''' Result file writer, opened by ResFile1U and written by the ResFile routines; each
    ''' fatal-error path closes it before End so the text written so far is kept.
    ''' </summary>
    Dim SwK As StreamWriter 'Result file

    ''' <summary>
    ''' Nbound counts the fixed-concentration entries built in InitialSet1, NumEff the stored matrix
    ''' slots counted in InitialSet2, and Fw1 and Fw2 are the current and full progress values, 0
    ''' and 100 at start.
    ''' </summary>
    Dim Nbound, NumEff As Integer, Fw1, Fw2 As Single

    ''' <summary>
    ''' Row i spans slots Krowpos(i) to Krowpos(i + 1) - 1 with the diagonal in the final slot, and
    ''' Krowpos(Nall + 1) is one past the last slot; Jcolnum gives each slot's column, ascending
    ''' within a row. KConcRange holds the node numbers of the minimum and maximum, Nrest the node
    ''' of each fixed-concentration entry.
    ''' </summary>
    Dim Jcolnum(), KConcRange(2), Krowpos(), Nrest() As Integer '整数型
    ''' <summary>
    ''' ConcFix(k, step) is the fixed value of entry k in each boundary-condition step; ConcRange
    ''' holds the lowest and highest concentration seen in output.
    ''' </summary>
    Dim ConcFix(,) As Double, ConcRange(2) As Single '実数型
    ''' <summary>
    ''' Dd holds the reciprocals of the incomplete-factor pivots; Ek is the element matrix, filled
    ''' only on and below its diagonal from index 1.
    ''' </summary>
    Dim Dd() As Double, Ek(20, 20) As Double
    ''' <summary>
    ''' Fc keeps the boundary load vector of an unsteady run, Em the element mass matrix, Rkc and
    ''' Rmc the global stiffness and mass in the same slots as Tk, and Rld the incomplete factor on
    ''' that pattern.
    ''' </summary>
    Dim Fc() As Double, Em(20, 20) As Double, Rkc() As Double, Rmc() As Double, Rld() As Double
    ''' <summary>
    ''' TE holds the concentrations at the current element's nodes; Tf is the global right-hand
    ''' side, which ICCGsolver replaces with the solution; Tk is the global matrix.
    ''' </summary>
    Dim TE(20) As Double, Tf() As Double, Tk() As Double
    ''' <summary>
    ''' TConcRange records the simulated time at which each extreme was found; TUx keeps the field
    ''' at the last step-size check for DconcCalc.
    ''' </summary>
    Dim TConcRange(2) As Single, TUx() As Double

    '＊＊＊ 保存配列用のバンド幅計算処理 ＊＊＊
    Private Sub BandWidth(ByRef mb As Integer)
        Dim itwo, ione, idiff, nel_nod As Integer
        If KindElem = 0 Then
            nel_nod = 20
        End If

        ' The node band is the largest node-number gap between any two nodes of one element, taken
        ' over every pair in every element.
        mb = 0
        For ie = 1 To Nelem
            For i = 1 To nel_nod - 1
                itwo = NNelem(ie, i)
                For j = i + 1 To nel_nod
                    ione = NNelem(ie, j)
                    idiff = Math.Abs(itwo - ione) '節点番号の差
                    If idiff > mb Then
                        mb = idiff
                    End If
                Next
            Next
        Next

        ' Turns the node gap into an equation band that counts the diagonal: a gap of 10 with Ndim
        ' = 1 gives mb = 11, so row i couples at most to rows up to i + 10; ICCGsolver, RestCond
        ' and the unsteady right-hand side rely on this limit.
        mb = Ndim * (mb + 1)
    End Sub

    ''' <summary>
    ''' Returns in dconcx the largest absolute change between Tu and the saved TUx over all
    ''' equations, or 0 when Nall is 0; the Load handler compares it with DconcMax to decide whether
    ''' to double the time step.
    ''' </summary>
    Private Sub DconcCalc(ByRef dconcx As Double)
        Dim Dconc As Double
        dconcx = 0.0R
        For k = 1 To Nall
            Dconc = Math.Abs(Tu(k) - TUx(k))
            If Dconc > dconcx Then
                dconcx = Dconc
            End If
        Next
    End Sub

    '＊＊＊ １要素の特性用マトリックスの計算処理 ＊＊＊
    Private Sub ElemMatrix(ByVal ie As Integer)
        Dim iec, ien, jn, ip, jp, knod, nel_nod, igm, m As Integer
        Dim dg, dv, dvg, djac, tgauss, dt, rp, sp, rk As Double
        ' Only the 20-node hexahedron (KindElem = 0) is handled; its 20 local nodes set the loop
        ' limits below.
        If KindElem = 0 Then
            nel_nod = 20
        End If

        '(1) 要素の節点座標、節点濃度の設定
        For i = 1 To nel_nod
            ' XE, YE, ZE and TE are shared fields that JacobElem reads for this element, so they
            ' must be filled before the Gauss loop.
            iec = NNelem(ie, i)
            XE(i) = Xdata(iec)
            YE(i) = Ydata(iec)
            ZE(i) = Zdata(iec)
            TE(i) = Tu(iec)
        Next

        '(2) 特性用マトリックスのゼロ設定
        For i = 1 To Nvar
            For j = 1 To i
                Ek(i, j) = 0.0R
                If Mstat > 0 Then
                    Em(i, j) = 0.0R
                End If
            Next
        Next

        igm = NumMat(ie) '要素の材質番号

        If KindElem = 0 Then
            '＊＊＊ 20節点六面体の要素の場合 ＊＊＊
            m = 0
            ' Integrates over the three-point rule set in InitialSet1 in each direction; m numbers
            ' the points in order so that TG(m) from JacobElem matches the point.
            For ip = 1 To Ngaus
                rp = PosGaus(ip)
                For jp = 1 To Ngaus
                    sp = PosGaus(jp)
                    For kp = 1 To Ngaus
                        m = m + 1
                        rk = PosGaus(kp)
                        ' JacobElem reads Shape and the local derivatives Ds, Dt, Du as they stand
                        ' for this point, so this call has to come first.
                        Call ShapeFunc(1, rp, sp, rk)
                        '(1) ヤコビアン(djac)、逆行列と、
                        '(2) 補間関数の３次元座標による偏微分の算出
                        Call JacobElem(ie, m, djac)
                        dv = djac
                        '(3) 積分計算（特性用マトリックスの計算処理）
                        dvg = dv * WeightG(ip) * WeightG(jp) * WeightG(kp)
                        '(a) ガウス点における濃度（tgauss）の算出
                        tgauss = TG(m)
                        '(b) ガウス点における拡散係数(dt)の算出
                        Call StateCalc(igm, tgauss, dt)
                        For ien = 1 To Nvar
                            For jn = 1 To ien
                                '(c) 現在のガウス点における特性マトリックスの計算処理
                                dg = Dx(ien) * Dx(jn) + Dy(ien) * Dy(jn) + Dz(ien) * Dz(jn)
                                Ek(ien, jn) = Ek(ien, jn) + dt * dg * dvg
                                If Mstat > 0 Then
                                    ' Em is the consistent mass matrix, the integral of Ni times
                                    ' Nj.
                                    Em(ien, jn) = Em(ien, jn) + Shape(ien) * Shape(jn) * dvg
                                End If
                            Next
                        Next
                    Next
                Next
            Next
        End If

        '(5) 要素節点の全体自由度番号の設定
        jn = 0
        ' NPrefer maps local degree of freedom jn to global equation Ndim * (node - 1) + j; e.g.
        ' node 5 gives equation 5 when Ndim = 1 and equations 13 to 15 when Ndim = 3.
        For i = 1 To nel_nod
            knod = NNelem(ie, i)
            ip = Ndim * (knod - 1)
            For j = 1 To Ndim
                jn = jn + 1
                ip = ip + 1
                NPrefer(jn) = ip
            Next
        Next

    End Sub

    '＊＊＊ 境界面への流束条件の設定 ＊＊＊
    Private Sub HeatFluxSet(ByVal istep As Integer)
        Dim im, ic, ie, ien, isurf As Integer, ip, jp, if1, if2, if3, k, kp, knod, numg As Integer
        Dim rlx, rsum, djac As Double, pnor As Double
        Dim LocNod(8) As Integer, ChecArray(3) As Double
        Dim nel_nod As Integer
        If KindElem = 0 Then
            nel_nod = 20
        End If

        ' Each flux entry names an element and a face code; the face load uses Pnorm for the given
        ' step and goes into Tf only, never into Tk.
        For im = 1 To Nflux
            ie = KsurfFlux(im, 1) '部分要素の要素番号
            ic = KsurfFlux(im, 2) '外表面コード

            If KindElem = 0 Then
                ' SurfaceCond supplies isurf, the eight local node numbers of the face in LocNod,
                ' and ChecArray; the Gauss loop below overwrites only the two in-face coordinates
                ' of ChecArray, so its entry along the face normal keeps the value SurfaceCond
                ' set.
                Call SurfaceCond(ic, isurf, LocNod, ChecArray)
            End If

            For i = 1 To nel_nod
                ' All 20 element nodes are loaded because LocNod indexes XE, YE and ZE by local
                ' node number.
                ip = NNelem(ie, i)
                XE(i) = Xdata(ip)
                YE(i) = Ydata(ip)
                ZE(i) = Zdata(ip)
            Next

            pnor = Pnorm(im, istep) '法線方向の流束

            If KindElem = 0 Then
                '＊＊＊ ８節点要素の場合 ＊＊＊
                Select Case isurf
                    ' if1 and if2 are the local coordinates that vary over the face and if3 the
                    ' one held fixed; isurf = 2, for instance, varies the first and third and
                    ' holds the second.
                    Case 1
                        if1 = 1
                        if2 = 2
                        if3 = 3
                    Case 2
                        if1 = 1
                        if2 = 3
                        if3 = 2
                    Case 3
                        if1 = 2
                        if2 = 3
                        if3 = 1
                End Select

                numg = 0
                For ip = 1 To Ngaus
                    ChecArray(if1) = PosGaus(ip)

                    For jp = 1 To Ngaus
                        ChecArray(if2) = PosGaus(jp)
                        numg = numg + 1
                        Call ShapeFunc(1, ChecArray(1), ChecArray(2), ChecArray(3))
                        ' Only RinvJ is used from this call; it holds the adjugate of the Jacobian
                        ' built from the eight face nodes.
                        Call JacobElem2(ie, numg, djac, LocNod)
                        rsum = 0.0R
                        ' Column if3 of the adjugate is the cross product of the two in-face
                        ' tangent vectors, so its length is the area scale; with the two weights,
                        ' rsum is the area this Gauss point stands for.
                        For ien = 1 To 3
                            rlx = RinvJ(ien, if3)
                            rsum = rsum + rlx * rlx
                        Next
                        rsum = Math.Sqrt(rsum) * WeightG(ip) * WeightG(jp)

                        ' The eight face nodes share the flux by their shape values; node numbers
                        ' serve directly as equation numbers here, and a positive Pnorm lowers Tf.
                        For k = 1 To 8
                            kp = LocNod(k)
                            knod = NNelem(ie, kp)
                            Tf(knod) = Tf(knod) - pnor * Shape(kp) * rsum
                        Next
                    Next
                Next
            End If
        Next
    End Sub

    '＊＊＊ 境界面への伝達条件の設定 ＊＊＊
    Private Sub HeatTrans(ByVal istep As Integer)
        Dim im, ic, ie, ien, isurf, ktemp As Integer, ip, jp, jk, if1, if2, if3, k, kp, kq, knod, inod, jn, numg As Integer
        Dim rlx, rsum, rg, djac As Double, alphaVal, hflux, concAmbVal As Double
        Dim LocNod(8) As Integer, ChecArray(3) As Double, nel_nod As Integer
        If KindElem = 0 Then
            nel_nod = 20
        End If

        ' Each transfer face adds alpha times ambient concentration into Tf and alpha times Ni Nj
        ' into Tk, integrated with the same face Gauss rule as HeatFluxSet.
        For im = 1 To Namb
            ie = KsurfAmb(im, 1) '部分要素の要素番号
            ic = KsurfAmb(im, 2) '外表面コード

            If KindElem = 0 Then
                Call SurfaceCond(ic, isurf, LocNod, ChecArray)
            End If

            For i = 1 To nel_nod
                ip = NNelem(ie, i)
                XE(i) = Xdata(ip)
                YE(i) = Ydata(ip)
                ZE(i) = Zdata(ip)
            Next

            ' Coefficient and ambient concentration are read for the given step, so a new boundary
            ' step needs this routine run again on cleared arrays.
            alphaVal = Alpha(im, istep)
            concAmbVal = ConcAmb(im, istep) '境界面の流体側濃度

            If KindElem = 0 Then
                '＊＊＊ ８節点要素の場合 ＊＊＊
                Select Case isurf
                    Case 1
                        if1 = 1
                        if2 = 2
                        if3 = 3
                    Case 2
                        if1 = 1
                        if2 = 3
                        if3 = 2
                    Case 3
                        if1 = 2
                        if2 = 3
                        if3 = 1
                End Select

                numg = 0
                For ip = 1 To Ngaus
                    ChecArray(if1) = PosGaus(ip)

                    For jp = 1 To Ngaus
                        ChecArray(if2) = PosGaus(jp)
                        numg = numg + 1
                        Call ShapeFunc(1, ChecArray(1), ChecArray(2), ChecArray(3))
                        Call JacobElem2(ie, numg, djac, LocNod) 'Rinv計算
                        rsum = 0.0R
                        For ien = 1 To 3
                            rlx = RinvJ(ien, if3)
                            rsum = rsum + rlx * rlx
                        Next
                        rsum = Math.Sqrt(rsum) * WeightG(ip) * WeightG(jp)
                        ' rlx becomes alpha times the area weight, and hflux its product with the
                        ' ambient concentration.
                        rlx = alphaVal * rsum
                        hflux = rlx * concAmbVal

                        For k = 1 To 8
                            kp = LocNod(k)
                            knod = NNelem(ie, kp)
                            Tf(knod) = Tf(knod) + hflux * Shape(kp)
                        Next

                        ' Pairs are visited with j <= k, so each diagonal term is added once and
                        ' each off-diagonal pair once into the lower triangle, which is all the
                        ' storage keeps.
                        For k = 1 To 8
                            kp = LocNod(k)
                            jn = NNelem(ie, kp)
                            For j = 1 To k
                                inod = jn
                                kq = LocNod(j)
                                knod = NNelem(ie, kq)
                                ' The larger node number is put first because StoreIndex finds a
                                ' slot only when row >= column.
                                If inod < knod Then
                                    ktemp = inod
                                    inod = knod
                                    knod = ktemp
                                End If
                                rg = rlx * Shape(kp) * Shape(kq)
                                Call StoreIndex(inod, knod, jk)
                                Tk(jk) = Tk(jk) + rg
                            Next
                        Next
                    Next
                Next
            End If
        Next
    End Sub

    '＊＊＊ 反復法による解析処理（ICCG法）＊＊＊ 
    Private Sub ICCGsolver(ByVal mb As Integer) 'Incomplete Cholesky Conjugate Gradiate
        Dim jp, k, ir, ip, irp, jrp, im, jpj, iq, imax, konv As Integer
        Dim dcg0, dcg1, dcg As Double, drg0, drg02, drg1, dzk As Double
        Dim dgx0, drgx0 As Double, rg1, rrg0 As Single
        Dim date1, text1 As String
        Dim dvec(), zvec(), pvecw(), qvecw(), wvec() As Double
        Dim gra As Graphics = PictureBox2.CreateGraphics
        Dim Fon As New Font("ＭＳ ゴシック", 9)
        Dim Bru As Brush = New SolidBrush(Color.Black)

        Application.DoEvents()
        date1 = ""
        ' Dd and Rld must start at zero: the factorization reads Rld entries of earlier rows, and
        ' slots it skips stay zero.
        For i = 1 To Nall
            Dd(i) = 0.0R
        Next
        For i = 1 To NumEff
            Rld(i) = 0.0R
        Next
        ReDim dvec(Nall)
        ' Symmetric diagonal scaling: with s_i = 1 / sqrt(Tk_ii), each entry becomes s_i * a_ij *
        ' s_j with the diagonal 1, and Tf is scaled by s_i; a diagonal of 4 gives s = 0.5. Every
        ' diagonal must be positive, and the result is scaled back by s at the end.
        For i = 1 To Nall
            irp = Krowpos(i + 1) - 1
            dvec(i) = 1.0R / Math.Sqrt(Tk(irp))
            Tk(irp) = 1.0R
        Next
        ' This pass needs every dvec entry, so it runs only after the first loop has read and
        ' reset all diagonals.
        For i = 1 To Nall
            For ir = Krowpos(i) To Krowpos(i + 1) - 2
                jp = Jcolnum(ir)
                Tk(ir) = Tk(ir) * dvec(i) * dvec(jp)
            Next
            Tf(i) = Tf(i) * dvec(i)
        Next

        text1 = "不完全ｺﾚｽｷｰ分解  "
        Call TimCal(1, date1)
        text1 = text1 & date1
        gra.Clear(Color.White)
        gra.DrawString(text1, Fon, Bru, 1, 1)
        Application.DoEvents()

        ' Incomplete Cholesky on the stored pattern only: row i's pivot is the scaled diagonal
        ' minus the sum of Dd(c) * L(i, c)^2 over the row, Dd(i) keeps its reciprocal, and then
        ' each later row within the band that stores column i gets that entry updated.
        iq = 0
        For i = 1 To Nall
            dcg1 = 0.0R
            For ir = Krowpos(i) To Krowpos(i + 1) - 2
                dcg0 = Rld(ir)
                dcg1 = dcg1 + Dd(Jcolnum(ir)) * dcg0 * dcg0
            Next
            irp = Krowpos(i + 1) - 1
            Rld(irp) = Tk(irp) - dcg1
            ' Only an exact zero pivot is caught. The result file is closed as it stands, and End
            ' stops the whole application at once.
            If Rld(irp) = 0.0R Then
                text1 = "ソルバー計算で0割算が生じました！"
                MsgBox(text1, MsgBoxStyle.OkOnly, "計算エラー")
                SwK.Close()
                End
            Else
                Dd(i) = 1.0R / Rld(irp)
            End If

            ' Rows below i that can hold column i are i + 1 to i + mb - 1, cut at Nall; e.g. mb =
            ' 11, i = 95, Nall = 100 gives k = 5.
            k = mb - 1
            jpj = i + k
            If jpj > Nall Then
                k = Nall - i
            End If

            For ir = 1 To k
                jp = i + ir
                Call StoreIndex(jp, i, im)
                ' Slots outside the pattern (im = 0) and entries that are exactly zero, such as
                ' those cleared by RestCond, are skipped and stay zero in the factor.
                If im > 0 And Tk(im) <> 0.0R Then
                    irp = Krowpos(jp)
                    dcg1 = 0.0R
                    ' Both column lists ascend, so this is a merge: irp moves past each match and
                    ' the inner scan stops once row jp passes column ip, summing Dd times the two
                    ' factor entries over shared columns.
                    For ir1 = Krowpos(i) To Krowpos(i + 1) - 2
                        ip = Jcolnum(ir1)
                        For ir2 = irp To Krowpos(jp + 1) - 2
                            jrp = Jcolnum(ir2)
                            If ip = jrp Then
                                dcg1 = dcg1 + Dd(ip) * Rld(ir1) * Rld(ir2)
                                irp = ir2 + 1
                                Exit For
                            ElseIf jrp > ip Then
                                Exit For
                            End If
                        Next
                    Next
                    Rld(im) = Tk(im) - dcg1
                End If
            Next

            ' DoEvents runs once per thousand rows to keep the form responsive during a long
            ' factorization.
            If iq < 999 Then
                iq = iq + 1
            Else
                Application.DoEvents()
                iq = 0
            End If
        Next

        ' A steady run shows 35 percent progress once factorization is done.
        If Mstat = 0 Then
            rrg0 = Fw1
            rg1 = 0.35 * Fw1 + 0.65 * Fw2
            ProgressBar1.Value = 100 * rg1 / Fw2
        End If

        ' At most Nall / 3 iterations after conversion to Integer, e.g. 333 for Nall = 1000;
        ' convergence means the residual norm falls to 1e-6 times the norm of the scaled
        ' right-hand side, and the test only counts from the sixth iteration.
        imax = Nall / 3
        dgx0 = 0.000001R
        ReDim pvecw(Nall), wvec(Nall), zvec(Nall), qvecw(Nall)

        drg02 = 0.0R
        ' The starting guess is zero, so the first residual zvec is the scaled right-hand side; Tf
        ' is cleared and reused to hold the solution, and qvecw starts as the preconditioned
        ' residual.
        For i = 1 To Nall
            zvec(i) = Tf(i)
            drg02 = drg02 + Tf(i) * Tf(i)
            Tf(i) = 0.0R
        Next
        drg02 = Math.Sqrt(drg02)
        drgx0 = dgx0 * drg02
        Call PreVecCalc(Nall, zvec, qvecw)
        konv = 0
        Application.DoEvents()

        For ITER = 1 To imax
            text1 = "ICCGｿﾙﾊﾞｰ  ik=" & Str(ITER) & "  "
            Call TimCal(1, date1)
            text1 = text1 & date1
            gra.Clear(Color.White)
            gra.DrawString(text1, Fon, Bru, 1, 1)

            dcg1 = 0.0R
            For i = 1 To Nall
                dcg1 = dcg1 + qvecw(i) * zvec(i)
                pvecw(i) = 0.0R
            Next
            ' pvecw = A times qvecw from lower-triangle storage: each off-diagonal slot adds to
            ' both its row and its column, and the diagonal slot, last in the row, is added once.
            For i = 1 To Nall
                For k = Krowpos(i) To Krowpos(i + 1) - 2
                    ip = Jcolnum(k)
                    pvecw(i) = pvecw(i) + Tk(k) * qvecw(ip)
                    pvecw(ip) = pvecw(ip) + Tk(k) * qvecw(i)
                Next
                pvecw(i) = pvecw(i) + Tk(Krowpos(i + 1) - 1) * qvecw(i)
            Next

            dcg0 = 0.0R
            For i = 1 To Nall
                dcg0 = dcg0 + qvecw(i) * pvecw(i)
            Next
            ' Step length along qvecw: dcg1 is qvecw . zvec and dcg0 is qvecw . A qvecw.
            dcg = dcg1 / dcg0

            For i = 1 To Nall
                Tf(i) = Tf(i) + dcg * qvecw(i)
                zvec(i) = zvec(i) - dcg * pvecw(i)
            Next

            Call PreVecCalc(Nall, zvec, wvec)
            Application.DoEvents()

            dcg0 = 0.0R
            drg0 = 0.0R
            For i = 1 To Nall
                dcg0 = dcg0 + wvec(i) * pvecw(i)
                drg0 = drg0 + qvecw(i) * pvecw(i)
            Next
            ' The next direction is the new preconditioned residual made A-conjugate to the old
            ' one: dzk = -(w . A q) / (q . A q).
            dzk = -dcg0 / drg0

            drg1 = 0.0R
            For i = 1 To Nall
                qvecw(i) = wvec(i) + dzk * qvecw(i)
                drg1 = drg1 + zvec(i) * zvec(i)
            Next
            drg1 = Math.Sqrt(drg1)

            If ITER > 5 And drg1 <= drgx0 Then
                konv = 1
                GoTo LINE2100
            End If
        Next

LINE2100:
        ' konv stays 0 only when all imax iterations ran without meeting the tolerance; the run
        ' then ends after closing the result file.
        If konv = 0 Then
            text1 = "ソルバー計算が収束しません！"
            MsgBox(text1, , "計算エラー")
            SwK.Close()
            End
        End If

        ' Undoes the diagonal scaling, so Tf holds the solution of the unscaled system for the
        ' caller to copy into Tu.
        For i = 1 To Nall
            Tf(i) = Tf(i) * dvec(i)
        Next

        gra.Dispose()
        Fon.Dispose()
        Bru.Dispose()
    End Sub

    '＊＊＊ 実数型などの初期設定処理 ＊＊＊
    Private Sub InitialSet1()
        Dim istep, i, j, k, ie, isurf As Integer, nel_nod As Integer
        ' nel_nod is 8 here, the node count of one element face, because each fixed surface adds
        ' its face nodes; Nvar is the 20 element nodes.
        If KindElem = 0 Then
            nel_nod = 8
            Nvar = 20
        End If
        ' One equation per node and per degree of freedom; Tu starts at zero unless initial data
        ' replaces it.
        Nall = Ndim * Npoint
        ReDim NPrefer(Nvar), Tf(Nall), Tu(Nall)

        ' Point conditions come first in Nrest and ConcFix, then eight entries per fixed surface,
        ' so Nbound = NboundP + 8 * NboundS; a node on more than one listed surface appears once
        ' per surface.
        Nbound = NboundP
        If NboundS > 0 Then
            Nbound = Nbound + NboundS * nel_nod
        End If
        If Nbound > 0 Then
            ReDim Nrest(Nbound), ConcFix(Nbound, Nstep)
            k = 0
            If NboundP > 0 Then
                For i = 1 To NboundP
                    k = k + 1
                    Nrest(k) = NrestP(i)
                    For j = 1 To Nstep
                        ConcFix(k, j) = ConcFixP(i, j)
                    Next
                Next
            End If
            If NboundS > 0 Then
                Dim nods(8) As Integer
                For i = 1 To NboundS
                    ie = KsurfRest(i, 1)
                    isurf = KsurfRest(i, 2)
                    If KindElem = 0 Then
                        Call SurfaceSet(ie, isurf, nods) 'rest surface node
                    End If
                    For j = 1 To nel_nod
                        k = k + 1
                        Nrest(k) = nods(j)
                        For istep = 1 To Nstep
                            ConcFix(k, istep) = ConcFixS(i, istep)
                        Next
                    Next
                Next
            End If
        End If

        'Initial condition
        If InitData > 0 Then
            For i = 1 To Nall
                Tu(i) = ConcInit(i)
            Next
        End If

        ' TUx starts as a copy of the initial field so the first DconcCalc measures change from
        ' it.
        If Mstat > 0 Then
            ReDim Fc(Nall), TUx(Nall)
            For i = 1 To Nall
                TUx(i) = Tu(i)
            Next
        End If

        'ガウス点算出用の設定
        PosGaus(3) = 0.7745967F
        ' Three-point Gauss–Legendre rule: points 0 and plus or minus sqrt(0.6), weights 8/9 and
        ' 5/9, exact for polynomials up to degree five in each direction.
        PosGaus(1) = -PosGaus(3)
        PosGaus(2) = 0.0F
        WeightG(1) = 0.5555556F
        WeightG(3) = WeightG(1)
        WeightG(2) = 0.8888889F
    End Sub

    '＊＊＊ 保存配列用のデータ設定処理 ＊＊＊
    Private Sub InitialSet2()
        Dim i, j, k, k1, manc, numc, nod1, nel_nod As Integer
        Dim ndiag, ideg, ilink, ncoll, knod, iband_deg As Integer
        Dim FW As Single, control As Single, text1 As String

        Dim Kindex() As Integer
        ' Kindex(k) marks node k as sharing an element with the current node i; only marks for k
        ' <= i are read, which gives the lower triangle.
        ReDim Kindex(Npoint)

        If KindElem = 0 Then
            nel_nod = 20
        End If

        ' The first pass only counts slots: each node adds nod1 * Ndim^2 - Ndim * (Ndim - 1) / 2,
        ' since its own diagonal block keeps just its lower triangle; Ndim = 3 with four linked
        ' nodes up to i gives 36 - 3 = 33.
        ndiag = 0
        iband_deg = Ndim * (Ndim - 1) / 2
        For i = 1 To Npoint
            ncoll = i
            ' Clearing entries 1 to i is enough because the count reads no higher entry.
            For k = 1 To ncoll
                Kindex(k) = 0
            Next
            ' Every element is scanned for every node, so each pass costs about Npoint * Nelem *
            ' 20 steps.
            manc = Nelem
            For j = 1 To manc
                numc = 0
                For k = 1 To nel_nod
                    knod = NNelem(j, k)
                    If knod = i Then
                        numc = 1
                        Exit For
                    End If
                Next
                If numc > 0 Then
                    For k1 = 1 To nel_nod
                        knod = NNelem(j, k1) '要素接続行列の読込み
                        Kindex(knod) = 1
                    Next
                End If
            Next

            nod1 = 0
            For k = 1 To ncoll
                If Kindex(k) > 0 Then
                    nod1 = nod1 + 1
                End If
            Next
            ndiag = ndiag + nod1 * Ndim * Ndim - iband_deg
        Next

        NumEff = ndiag

        FW = 1000 * FreeMemoryGet()
        ' control estimates the bytes needed: 8 for Tk, 8 for Rld and 4 for Jcolnum per slot, plus
        ' 5 percent.
        control = 20.0 * NumEff * 1.05
        ' An unsteady run also holds Rkc and Rmc, two more Double arrays of NumEff entries.
        If Mstat > 0 Then control = 36.0 * NumEff * 1.05
        If control > FW Then
            ' The amount shown is control in units of 1e8 rounded down, plus one, over ten: 2.53e9
            ' gives (25 + 1) / 10 = 2.6.
            control = (Int(control / (100000 * 1000)) + 1) / 10
            text1 = "変数の数が大き過ぎるため、配列変数のメモリーが足りません！" & vbCrLf & "反復法で必要な空きメモリー容量は約" & Str(control) & "ＧＢです。"
            MsgBox(text1, , "メモリー不足")
            SwK.Close()
            End
        End If

        ReDim Tk(NumEff), Jcolnum(NumEff), Dd(Nall), Rld(NumEff)
        ' The second pass fills the pattern: for each node and each of its Ndim equations, ilink
        ' walks the global columns node by node, storing Ndim columns per linked lower node, only
        ' ideg columns for node i itself so the diagonal ends the row, and skipping Ndim columns
        ' for unlinked nodes.
        ndiag = 0
        iband_deg = 0
        For i = 1 To Npoint
            ncoll = i
            For k = 1 To ncoll
                Kindex(k) = 0
            Next
            manc = Nelem
            For j = 1 To manc
                numc = 0
                For k = 1 To nel_nod
                    knod = NNelem(j, k) '要素接続行列の読込み
                    If knod = i Then
                        numc = 1
                        Exit For
                    End If
                Next
                If numc > 0 Then
                    For k1 = 1 To nel_nod
                        knod = NNelem(j, k1) '要素接続行列の読込み
                        Kindex(knod) = 1
                    Next
                End If
            Next
            For ideg = 1 To Ndim
                ilink = 0
                iband_deg = iband_deg + 1
                ' Krowpos needs Nall + 1 entries, sized by the Load handler before this call; its
                ' closing entry is set after the last node.
                Krowpos(iband_deg) = ndiag + 1
                For k = 1 To ncoll
                    If Kindex(k) > 0 Then
                        If k = i Then
                            k1 = ideg
                        Else
                            k1 = Ndim
                        End If
                        For k2 = 1 To k1
                            ilink = ilink + 1
                            ndiag = ndiag + 1
                            Jcolnum(ndiag) = ilink
                        Next
                    Else
                        ilink = ilink + Ndim
                    End If
                Next
            Next
            If i = Npoint Then
                Krowpos(iband_deg + 1) = ndiag + 1
            End If
        Next
    End Sub

    '＊＊＊ ヤコビアンと逆行列、補間関数の偏微分の計算処理 ＊＊＊
    Private Sub JacobElem(ByVal ie As Integer, ByVal numg As Integer, ByRef dj As Double)
        Dim j, k As Integer
        Dim dpy, dpys, dpyr, dpyt As Double, text1 As String, nel_nod As Integer
        If KindElem = 0 Then
            nel_nod = 20
        End If

        For j = 1 To 3
            For k = 1 To 3
                RinvJ(j, k) = 0.0R
                RJmat(j, k) = 0.0R
            Next
        Next

        ' TG(numg) is the concentration at this Gauss point interpolated from TE with Shape;
        ' ElemMatrix reads it for the diffusion coefficient.
        TG(numg) = 0.0R

        For i = 1 To nel_nod
            TG(numg) = TG(numg) + TE(i) * Shape(i)
            For j = 1 To 3
                Select Case j
                    Case 1
                        dpy = XE(i)
                    Case 2
                        dpy = YE(i)
                    Case 3
                        dpy = ZE(i)
                End Select
                ' RJmat(a, j) is the derivative of coordinate j with respect to local coordinate
                ' a, so each row is a tangent vector.
                RJmat(1, j) = RJmat(1, j) + Ds(i) * dpy
                RJmat(2, j) = RJmat(2, j) + Dt(i) * dpy
                RJmat(3, j) = RJmat(3, j) + Du(i) * dpy
            Next
        Next

        ' RinvJ is the adjugate of RJmat; it is divided by the determinant only where derivatives
        ' are formed below.
        RinvJ(1, 1) = RJmat(2, 2) * RJmat(3, 3) - RJmat(2, 3) * RJmat(3, 2)
        RinvJ(1, 2) = RJmat(1, 3) * RJmat(3, 2) - RJmat(1, 2) * RJmat(3, 3)
        RinvJ(1, 3) = RJmat(1, 2) * RJmat(2, 3) - RJmat(1, 3) * RJmat(2, 2)
        RinvJ(2, 1) = RJmat(2, 3) * RJmat(3, 1) - RJmat(2, 1) * RJmat(3, 3)
        RinvJ(2, 2) = RJmat(1, 1) * RJmat(3, 3) - RJmat(1, 3) * RJmat(3, 1)
        RinvJ(2, 3) = RJmat(1, 3) * RJmat(2, 1) - RJmat(1, 1) * RJmat(2, 3)
        RinvJ(3, 1) = RJmat(2, 1) * RJmat(3, 2) - RJmat(2, 2) * RJmat(3, 1)
        RinvJ(3, 2) = RJmat(1, 2) * RJmat(3, 1) - RJmat(1, 1) * RJmat(3, 2)
        RinvJ(3, 3) = RJmat(1, 1) * RJmat(2, 2) - RJmat(1, 2) * RJmat(2, 1)

        ' The determinant is expanded along the first row of RJmat with the cofactors from the
        ' first column of RinvJ.
        dpys = RJmat(1, 1) * RinvJ(1, 1)
        dpyr = RJmat(1, 2) * RinvJ(2, 1)
        dpyt = dpys + dpyr
        dj = dpyt + RJmat(1, 3) * RinvJ(3, 1)

        ' A zero or negative determinant stops the run after closing the result file, since the
        ' inverse and the volume weight would have no meaning.
        If dj <= 0.0R Then
            text1 = "計算実行エラー"
            MsgBox("要素" & LTrim(Str(ie)) & "（ガウス点" & LTrim(Str(numg)) & "）でヤコビアン体積が負か０になりました。", MsgBoxStyle.OkOnly, text1)
            SwK.Close()
            End
        Else
            For i = 1 To nel_nod

                For j = 1 To 3
                    ' Global derivatives are the inverse Jacobian times the local ones, e.g. Dx(i)
                    ' = (RinvJ(1,1) Ds + RinvJ(1,2) Dt + RinvJ(1,3) Du) / dj.
                    dpy = RinvJ(j, 1) * Ds(i) + RinvJ(j, 2) * Dt(i)
                    dpy = (dpy + RinvJ(j, 3) * Du(i)) / dj
                    Select Case j
                        Case 1
                            Dx(i) = dpy
                        Case 2
                            Dy(i) = dpy
                        Case 3
                            Dz(i) = dpy
                    End Select
                Next
            Next
        End If
    End Sub

    '＊＊＊ 表面要素のヤコビアン逆行列の計算処理 ＊＊＊
    Private Sub JacobElem2(ByVal ie As Integer, ByVal numg As Integer, ByRef dj As Double, ByVal knode() As Integer)
        Dim j, k, knod, nel_nod As Integer
        Dim dpy As Double

        ' nel_nod is 8, the face nodes listed in knode; coordinates and local derivatives are
        ' picked by local node number.
        If KindElem = 0 Then
            nel_nod = 8
        End If

        For j = 1 To 3
            For k = 1 To 3
                RinvJ(j, k) = 0.0R
                RJmat(j, k) = 0.0R
            Next
        Next

        For i = 1 To nel_nod
            knod = knode(i)
            For j = 1 To 3
                Select Case j
                    Case 1
                        dpy = XE(knod)
                    Case 2
                        dpy = YE(knod)
                    Case 3
                        dpy = ZE(knod)
                End Select
                RJmat(1, j) = RJmat(1, j) + Ds(knod) * dpy
                RJmat(2, j) = RJmat(2, j) + Dt(knod) * dpy
                RJmat(3, j) = RJmat(3, j) + Du(knod) * dpy
            Next
        Next

        ' No determinant or global derivatives are formed here; callers use only a column of
        ' RinvJ.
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

    '＊＊＊ 反復法による解析処理のための前処理 ＊＊＊
    Private Sub PreVecCalc(ByVal nx As Integer, ByVal rvec() As Double, ByRef crvec() As Double)
        Dim k, ix As Integer

        ' Applies the inverse of the incomplete factor to rvec into crvec: a forward sweep by rows
        ' dividing by each pivot, a multiply by each pivot through division by Dd, then a backward
        ' sweep by columns dividing by the pivot again; rvec is only read.
        For i = 1 To nx
            crvec(i) = rvec(i)
        Next
        For i = 1 To nx
            For k = Krowpos(i) To Krowpos(i + 1) - 2
                ix = Jcolnum(k)
                crvec(i) = crvec(i) - Rld(k) * crvec(ix)
            Next
            crvec(i) = crvec(i) / Rld(Krowpos(i + 1) - 1)
        Next
        For i = 1 To nx
            crvec(i) = crvec(i) / Dd(i)
        Next

        ' The backward sweep runs from the last row up, subtracting row i's stored entries from
        ' the lower-numbered equations once x_i is known.
        For i = nx To 1 Step -1
            crvec(i) = crvec(i) / Rld(Krowpos(i + 1) - 1)
            For k = Krowpos(i) To Krowpos(i + 1) - 2
                ix = Jcolnum(k)
                crvec(ix) = crvec(ix) - Rld(k) * crvec(i)
            Next
        Next
    End Sub

    ''' <summary>
    ''' Estimates remaining wall time by proportion: b2 wall seconds took b1 simulated units, so the
    ''' remaining simulated span rsec takes b2 * rsec / b1; 5 s for 2 units with 60 left shows 150
    ''' s.
    ''' </summary>
    Private Sub ReqTime(ByVal rmesh As Single, ByVal rmeshsum As Single, ByVal b1 As Double, ByVal b2 As Single)
        Dim gra As Graphics = PictureBox1.CreateGraphics
        Dim rtim, rsec As Single, text, timer As String, Fon As Font
        timer = ""
        ' A negative elapsed time means midnight was passed, so one day of seconds is added.
        If b2 < 0.0R Then
            b2 = b2 + 86400.0F
        End If
        rsec = rmeshsum - rmesh
        ' With one boundary step the inputs are mesh counts, so the remaining count becomes
        ' simulated time: TimeMax 100, Ntime 10 and mesh 4 give 60.
        If Nstep = 1 Then
            rsec = (TimeMax * rsec) / rmeshsum
        End If
        rtim = (b2 * rsec) / b1
        Call TimConv(timer, rtim)
        text = "残り " + timer
        Fon = New Font("ＭＳ ゴシック", 9)
        gra.Clear(Color.White)
        gra.DrawString(text, Fon, Brushes.Black, 1, 1)
        gra.Dispose()
        Fon.Dispose()
    End Sub

    Private Sub ResFile1U()
        Dim sline As String, ssstr1 As String, ssstr2 As String, ssstr3 As String
        ' Opens Fy for writing; the header records the title, input file, analysis kind and, for
        ' unsteady runs, the time settings.
        SwK = New StreamWriter(Fy)

        SwK.WriteLine("＜＜３次元拡散解析の計算結果＞＞")
        SwK.WriteLine(Title)
        sline = "［入力データファイル］," + Fm
        SwK.WriteLine(sline)
        sline = "解析種類（0:定常、1:非定常）," + Str(Mstat)
        SwK.WriteLine(sline)
        If Mstat > 0 Then
            If Nstep = 1 Then
                ssstr1 = "計算打切り時間"
                ssstr2 = "出力時間メッシュ数"
                sline = ssstr1 + "," + Str(TimeMax) + "," + ssstr2 + "," + Str(Ntime)
                SwK.WriteLine(sline)
            Else
                ssstr1 = "計算サイクル数"
                ssstr2 = "出力サイクル間隔"
                ssstr3 = "境界条件のステップ数"
                sline = ssstr1 + "," + Str(Ncycle) + "," + ssstr2 + "," + Str(Idcycle)
                SwK.WriteLine(sline)
                sline = ssstr3 + "," + Str(Nstep)
                SwK.WriteLine(sline)
            End If
            ssstr1 = "計算時間間隔の初期値"
            ssstr2 = "    計算１回の濃度変化許容値"
            sline = ssstr1 + "," + Str(DtimeInit) + "," + ssstr2 + "," + Str(DconcMax)
            SwK.WriteLine(sline)
        End If
        SwK.WriteLine("-----------------------------------------------")
    End Sub

    Private Sub ResFile2(ByVal mb As Integer)
        Dim sline As String
        ' Records the band width from BandWidth and the slot count from InitialSet2.
        SwK.WriteLine("＊＊＊ 計算結果（反復法） ＊＊＊")
        sline = "バンド幅," + Str(mb)
        SwK.WriteLine(sline)
        sline = "保存配列のインデックス数," + Str(NumEff)
        SwK.WriteLine(sline)
    End Sub

    Private Sub ResFile3(ByVal itime As Integer, ByVal icycle As Integer, ByVal istep As Integer)
        Dim ip, in_sub As Integer, sline As String, toud As Single
        ' Unsteady output starts with the time-mesh number, or the cycle and step, then the
        ' simulated time.
        If Mstat > 0 Then
            If Nstep = 1 Then
                sline = "＜時間メッシュ番号、時間＞,"
                sline = sline + Str(itime) + "," + Str(TimeNew)
            Else
                sline = "＜サイクル番号、ステップ番号、時間＞"
                sline = sline + "," + Str(icycle) + "," + Str(istep)
                sline = sline + "," + Str(TimeNew)
            End If
            SwK.WriteLine(sline)
        End If
        SwK.WriteLine("＜節点番号、濃度＞")
        ' The extremes restart at the first output, the only output of a steady run or the
        ' time-zero output of an unsteady one, taking node 1's value.
        in_sub = 0
        If Mstat = 0 Or TimeNew = 0.0R Then
            in_sub = 1
        End If
        ' One line per node with Tu(ip), so the equation number stands for the node here.
        For ip = 1 To Npoint
            toud = Tu(ip)
            sline = Str(ip) + ",  " + Str(toud)
            SwK.WriteLine(sline)
            If in_sub > 0 Then
                KConcRange(1) = 1
                KConcRange(2) = 1
                ConcRange(1) = toud
                ConcRange(2) = toud
                TConcRange(1) = 0
                TConcRange(2) = 0
                in_sub = 0
            Else
                ' Strict comparisons keep the earliest node and time that reached an extreme;
                ' ElseIf suffices since a value cannot both lower the minimum and raise the
                ' maximum.
                If toud < ConcRange(1) Then
                    KConcRange(1) = ip
                    ConcRange(1) = toud
                    TConcRange(1) = TimeNew
                ElseIf toud > ConcRange(2) Then
                    KConcRange(2) = ip
                    ConcRange(2) = toud
                    TConcRange(2) = TimeNew
                End If
            End If
        Next
    End Sub

    Private Sub ResFile4()
        Dim init, sline As String
        init = "-------------------------------------------------------"
        If Mstat = 0 Then
            sline = "変数項目、    値、            節点番号"
        Else
            sline = "変数項目、    値、            節点番号、   時間"
        End If
        SwK.WriteLine(init)
        SwK.WriteLine("＜最低・最高濃度データ＞")
        SwK.WriteLine(sline)
        CalcRes = "＜最低・最高濃度データ＞" + Cr + sline
        ' Writes the minimum and maximum rows, padded with Space to columns 12, 32 and 44, and
        ' mirrors the block in CalcRes for the final message.
        For ix = 1 To 2

            Select Case ix
                Case 1
                    sline = "濃度Min"
                Case 2
                    sline = "濃度Max"
            End Select

            sline = sline + ",  "
            sline = sline & Space(12 - Len(sline)) & Str(ConcRange(ix)) + ",  "
            If Mstat = 0 Then
                sline = sline & Space(32 - Len(sline)) & Str(KConcRange(ix))
            Else
                sline = sline & Space(32 - Len(sline)) & Str(KConcRange(ix)) + ",  "
                sline = sline & Space(44 - Len(sline)) & Str(TConcRange(ix))
            End If
            SwK.WriteLine(sline)
            CalcRes = CalcRes + Cr + sline
        Next
    End Sub

    ''' <summary>
    ''' Imposes Tu(k) = ub on equation k while keeping the matrix symmetric: each stored entry in
    ''' row k and column k moves its coupling times ub to the other equation's right-hand side and
    ''' is zeroed, then the diagonal becomes 1 and Tf(k) = ub. With ub = 0 only the zeroing happens.
    ''' </summary>
    Private Sub RestCond(ByVal k As Integer, ByVal mb As Integer, ByVal ub As Double)
        Dim im, in_sub, kref, krmax As Integer

        If k > 1 Then
            ' Row k's off-diagonal slots are its couplings to lower equations, whose right-hand
            ' sides lose Tk * ub.
            For ir = Krowpos(k) To Krowpos(k + 1) - 2
                If ir > 0 Then
                    If ub <> 0.0R Then
                        im = Jcolnum(ir)
                        Tf(im) = Tf(im) - Tk(ir) * ub
                    End If
                    Tk(ir) = 0.0R
                End If
            Next
        End If
        ' Couplings to higher equations sit in their rows at column k and are found with
        ' StoreIndex within the band; mb = 11 and k = Nall - 3 give krmax = 4, rows k + 1 to k +
        ' 3.
        If k < Nall Then
            krmax = mb
            If k + mb - 1 > Nall Then
                krmax = Nall - k + 1
            End If
            For in_sub = 2 To krmax
                Call StoreIndex(k + in_sub - 1, k, kref)
                If kref > 0 Then
                    If ub <> 0.0R Then
                        im = k + in_sub - 1
                        Tf(im) = Tf(im) - Tk(kref) * ub
                    End If
                    Tk(kref) = 0.0R
                End If
            Next
        End If

        ' In an unsteady run Tk and Tf are rebuilt from Rkc, Rmc and Fc before each solve, so
        ' these changes last for one solve only.
        kref = Krowpos(k + 1) - 1
        Tk(kref) = 1.0R
        Tf(k) = ub

    End Sub

    ''' <summary>
    ''' Diffusion coefficient of material kmat at concentration concmesh from ConcMat and DiffMat: a
    ''' single column is constant, values outside the table take the end value, and inside, the
    ''' first bracket with concmesh &lt;= ConcMat(kmat, j) is interpolated linearly, so the table
    ''' must ascend.
    ''' </summary>
    Private Sub StateCalc(ByVal kmat As Integer, ByVal concmesh As Double, ByRef diffmesh As Double)
        Dim j As Integer, b2, b1 As Double

        If NMdiv(kmat) = 0 Then
            '第１列のデータのみのとき
            diffmesh = DiffMat(kmat, 0)
        Else
            '2列以上のデータの場合
            If concmesh < ConcMat(kmat, 0) Then
                diffmesh = DiffMat(kmat, 0)
            ElseIf concmesh > ConcMat(kmat, NMdiv(kmat)) Then
                diffmesh = DiffMat(kmat, NMdiv(kmat))
            Else
                For j = 1 To NMdiv(kmat)
                    If concmesh <= ConcMat(kmat, j) Then
                        ' Example: entries 0 -> 2 and 1 -> 4 at concentration 0.25 give b2 = 0.25,
                        ' b1 = 0.75 and (0.25 * 4 + 0.75 * 2) / 1 = 2.5.
                        b2 = concmesh - ConcMat(kmat, j - 1)
                        b1 = ConcMat(kmat, j) - concmesh
                        diffmesh = (b2 * DiffMat(kmat, j) + b1 * DiffMat(kmat, j - 1)) / (b2 + b1)
                        Exit Sub
                    End If
                Next
            End If
        End If
    End Sub

    '＊＊＊ グローバルマトリックスへの格納 ＊＊＊
    Private Sub Store()
        Dim in_sub, jn_sub, jp, jk As Integer
        ' Adds the element's lower triangle into global storage through NPrefer, ordering each
        ' pair so the row is not below the column as StoreIndex needs; the pattern from
        ' InitialSet2 holds every pair of nodes sharing an element.
        For j = 1 To Nvar
            For i = 1 To j
                in_sub = NPrefer(j)
                jn_sub = NPrefer(i)
                If in_sub < jn_sub Then
                    jp = jn_sub
                    jn_sub = in_sub
                    in_sub = jp
                End If
                Call StoreIndex(in_sub, jn_sub, jk) '全体マトリックスの格納位置の計算
                ' A steady run adds straight into Tk; an unsteady run keeps stiffness and mass
                ' apart in Rkc and Rmc so each time step can combine them with its own Dtime.
                If Mstat = 0 Then '定常解析
                    Tk(jk) = Tk(jk) + Ek(j, i) '全体マトリックスへの格納処理
                Else
                    Rkc(jk) = Rkc(jk) + Ek(j, i) '全体マトリックスへの格納処理
                    Rmc(jk) = Rmc(jk) + Em(j, i)
                End If
            Next
        Next
    End Sub

    '＊＊＊ 全体マトリックスの格納位置の計算 ＊＊＊
    Private Sub StoreIndex(ByVal i As Integer, ByVal j As Integer, ByRef kbx As Integer)
        ' Scans row i's ascending column list for column j and returns its slot, or 0 when j is
        ' absent or greater than i; the cost grows with the row length up to column j.
        kbx = 0
        For k = Krowpos(i) To Krowpos(i + 1) - 1
            If Jcolnum(k) = j Then '既に係数マトリクスの成分と等しいならば、
                kbx = k '番号を決定する
                Exit For
            ElseIf Jcolnum(k) > j Then
                '等しくないまでに係数マトリクスの成分より大きいならば、ループを脱出する
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Splits seconds into hours, minutes and seconds, adding 1 before rounding the seconds: 3725.4
    ''' gives 1 h, 2 min and CInt(6.4) = 6 s. Str puts a leading space before each number.
    ''' </summary>
    Private Sub TimConv(ByRef tima As String, ByVal rsec As Single)
        Dim iht, imin, isec As Single
        iht = Int(rsec / 3600)
        rsec = rsec - iht * 3600
        imin = Int(rsec / 60)
        isec = CInt(rsec + 1 - imin * 60)
        tima = Str(iht) + "h" + Str(imin) & "min" & Str(isec) + "s"
    End Sub

    ''' <summary>
    ''' Seconds between two Date values from their time of day with milliseconds; when the calendar
    ''' dates differ, 86400 s is added whatever the number of days between them.
    ''' </summary>
    Private Function TimeLap(ByVal date1 As Date, ByVal date2 As Date) As Single
        Dim sec1, sec2, sec As Single

        If date1.Date <> date2.Date Then
            sec2 = 86400
        End If
        sec1 = 3600 * date1.Hour + 60 * date1.Minute + date1.Second
        sec1 = sec1 + 0.001 * date1.Millisecond
        sec2 = sec2 + 3600 * date2.Hour + 60 * date2.Minute + date2.Second
        sec2 = sec2 + 0.001 * date2.Millisecond
        sec = sec2 - sec1
        TimeLap = sec
    End Function

    ''' <summary>
    ''' Runs the whole analysis when the form loads: setup, assembly, one steady solve or the
    ''' time-stepping loop, output and closing of the form.
    ''' </summary>
    Private Sub Diff3DCal3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim text1, date1 As String
        Dim ie, i, j, k, ir, LP, MB As Integer
        Dim itime, icycle, istep, jcycle, jj, kloop, iin, ot_ch, icase As Integer
        Dim Diff, TIMEM, Fw1p, Za, ZA2, TIMEZ2, MBF As Single
        Dim date0, date2, date3 As Date
        Dim ts1, Qd, rs, TIMEA, dconcx, TIMED, TIMEedt, TIMEedx, TIMEY As Double
        Dim sec0, sec1, sec2 As Double
        Dim gra As Graphics = PictureBox2.CreateGraphics
        Dim Fon As New Font("ＭＳ ゴシック", 9)
        Dim Bru As Brush = New SolidBrush(Color.Black)

        ' The form is shown first so the labels, picture boxes and progress bar can be drawn while
        ' the work runs inside Load.
        Me.Show()
        date1 = ""
        Call TimCal(0, date1)

        Label1.Text = "計算実施中！"
        Label2.Text = "しばらくお待ちください。"
        Label3.Text = ""
        Me.Refresh()

        Fw1 = 0.0
        Fw2 = 100.0

        ' The result file opens before any step that can end the run, since each error path closes
        ' SwK.
        Call ResFile1U()

        text1 = "初期設定処理  "
        Call TimCal(1, date1)
        text1 = text1 + date1
        gra.Clear(Color.White)
        gra.DrawString(text1, Fon, Bru, 1, 1)

        ' Order matters: InitialSet1 sets Nall and Nvar, BandWidth gives MB, Krowpos must be sized
        ' to Nall + 1 before InitialSet2 fills it, and assembly needs the finished pattern.
        Call InitialSet1()
        Call BandWidth(MB)

        ReDim Krowpos(Nall + 1)
        Call InitialSet2()

        Call ResFile2(MB)

        ' Diff is the progress per output mesh, or per simulated time unit with several steps:
        ' TimeStep 10 and 20 with Ncycle 3 give TIMEM 90 and Diff 100 / 90.
        If Mstat > 0 Then
            If Nstep = 1 Then
                Diff = (Fw2 - Fw1) / Ntime
                TIMEM = Ntime
            Else
                ts1 = 0.0R
                For icycle = 1 To Nstep
                    ts1 = ts1 + TimeStep(icycle)
                Next
                TIMEM = Ncycle * ts1
                Diff = (Fw2 - Fw1) / TIMEM
            End If
        End If

        ' Boundary terms go into Tk and Tf first; an unsteady run then copies them to Fc and Rkc
        ' before element terms are added.
        If Nflux > 0 Then
            Call HeatFluxSet(1)
        End If

        itime = 0
        If Mstat > 0 Then '非定常
            ReDim Rkc(NumEff), Rmc(NumEff)

            ' The initial field is written at time zero, which also restarts the extremes; TIMEedt
            ' is the span between targets, TIMEA the next target and TIMED the trial step,
            ' starting at DtimeInit.
            TimeNew = 0.0R
            itime = 0
            icycle = 0
            istep = 0
            Call ResFile3(itime, icycle, istep)
            date0 = Now
            sec0 = 0.0
            date2 = date0
            sec1 = 0.0
            itime = 1
            icycle = 1
            Dtime = DtimeInit
            TIMED = Dtime
            If Nstep = 1 Then
                TIMEedt = TimeMax / Ntime
            Else
                TIMEedt = TimeStep(1)
                jcycle = Idcycle
                sec2 = 0.0R
                date3 = date0
            End If
            TimeNew = Dtime
            TIMEA = TIMEedt
            icase = 0
        End If

        istep = 1
        If Namb > 0 Then
            Call HeatTrans(1)
        End If

        If Mstat > 0 Then
            For i = 1 To Nall
                Fc(i) = Tf(i)
            Next
            For ir = 1 To NumEff
                Rkc(ir) = Tk(ir)
            Next
        End If

        text1 = "要素計算中   "
        Call TimCal(1, date1)

        text1 = text1 + date1
        gra.Clear(Color.White)
        gra.DrawString(text1, Fon, Bru, 1, 1)
        Application.DoEvents()

        iin = 0
        ' DoEvents every hundred elements keeps the form responsive during assembly.
        For ie = 1 To Nelem
            Call ElemMatrix(ie)

            Call Store()

            If iin < 99 Then
                iin = iin + 1
            Else
                Application.DoEvents()
                iin = 0
            End If
        Next

        ' A steady run shows 30 percent once assembly is done.
        If Mstat = 0 Then
            rs = Fw1
            Fw1p = 0.7 * Fw1 + 0.3 * Fw2
            ProgressBar1.Value = 100 * Fw1p / Fw2
        End If

        kloop = 0
        Do
            If Mstat > 0 Then '非定常
                Application.DoEvents()
                iin = 0
                ' Trapezoidal (Crank–Nicolson) system: Tk = K + 2M/Dtime and Tf = 2F - (K -
                ' 2M/Dtime) u_old, with F constant over the step. The first loop covers row k up
                ' to its diagonal, the StoreIndex loop the entries of rows k + 1 to k + MB - 1 at
                ' column k, the symmetric upper part.
                For k = 1 To Nall
                    Tf(k) = 2.0R * Fc(k)
                    For ir = Krowpos(k) To Krowpos(k + 1) - 1
                        ts1 = Rkc(ir)
                        i = Jcolnum(ir)
                        Tf(k) = Tf(k) - (ts1 - Rmc(ir) * 2.0R / Dtime) * Tu(i)
                    Next
                    jj = k + MB - 1
                    If jj > Nall Then
                        jj = Nall
                    End If
                    For j = k + 1 To jj
                        Call StoreIndex(j, k, ir)
                        If ir > 0 Then
                            ts1 = Rkc(ir)
                            Tf(k) = Tf(k) - (ts1 - Rmc(ir) * 2.0R / Dtime) * Tu(j)
                        End If
                    Next
                    For ir = Krowpos(k) To Krowpos(k + 1) - 1
                        Tk(ir) = Rkc(ir) + Rmc(ir) * 2.0R / Dtime
                    Next
                    If iin < 999 Then
                        iin = iin + 1
                    Else
                        Application.DoEvents()
                        iin = 0
                    End If
                Next
            End If

            If Nbound > 0 Then
                For LP = 1 To Nbound
                    ' The fixed value goes to the node's first equation, Ndim * (node - 1) + 1,
                    ' using the column for the current boundary step.
                    i = Nrest(LP)
                    k = Ndim * (i - 1) + 1
                    Qd = ConcFix(LP, istep)
                    Call RestCond(k, MB, Qd)
                Next
            End If

            ' ICCGsolver consumes Tk and Tf and leaves the solution in Tf.
            Call ICCGsolver(MB)

            For i = 1 To Nall
                Tu(i) = Tf(i)
            Next

            Application.DoEvents()

            ' A steady run writes once and leaves the loop.
            If Mstat = 0 Then '定常
                Call ResFile3(itime, icycle, istep)
                kloop = 1
            Else '非定常
                If Nstep = 1 Then
                    date3 = date0
                    sec2 = sec0
                End If

                ' date0 and sec0 take the previous wall time and simulated time, date2 and sec1
                ' the current ones, for the remaining-time estimate.
                date0 = date2
                sec0 = sec1
                date2 = Now
                sec1 = TimeNew
                ' A target counts as reached within 0.01 percent of TIMEA, and TimeNew is then
                ' snapped onto it.
                If TimeNew > 0.9999 * TIMEA Then
                    TimeNew = TIMEA
                    ot_ch = 0
                    ' With one boundary step each target is written; otherwise every step of cycle
                    ' jcycle is written, jcycle moving on by Idcycle after the last step and
                    ' capped at Ncycle, so Idcycle 2 with Ncycle 5 writes cycles 2, 4 and 5.
                    If Nstep = 1 Then
                        ot_ch = 1
                    ElseIf icycle = jcycle Then
                        ot_ch = 1
                        If istep = Nstep Then
                            jcycle = jcycle + Idcycle
                            If jcycle > Ncycle Then
                                jcycle = Ncycle
                            End If
                        End If
                    End If
                    If ot_ch > 0 Then
                        Call ResFile3(itime, icycle, istep)
                    End If
                    ' Za is the mesh count reached for one boundary step, or else the simulated
                    ' time, with ZA2 the span just finished.
                    If Nstep = 1 Then
                        Za = itime
                    Else
                        ZA2 = TIMEA - Za
                        Za = TIMEA
                    End If
                    ' TIMEY is the simulated span and TIMEZ2 its wall time for ReqTime; with one
                    ' boundary step, a span shorter than Dtime falls back to the last solve alone.
                    If Nstep = 1 Then
                        TIMEY = sec0 - sec2
                        If TIMEY >= Dtime Then
                            TIMEZ2 = TimeLap(date3, date0)
                        Else
                            TIMEY = Dtime
                            TIMEZ2 = TimeLap(date0, date2)
                        End If
                    Else
                        TIMEY = sec1 - sec2
                        TIMEZ2 = TimeLap(date3, date2)
                    End If

                    Call ReqTime(Za, TIMEM, TIMEY, TIMEZ2)

                    rs = Fw1
                    If Nstep = 1 Then
                        Fw1 = Fw1 + Diff
                    Else
                        Fw1 = Fw1 + ZA2 * Diff
                    End If
                    ProgressBar1.Value = 100 * Fw1 / Fw2
                    ' Moves to the next target: the next output mesh, or the next step, wrapping
                    ' to step 1 of the next cycle; icase = 1 forces reassembly with that step's
                    ' boundary data and a fresh DtimeInit.
                    If Nstep = 1 Then
                        itime = itime + 1
                        TIMEA = TimeMax * itime / Ntime
                    Else
                        If istep < Nstep Then
                            istep = istep + 1
                        Else
                            icycle = icycle + 1
                            istep = 1
                        End If
                        TIMEA = TIMEA + TimeStep(istep)
                        icase = 1
                    End If

                End If

                ' The loop ends after the last output mesh or after cycle Ncycle.
                If Nstep = 1 Then
                    If itime > Ntime Then
                        kloop = 1
                    End If
                ElseIf icycle > Ncycle Then
                    kloop = 1
                End If

                If kloop = 0 Then  '**計算を継続する場合の処理
                    ' Step-size control: while the trial step is below the target span, it doubles
                    ' when the last solve used it in full and the largest change since the last
                    ' check is under half DconcMax, capped at TIMEedt; Dtime 0.1 and change 0.3
                    ' with DconcMax 1 give 0.2. Within one boundary step the trial step only
                    ' grows.
                    If TIMED < TIMEedt Then
                        Call DconcCalc(dconcx)
                        If TIMED = Dtime Then
                            If dconcx = 0.0R Or dconcx < 0.5 * DconcMax Then
                                TIMED = 2.0 * Dtime
                            End If
                            If TIMED > 0.999 * TIMEedt Then
                                TIMED = TIMEedt
                            End If
                        End If
                        For i = 1 To Nall
                            TUx(i) = Tu(i)
                        Next
                    End If
                    ' Steps end exactly on the target: a remaining span under 1.001 * TIMED is
                    ' taken whole, so 0.2005 left with TIMED 0.2 is one step of 0.2005.
                    TIMEedx = TIMEA - TimeNew
                    If icase = 0 Then
                        If TIMEedx < 1.001 * TIMED Then
                            Dtime = TIMEedx
                        Else
                            Dtime = TIMED
                        End If
                    Else
                        ' A new boundary step restarts the timers and the step size from
                        ' DtimeInit, with TIMEedt set to that step's length.
                        date0 = Now
                        sec0 = TimeNew
                        date2 = date0
                        sec1 = 0.0
                        sec2 = sec0
                        date3 = date0
                        Dtime = DtimeInit
                        TIMED = Dtime
                        TIMEedt = TimeStep(istep)
                    End If
                    TimeNew = TimeNew + Dtime

                    ' Matrices are rebuilt when the coefficient depends on concentration (NMdivMax
                    ' > 0) or a new boundary step began; otherwise the earlier Rkc, Rmc and Fc are
                    ' reused. Element matrices take the current Tu through TE.
                    If NMdivMax > 0 Or icase > 0 Then
                        icase = 0
                        For k = 1 To Nall
                            Tf(k) = 0.0R
                            Fc(k) = 0.0R
                        Next
                        For ir = 1 To NumEff
                            Tk(ir) = 0.0R
                            Rkc(ir) = 0.0R
                            Rmc(ir) = 0.0R
                        Next
                        If Nflux > 0 Then
                            Call HeatFluxSet(istep)
                        End If
                        If Namb > 0 Then
                            Call HeatTrans(istep)
                        End If
                        For k = 1 To Nall
                            Fc(k) = Tf(k)
                        Next
                        For ir = 1 To NumEff
                            Rkc(ir) = Tk(ir)
                        Next
                        text1 = "要素計算中   "
                        Call TimCal(1, date1)
                        text1 = text1 + date1
                        gra.Clear(Color.White)
                        gra.DrawString(text1, Fon, Bru, 1, 1)
                        Application.DoEvents()

                        iin = 0
                        For ie = 1 To Nelem
                            Call ElemMatrix(ie)
                            Call Store()
                            If iin < 99 Then
                                iin = iin + 1
                            Else
                                Application.DoEvents()
                                iin = 0
                            End If
                        Next
                    End If
                End If
            End If

            text1 = "ﾙｰﾌﾟ終了   "
            Call TimCal(1, date1)
            text1 = text1 + date1
            gra.Clear(Color.White)
            gra.DrawString(text1, Fon, Bru, 1, 1)
        Loop While kloop <> 1

        ' After the loop the extremes are written and the result file closed; with KindBatch not 0
        ' no message box appears and Kfinish is set to 1 instead.
        Call ResFile4()

        ProgressBar1.Value = 100
        Call TimCal(1, date1)

        MBF = Int(FreeMemoryGet() / 1000.0R)
        text1 = "END   " + date1 + "   " + Str(MBF) + "MB free"
        SwK.WriteLine(text1)
        SwK.Close()
        Label1.Text = "計算終了！"
        Label2.Text = "計算結果をファイルへ出力しました。"
        Label3.Text = text1
        text1 = "計算が終了しました。"
        Me.BringToFront()
        text1 = text1 & Cr & CalcRes

        If KindBatch = 0 Then
            MsgBox(text1, , "計算確認")
        Else
            Kfinish = 1
        End If

        gra.Dispose()

        '解析の終了
        Me.Close()

    End Sub

End Class
