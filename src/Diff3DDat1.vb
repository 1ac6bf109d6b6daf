''' <summary>
''' Lets the user view and edit how many fixed-point, fixed-surface, flux and ambient concentration
''' boundary entries the model uses, plus an initial-data setting, all held in shared variables. On
''' load it fills the text boxes and copies the current counts into the variables ending in b. When
''' the form is applied, SpecSet reads the boxes, compares them with those copies, sets KdataChange
''' on any difference, and grows shared arrays whose count increased. Next goes on to Diff3DDat2,
''' and Back leaves without applying.
''' </summary>
Public Class Diff3DDat1
    '濃度境界物理量データ設定画面

    Dim Initb As Integer

    ''' <summary>
    ''' Grows the ambient-face arrays without losing existing rows. It copies rows 1 to Nambb into
    ''' local arrays, ReDims to Namb rows (which clears everything), then copies those rows back.
    ''' With Nambb 3 and Namb 5, rows 1 to 3 keep their values and rows 4 and 5 start at zero.
    ''' </summary>
    Private Sub ADatSet()
        '周囲濃度境界面データの要素数を更新

        Dim i, j, Kface(Nambb, 2) As Integer
        Dim Xyzamb(Nambb, Nstep), Ambcon(Nambb, Nstep) As Single

        For i = 1 To Nambb
            For j = 1 To 2
                Kface(i, j) = KsurfAmb(i, j)
            Next j
            For j = 1 To Nstep
                Xyzamb(i, j) = Alpha(i, j)
                Ambcon(i, j) = ConcAmb(i, j)
            Next j
        Next i
        ReDim KsurfAmb(Namb, 2), Alpha(Namb, Nstep), ConcAmb(Namb, Nstep)
        For i = 1 To Nambb
            For j = 1 To 2
                KsurfAmb(i, j) = Kface(i, j)
            Next j
            For j = 1 To Nstep
                Alpha(i, j) = Xyzamb(i, j)
                ConcAmb(i, j) = Ambcon(i, j)
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Uses the same copy, ReDim and restore steps for the fixed-point arrays, keeping the first
    ''' NboundPb entries.
    ''' </summary>
    Private Sub BDatSet()
        '特定点濃度固定データの要素数を更新

        Dim i, j, NpointF(NboundPb) As Integer
        Dim ConcF(NboundPb, Nstep) As Single

        For i = 1 To NboundPb
            NpointF(i) = NrestP(i)
            For j = 1 To Nstep
                ConcF(i, j) = ConcFixP(i, j)
            Next j
        Next i
        ReDim NrestP(NboundP), ConcFixP(NboundP, Nstep)
        For i = 1 To NboundPb
            NrestP(i) = NpointF(i)
            For j = 1 To Nstep
                ConcFixP(i, j) = ConcF(i, j)
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Uses the same steps for the fixed-surface arrays, going from NboundSb to NboundS rows.
    ''' </summary>
    Private Sub BSDatSet()
        '特定面濃度固定データの要素数を更新

        Dim i, j, Kface(NboundSb, 2) As Integer
        Dim ConcF(NboundSb, Nstep) As Single

        For i = 1 To NboundSb
            For j = 1 To 2
                Kface(i, j) = KsurfRest(i, j)
            Next j
            For j = 1 To Nstep
                ConcF(i, j) = ConcFixS(i, j)
            Next j
        Next i
        ReDim KsurfRest(NboundS, 2), ConcFixS(NboundS, Nstep)
        For i = 1 To NboundSb
            For j = 1 To 2
                KsurfRest(i, j) = Kface(i, j)
            Next j
            For j = 1 To Nstep
                ConcFixS(i, j) = ConcF(i, j)
            Next j
        Next i
    End Sub

    ''' <summary>
    ''' Uses the same steps for the flux-face arrays, going from Nfluxb to Nflux rows.
    ''' </summary>
    Private Sub HDatSet()
        '特定面流外向法線方向流量境界データの要素数を更新

        Dim i, j, Kface(Nfluxb, 2) As Integer
        Dim PF(Nfluxb, Nstep) As Single

        For i = 1 To Nfluxb
            For j = 1 To 2
                Kface(i, j) = KsurfFlux(i, j)
            Next j
            For j = 1 To Nstep
                PF(i, j) = Pnorm(i, j)
            Next j
        Next i
        ReDim KsurfFlux(Nflux, 2), Pnorm(Nflux, Nstep)
        For i = 1 To Nfluxb
            For j = 1 To 2
                KsurfFlux(i, j) = Kface(i, j)
            Next j
            For j = 1 To Nstep
                Pnorm(i, j) = PF(i, j)
            Next j
        Next i
    End Sub

    Private Sub SpecSet()
        '指定画面のデータを取り込み、入力データのチェックを行う

        NboundP = Val(TextBox6.Text)
        NboundS = Val(TextBox7.Text)
        If NboundPb <> NboundP Or NboundSb <> NboundS Then
            KdataChange = 1
        End If
        If KindFmove = 0 Then
            'ダルシー則移流拡散の場合
            Nflux = Val(TextBox8.Text)
            Namb = Val(TextBox9.Text)
            '要素数を超えた場合, メインプログラムで定義した配列の要素数を更新
            If Nflux > Nfluxb Then HDatSet()
            If Namb > Nambb Then ADatSet()
        Else
            'スラグ移流の場合
            Nflux = 0 : Namb = 0
        End If
        If Nfluxb <> Nflux Or Nambb <> Namb Then KdataChange = 1
        InitData = Val(TextBox12.Text)
        If Initb <> InitData Then KdataChange = 1
        If NboundP > NboundPb Then BDatSet()
        If NboundS > NboundSb Then BSDatSet()
        ' ConcInit is allocated only when initial data switches on from zero, so later edits do
        ' not clear an existing array.
        If InitData > 0 AndAlso Initb = 0 Then ReDim ConcInit(Npoint)
        ' The copies are updated last because the resize helpers above use them as the old sizes.
        NboundPb = NboundP : NboundSb = NboundS : Nfluxb = Nflux : Nambb = Namb
        Initb = InitData
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        SpecSet()
        Dim newdisp As Diff3DDat2 = New Diff3DDat2
        newdisp.Show()
        Me.Close()
    End Sub

    ''' <summary>
    ''' SpecSet is not called, so edits made on this form are dropped.
    ''' </summary>
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        If KindFmove > 0 Then
            Dim newdisp As Diff3DDat1F = New Diff3DDat1F
            newdisp.Show()
        Else
            Dim newdisp As Diff3DDat0 = New Diff3DDat0
            newdisp.Show()
        End If
        Me.Close()
    End Sub

    Private Sub Diff3DDat1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' Hides the flux and ambient boxes for slug advection, which matches the zeros that
        ' SpecSet forces.
        If KindFmove > 0 Then
            'スラグ移流拡散方程式の場合
            Label10.Visible = False : Label11.Visible = False
            TextBox8.Visible = False : TextBox8.Enabled = False
            TextBox9.Visible = False : TextBox9.Enabled = False
        Else
            'ダルシー則移流拡散方程式の場合
            Label10.Visible = True : Label11.Visible = True
            TextBox8.Visible = True : TextBox8.Enabled = True
            TextBox9.Visible = True : TextBox9.Enabled = True
            TextBox8.Text = LTrim(Str(Nflux))
            TextBox9.Text = LTrim(Str(Namb))
        End If
        TextBox6.Text = LTrim(Str(NboundP))
        TextBox7.Text = LTrim(Str(NboundS))
        TextBox12.Text = LTrim(Str(InitData))
        NboundPb = NboundP : NboundSb = NboundS : Nfluxb = Nflux : Nambb = Namb
        Initb = InitData
    End Sub
End Class
