' Edits a model's boundary and start data in one grid, in up to four stages chosen by KStage:
' velocity/pressure constraints on nodes, the same constraints on element faces, a body-force
' acceleration, and initial velocity/pressure values at every node. For each stage, a Disp method
' copies shared arrays into a string DataTable bound to DataGrid1, and a Store method parses that
' table back into the arrays with Val. Button1 stores the current stage and moves to the next
' stage that has data. Paste, undo-paste, bulk copy and file load each store the grid first,
' change the arrays, then rebuild the table. Inum and Jnum carry the scroll position across those
' rebuilds, and Kchange marks grid activity so Button1 knows to store before leaving a stage.
Imports System.IO

Public Class Diff3DDat2F

    ''' <summary>
    ''' Snapshot of the grid's cell text, indexed (column, row), taken by PasteTreat just before it
    ''' writes pasted values, so CancelTreat can put the arrays back; column 0 (the running number)
    ''' is not captured.
    ''' </summary>
    Private DataBuf(,) As String
    ''' <summary>
    ''' Zero-based grid row and column that each Disp method scrolls to and that PasteTreat and
    ''' CancelTreat make current, so the view stays put when the table is rebuilt.
    ''' </summary>
    Private Inum As Integer
    Private Jnum As Integer
    ''' <summary>
    ''' Set to 1 by any key or mouse-up in the grid and by bulk copy or file load; Button1 runs the
    ''' stage's Store method only when it is above zero, then resets it.
    ''' </summary>
    Private Kchange As Integer
    ''' <summary>
    ''' Stage that was showing at the last paste; CancelTreat refuses to restore DataBuf into a
    ''' different stage's arrays.
    ''' </summary>
    Private KStageP As Integer
    ''' <summary>
    ''' Table currently bound to the grid; every Store method reads from it, so each Disp method
    ''' must replace it along with the DataSource.
    ''' </summary>
    Private Dtx As New DataTable

    ''' <summary>
    ''' Shows one row with the three acceleration components; ButtonDisp(0) hides the copy, paste
    ''' and file buttons for this stage.
    ''' </summary>
    Private Sub ADatDisp()
        Dim Dt As New DataTable
        Dim dr As DataRow
        Dim j As Integer
        Label1.Text = "物体力の加速度の入力"
        Label2.Text = ""
        Label3.Text = ""
        Call ButtonDisp(0)
        Dt.MinimumCapacity = 1
        Dt.Columns.Add("項目", GetType(String))
        Dt.Columns.Add("Ｘ方向", GetType(String))
        Dt.Columns.Add("Ｙ方向", GetType(String))
        Dt.Columns.Add("Ｚ方向", GetType(String))
        dr = Dt.NewRow
        dr(0) = "加速度"
        For j = 1 To 3
            ' Str puts a leading space before non-negative numbers, which Val ignores when the
            ' value is read back.
            dr(j) = Str(Accel(j))
        Next
        Dt.Rows.Add(dr)
        Dtx = Dt
        DataGrid1.DataSource = Dtx
    End Sub

    Private Sub ADatStore()
        Dim j As Integer
        For j = 1 To 3
            ' Column 0 holds the row caption, so components come from columns 1 to 3; text that
            ' does not parse becomes 0 through Val.
            Accel(j) = Val(Dtx.Rows(0).Item(j))
        Next
    End Sub

    ''' <summary>
    ''' Column layout: 0 is the running number, 1 the node number, and component j uses column 2j
    ''' for its fix flag and 2j+1 for its value; with NdimV = 4 the P flag is column 8 and its value
    ''' column 9.
    ''' </summary>
    Private Sub BDatDisp()
        Dim Dt As New DataTable
        Dim dr As DataRow
        Dim i As Integer
        Dim j As Integer
        Dim jj As Integer
        Dim s1 As String
        Dim s2 As String
        s1 = ""
        s2 = ""
        Label1.Text = "速度・圧力固定の節点の入力"
        Label2.Text = "［拘束値］0：固定しない、 1：固定する"
        Label3.Text = "節点番号に-1を入力すると、その行を削除・前詰めします。"
        Call ButtonDisp(2)
        Dt.MinimumCapacity = NboundPV
        Dt.Columns.Add("固定番号", GetType(String))
        Dt.Columns.Add("節点番号", GetType(String))
        For j = 1 To NdimV
            If j = 1 Then
                s1 = "U拘束"
                s2 = "U値"
            ElseIf j = 2 Then
                s1 = "V拘束"
                s2 = "V値"
            ElseIf j = 3 Then
                s1 = "W拘束"
                s2 = "W値"
            ElseIf j = 4 Then
                s1 = "P拘束"
                s2 = "P値"
            End If
            Dt.Columns.Add(s1, GetType(String))
            Dt.Columns.Add(s2, GetType(String))
        Next
        ' Table row i-1 holds constraint i, because the arrays start at 1 and DataTable rows start
        ' at 0.
        For i = 1 To NboundPV
            dr = Dt.NewRow
            dr(0) = Str(i)
            dr(1) = Str(NrestPV(i))
            For j = 1 To NdimV
                jj = 2 * j
                dr(jj) = Str(JfixP(i, j))
                dr(jj + 1) = Str(VfixP(i, j))
            Next
            Dt.Rows.Add(dr)
        Next
        Dtx = Dt
        DataGrid1.DataSource = Dtx
        DataGrid1.FirstDisplayedScrollingRowIndex = Inum
        DataGrid1.FirstDisplayedScrollingColumnIndex = Jnum
    End Sub

    ''' <summary>
    ''' Reads every row back using BDatDisp's column layout, then drops rows whose node number is
    ''' negative, so -1 typed in column 1 deletes that constraint and the rows below move up.
    ''' </summary>
    Private Sub BDatStore()
        Dim nn As Integer
        Dim i As Integer
        Dim j As Integer
        Dim jj As Integer
        Dim ii As Integer
        Dim jx As Integer
        Dim jfix2(,) As Integer
        Dim vfix2(,) As Single
        Dim nrest2() As Integer
        jx = 0
        For i = 1 To NboundPV
            ii = i - 1
            nn = CInt(Val(Dtx.Rows(ii).Item(1)))
            NrestPV(i) = nn
            ' jx counts surviving rows; only if it falls short of NboundPV is the compaction below
            ' run.
            If nn >= 0 Then
                jx = jx + 1
            End If
            For j = 1 To NdimV
                jj = 2 * j
                JfixP(i, j) = CInt(Val(Dtx.Rows(ii).Item(jj)))
                VfixP(i, j) = Val(Dtx.Rows(ii).Item(jj + 1))
            Next
        Next
        If jx < NboundPV Then
            '節点拘束が削除された時
            ReDim nrest2(NboundPV)
            ReDim jfix2(NboundPV, NdimV)
            ReDim vfix2(NboundPV, NdimV)
            For i = 1 To NboundPV
                nrest2(i) = NrestPV(i)
                For j = 1 To NdimV
                    jfix2(i, j) = JfixP(i, j)
                    vfix2(i, j) = VfixP(i, j)
                Next
            Next
            ' ReDim without Preserve clears the arrays, which is why every row was first copied
            ' into the temporary arrays.
            ReDim NrestPV(jx)
            ReDim JfixP(jx, NdimV)
            ReDim VfixP(jx, NdimV)
            jx = 0
            ' Survivors keep their order: node numbers 5, -1, 7 with NboundPV = 3 become entries 1
            ' and 2 holding 5 and 7, and the count drops to 2.
            For i = 1 To NboundPV
                If nrest2(i) >= 0 Then
                    jx = jx + 1
                    NrestPV(jx) = nrest2(i)
                    For j = 1 To NdimV
                        JfixP(jx, j) = jfix2(i, j)
                        VfixP(jx, j) = vfix2(i, j)
                    Next
                End If
            Next
            NboundPV = jx
            NboundPVb = jx
        End If
    End Sub

    ''' <summary>
    ''' Same as BDatDisp but column 1 is the element number and column 2 the face number, so
    ''' component j moves to columns 2j+1 (flag) and 2j+2 (value); with NdimV = 4 the columns run to
    ''' 10.
    ''' </summary>
    Private Sub BSDatDisp()
        Dim Dt As New DataTable
        Dim dr As DataRow
        Dim i As Integer
        Dim j As Integer
        Dim jj As Integer
        Dim s0 As String
        Dim s1 As String
        Dim s2 As String
        s1 = ""
        s2 = ""
        Label1.Text = "速度・圧力固定の面の入力"
        s0 = "［拘束値］0：固定しない、 1：固定する、-1：固定する"
        Label2.Text = s0 + "（強制非壁面、速度固定のみ）"
        Label3.Text = "要素番号に-1を入力すると、その行を削除・前詰めします。"
        Call ButtonDisp(2)
        Dt.MinimumCapacity = NboundSV
        Dt.Columns.Add("固定番号", GetType(String))
        Dt.Columns.Add("要素番号", GetType(String))
        Dt.Columns.Add("面番号", GetType(String))
        For j = 1 To NdimV
            If j = 1 Then
                s1 = "U拘束"
                s2 = "U値"
            ElseIf j = 2 Then
                s1 = "V拘束"
                s2 = "V値"
            ElseIf j = 3 Then
                s1 = "W拘束"
                s2 = "W値"
            ElseIf j = 4 Then
                s1 = "P拘束"
                s2 = "P値"
            End If
            Dt.Columns.Add(s1, GetType(String))
            Dt.Columns.Add(s2, GetType(String))
        Next
        For i = 1 To NboundSV
            dr = Dt.NewRow
            dr(0) = Str(i)
            dr(1) = Str(KsurfRestV(i, 1))
            dr(2) = Str(KsurfRestV(i, 2))
            For j = 1 To NdimV
                jj = 2 * j + 1
                dr(jj) = Str(JfixS(i, j))
                dr(jj + 1) = Str(VfixS(i, j))
            Next
            Dt.Rows.Add(dr)
        Next
        Dtx = Dt
        DataGrid1.DataSource = Dtx
        DataGrid1.FirstDisplayedScrollingRowIndex = Inum
        DataGrid1.FirstDisplayedScrollingColumnIndex = Jnum
    End Sub

    ''' <summary>
    ''' Mirror of BDatStore for face constraints: a negative element number in column 1 removes the
    ''' row, and the face number in column 2 travels with its row during compaction.
    ''' </summary>
    Private Sub BSDatStore()
        Dim nn As Integer
        Dim i As Integer
        Dim j As Integer
        Dim jj As Integer
        Dim ii As Integer
        Dim ix As Integer
        Dim jfix2(,) As Integer
        Dim vfix2(,) As Single
        Dim ksurfrest2(,) As Integer
        ix = 0
        For i = 1 To NboundSV
            ii = i - 1
            nn = CInt(Val(Dtx.Rows(ii).Item(1)))
            KsurfRestV(i, 1) = nn
            If nn >= 0 Then
                ix = ix + 1
            End If
            KsurfRestV(i, 2) = CInt(Val(Dtx.Rows(ii).Item(2)))
            For j = 1 To NdimV
                jj = 2 * j + 1
                JfixS(i, j) = CInt(Val(Dtx.Rows(ii).Item(jj)))
                VfixS(i, j) = Val(Dtx.Rows(ii).Item(jj + 1))
            Next
        Next
        ' The element and face numbers are both copied, since ReDim below empties KsurfRestV.
        If ix < NboundSV Then
            '面拘束が削除された時
            ReDim ksurfrest2(NboundSV, 2)
            ReDim jfix2(NboundSV, NdimV)
            ReDim vfix2(NboundSV, NdimV)
            For i = 1 To NboundSV
                For j = 1 To 2
                    ksurfrest2(i, j) = KsurfRestV(i, j)
                Next
                For j = 1 To NdimV
                    jfix2(i, j) = JfixS(i, j)
                    vfix2(i, j) = VfixS(i, j)
                Next
            Next
            ReDim KsurfRestV(ix, 2)
            ReDim JfixS(ix, NdimV)
            ReDim VfixS(ix, NdimV)
            ix = 0
            For i = 1 To NboundSV
                If ksurfrest2(i, 1) >= 0 Then
                    ix = ix + 1
                    For j = 1 To 2
                        KsurfRestV(ix, j) = ksurfrest2(i, j)
                    Next
                    For j = 1 To NdimV
                        JfixS(ix, j) = jfix2(i, j)
                        VfixS(ix, j) = vfix2(i, j)
                    Next
                End If
            Next
            NboundSV = ix
            NboundSVb = ix
        End If
    End Sub

    ''' <summary>
    ''' kind 0 hides Button3 to Button7; kind 2 shows Button3 (bulk copy) and Button5 to Button7
    ''' (copy, paste, undo paste); kind 3 also shows Button4 (file load).
    ''' </summary>
    Private Sub ButtonDisp(ByVal kind As Integer)
        If kind < 2 Then
            Button3.Visible = False
            Button3.Enabled = False
            Button4.Visible = False
            Button4.Enabled = False
        Else
            Button3.Visible = True
            Button3.Enabled = True
            If kind = 3 Then
                Button4.Visible = True
                Button4.Enabled = True
            Else
                Button4.Visible = False
                Button4.Enabled = False
            End If
        End If
        If kind = 0 Then
            Button5.Visible = False
            Button5.Enabled = False
            Button6.Visible = False
            Button6.Enabled = False
            Button7.Visible = False
            Button7.Enabled = False
        Else
            Button5.Visible = True
            Button5.Enabled = True
            Button6.Visible = True
            Button6.Enabled = True
            Button7.Visible = True
            Button7.Enabled = True
        End If
    End Sub

    ''' <summary>
    ''' Undoes the last paste by writing the DataBuf snapshot back into the arrays of the stage it
    ''' was taken in, then redrawing that stage.
    ''' </summary>
    Private Sub CancelTreat()
        Dim i As Integer
        Dim ii As Integer
        Dim j As Integer
        Dim jj As Integer
        ' DataBuf's column layout belongs to the stage that was pasted into, so it cannot be
        ' applied to another stage.
        If KStage <> KStageP Then
            MsgBox("貼り付けたデータ種類が異なります！", , "操作エラー")
            Exit Sub
        End If
        Select Case KStage
            Case 1
                '速度・圧力拘束の節点の入力
                For i = 1 To NboundPV
                    ii = i - 1
                    ' DataBuf column numbers equal grid column numbers, so the same 2j and 2j+1
                    ' arithmetic as the Disp methods applies.
                    NrestPV(i) = CInt(DataBuf(1, ii))
                    For j = 1 To NdimV
                        jj = 2 * j
                        JfixP(i, j) = CInt(Val(DataBuf(jj, ii)))
                        VfixP(i, j) = Val(DataBuf(jj + 1, ii))
                    Next
                Next
                Call BDatDisp()
            Case 2
                '速度・圧力拘束の面の入力
                For i = 1 To NboundSV
                    ii = i - 1
                    KsurfRestV(i, 1) = CInt(Val(DataBuf(1, ii)))
                    KsurfRestV(i, 2) = CInt(Val(DataBuf(2, ii)))
                    For j = 1 To NdimV
                        jj = 2 * j + 1
                        JfixS(i, j) = CInt(Val(DataBuf(jj, ii)))
                        VfixS(i, j) = Val(DataBuf(jj + 1, ii))
                    Next
                Next
                Call BSDatDisp()
            Case 4
                '速度・圧力の初期値データの入力
                For i = 1 To Npoint
                    ii = i - 1
                    For j = 1 To NdimV
                        Vinit(i, j) = Val(DataBuf(j, ii))
                    Next
                Next
                Call VinitDisp()
        End Select
        ' DataGridView.Item takes (column, row), hence Jnum before Inum.
        DataGrid1.CurrentCell = DataGrid1.Item(Jnum, Inum)
    End Sub

    ''' <summary>
    ''' Finds a block headed by the velocity/pressure marker line, skips the header line after it,
    ''' then reads Npoint comma-separated lines; field 0 of each is skipped and fields 1 to NdimV go
    ''' into Vinit. Only kind 0 reads values.
    ''' </summary>
    Private Sub CfileInputU(ByVal fxx As String, ByVal kind As Integer, ByVal ntimeb As Integer, ByVal itime As Integer)
        'データファイルから初期値または前回値データの入力
        'kind=0：初期値、=1：前回値、=2：完結データ
        Dim br As StreamReader
        Dim s As String
        Dim i As Integer
        Dim j As Integer
        Dim jx As Integer
        Dim sa() As String
        br = New StreamReader(fxx)
        Try
            ' With ntimeb = 0 the first marker is taken; otherwise markers are counted from 0 and
            ' the one numbered itime is taken, so itime = 2 uses the third block.
            If ntimeb = 0 Then
                '初期データからの読み込み
                Do
                    s = br.ReadLine()
                    ' Running out of lines before the marker is reached raises
                    ' EndOfStreamException, which Button4 catches as a read error.
                    If s Is Nothing Then Throw New EndOfStreamException()
                    If s = "＊＊ 速度・圧力等の出力 ＊＊" Then Exit Do
                Loop
            Else
                jx = 0
                Do
                    s = br.ReadLine()
                    If s Is Nothing Then Throw New EndOfStreamException()
                    If s = "＊＊ 速度・圧力等の出力 ＊＊" Then
                        If jx = itime Then Exit Do
                        jx = jx + 1
                    End If
                Loop
            End If
            '読み込み実行
            s = br.ReadLine()
            Select Case kind
                Case 0 '初期データの読み込み
                    For i = 1 To Npoint
                        s = br.ReadLine()
                        sa = s.Split(","c)
                        For j = 1 To NdimV
                            Vinit(i, j) = CSng(sa(j))
                        Next
                    Next
            End Select
        Finally
            ' The reader is closed whether the read succeeds or throws.
            br.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads the file's header: field 1 of the fourth line gives mstatb, and only when that is
    ''' above zero does field 3 of the fifth line set ntimeb; otherwise the caller's ntimeb is left
    ''' as it was.
    ''' </summary>
    Private Sub CfileSpecU(ByVal fxx As String, ByRef mstatb As Integer, ByRef ntimeb As Integer)
        '//////////////////////////////////////////////////////////////////////////
        'データファイルの条件を確認する。
        'mstatb=0：非定常（STEADY）問題
        'mstatb=1：初期条件から定常,
        'mstatb=2：前回値から定常,
        'mstatb=3：完結データの読み込み
        '//////////////////////////////////////////////////////////////////////////
        Dim br As StreamReader
        Dim s As String
        Dim sa() As String
        br = New StreamReader(fxx)
        Try
            s = br.ReadLine()
            s = br.ReadLine()
            s = br.ReadLine()
            s = br.ReadLine()
            sa = s.Split(","c)
            mstatb = CInt(sa(1))
            If mstatb > 0 Then
                s = br.ReadLine()
                sa = s.Split(","c)
                ntimeb = CInt(sa(3))
            End If
        Finally
            br.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes the DataBuf snapshot to a text file in DirOpen, one line per grid row starting with
    ''' the row number, then stops in the debugger.
    ''' </summary>
    Private Sub Debug1(imax As Integer, jmax As Integer)
        Dim fnumd As Integer
        Dim s As String
        Dim i As Integer
        Dim j As Integer
        fnumd = FreeFile()
        s = DirOpen + "\Diff3Ddebug1.dat"
        FileOpen(fnumd, s, OpenMode.Output)

        s = "DataBuf(,)の出力"
        WriteLine(fnumd, s)
        WriteLine(fnumd, "行番号、各列の値")
        For i = 0 To imax
            s = Str(i + 1)
            For j = 0 To jmax
                s = s + ",  " + DataBuf(j, i)
            Next
            ' PrintLine writes the joined text unquoted, while the WriteLine calls above put
            ' quotes around their strings.
            PrintLine(fnumd, s)
        Next
        FileClose(fnumd)
        System.Diagnostics.Debugger.Break()
    End Sub

    ''' <summary>
    ''' Pastes clipboard text into the arrays, starting at the current cell: lines split on CR (LF
    ''' removed) and fields on tab or comma, matching text copied from a spreadsheet or from
    ''' Button5.
    ''' </summary>
    Private Sub PasteTreat()
        Dim colx As Integer, rowx As Integer,  'DataGridの列番号と行番号
            rowImax As Integer,  'DataBufの行の上限番号
            colJmax As Integer,  'DataBufの列の上限番号
            rowS As Integer,  'DataGridのコピー元行番号
            colS As Integer,  'DataGridのコピー元列番号
            rowB As Integer,  'データの格納先番号
            jstring As Integer,  '１データ行内の項目数
            iline As Integer,  'クリップボード内のデータ行数
            ii As Integer,  'カウンタ
            jj As Integer,  'カウンタ
            j As Integer  '一時的な整数
        Dim s As String,
            sl() As String, 'クリップボードの各行が入る
            sxx() As String 'クリップボードの１行の内容が入る
        Dim sw() As Char = {ControlChars.Cr}, 'クリップボード内の行の区切り
            se() As Char = {ControlChars.Tab, ","c} '行内の項目の区切り
        If Clipboard.GetDataObject().GetDataPresent(DataFormats.Text) = False Then
            MsgBox("クリップボードのデータ形式が違います！", , "データエラー")
            Exit Sub
        End If
        ' Removing LF first turns CRLF line ends into plain CR, so one Split gives the lines.
        s = Clipboard.GetText().Replace(ControlChars.Lf, "") 'クリップボードの中身を取得
        sl = s.Split(sw) '改行でデータを分割
        iline = sl.Length
        ' Text ending in a line break leaves an empty last element, which is not counted as a row.
        If sl(iline - 1) = "" Then
            iline = iline - 1
        End If
        colS = DataGrid1.CurrentCell.ColumnIndex
        rowS = DataGrid1.CurrentCell.RowIndex
        Inum = rowS '再描画時の行番号指定
        Jnum = colS '再描画時の列番号指定
        KStageP = KStage
        ' Storing the grid first makes the arrays match any typing not yet stored, so the snapshot
        ' and the pasted values start from what is on screen; colJmax is the last grid column
        ' index, e.g. 9 for nodes with NdimV = 4.
        Select Case KStage
            Case 1
                '速度・圧力拘束の節点の入力
                Call BDatStore()
                rowImax = NboundPV - 1
                colJmax = 2 * NdimV + 1
            Case 2
                '速度・圧力拘束の面の入力
                Call BSDatStore()
                rowImax = NboundSV - 1
                colJmax = 2 * NdimV + 2
            Case 4
                '速度・圧力の初期値データの入力
                Call VinitStore()
                rowImax = Npoint - 1
                colJmax = 4
        End Select
        ' The snapshot is sized for the stage's whole table, so CancelTreat can restore every row.
        ReDim DataBuf(colJmax, rowImax)
        For ii = 0 To rowImax
            For jj = 1 To colJmax
                DataBuf(jj, ii) = CStr(DataGrid1(jj, ii).Value)
            Next
        Next
        Select Case KStage
            Case 1
                '速度・圧力拘束の節点の入力
                For ii = 0 To iline - 1
                    rowx = rowS + ii
                    ' Rows past the end of the table are dropped rather than added; the paste
                    ' never grows the constraint or node count.
                    If rowx > rowImax Then Exit For
                    rowB = rowx + 1
                    sxx = sl(ii).Split(se) 'クリップボードの１行を項目に分割
                    jstring = sxx.Length - 1
                    For jj = 0 To jstring
                        colx = colS + jj
                        ' Fields landing on column 0 (the running number) or beyond the last
                        ' column are skipped.
                        If colx <= colJmax And colx > 0 Then
                            If colx = 1 Then
                                NrestPV(rowB) = CInt(Val(sxx(jj)))
                            Else
                                ' The column number picks array and component: even columns are
                                ' fix flags and odd ones values, and Int(j/2) gives the component,
                                ' so column 5 sets VfixP(row, 2) and column 4 sets JfixP(row, 2).
                                j = colx
                                colx = CInt(Int(j / 2))
                                If j Mod 2 = 0 Then
                                    JfixP(rowB, colx) = CInt(Val(sxx(jj)))
                                Else
                                    VfixP(rowB, colx) = Val(sxx(jj))
                                End If
                            End If
                        End If
                    Next
                Next
                Call BDatDisp()
            Case 2
                '速度・圧力拘束の面の入力
                For ii = 0 To iline - 1
                    rowx = rowS + ii
                    If rowx > rowImax Then Exit For
                    rowB = rowx + 1
                    sxx = sl(ii).Split(se) 'クリップボードの１行を項目に分割
                    jstring = sxx.Length - 1
                    For jj = 0 To jstring
                        colx = colS + jj
                        If colx <= colJmax And colx > 0 Then
                            If colx = 1 Then
                                KsurfRestV(rowB, 1) = CInt(Val(sxx(jj)))
                            ElseIf colx = 2 Then
                                KsurfRestV(rowB, 2) = CInt(Val(sxx(jj)))
                            Else
                                ' Subtracting 1 shifts face columns onto the node layout: column 5
                                ' gives j = 4, a flag for component 2; column 6 gives j = 5, its
                                ' value.
                                j = colx - 1
                                colx = CInt(Int(j / 2))
                                If j Mod 2 = 0 Then
                                    JfixS(rowB, colx) = CInt(Val(sxx(jj)))
                                Else
                                    VfixS(rowB, colx) = Val(sxx(jj))
                                End If
                            End If
                        End If
                    Next
                Next
                Call BSDatDisp()
            Case 4
                '速度・圧力の初期値データの入力
                For ii = 0 To iline - 1
                    rowx = rowS + ii
                    If rowx > rowImax Then Exit For
                    rowB = rowx + 1
                    sxx = sl(ii).Split(se) 'クリップボードの１行を項目に分割
                    jstring = sxx.Length - 1
                    For jj = 0 To jstring
                        colx = colS + jj
                        ' Initial-value columns 1 to 4 map straight to Vinit's second index.
                        If colx <= colJmax And colx > 0 Then
                            Vinit(rowB, colx) = Val(sxx(jj))
                        End If
                    Next
                Next
                Call VinitDisp()
        End Select
        DataGrid1.CurrentCell = DataGrid1.Item(Jnum, Inum)
    End Sub

    ''' <summary>
    ''' Shows initial values with four value columns, after first overwriting Vinit at constrained
    ''' nodes with their fixed values, so the grid shows fixed values there.
    ''' </summary>
    Private Sub VinitDisp()
        Dim Dt As New DataTable
        Dim dr As DataRow
        Dim j As Integer
        Dim i As Integer
        Dim ii As Integer
        Dim nface As Integer
        Dim if1 As Integer
        Dim if2 As Integer
        Dim nex(8) As Integer
        Dim vx As Single
        nface = 0
        ' Face constraints are spread over nodes only when KindElem is 0; otherwise nface stays 0
        ' and the inner loop below does nothing.
        If KindElem = 0 Then
            nface = 8
        End If
        Label1.Text = "速度・圧力の初期値データの入力"
        Label2.Text = "速度・圧力固定の節点は固定値を示します。"
        Label3.Text = ""
        Call ButtonDisp(3)
        Dt.MinimumCapacity = Npoint
        Dt.Columns.Add("節点番号", GetType(String))
        Dt.Columns.Add("初期U", GetType(String))
        Dt.Columns.Add("初期V", GetType(String))
        Dt.Columns.Add("初期W", GetType(String))
        Dt.Columns.Add("初期P", GetType(String))

        '拘束条件の割付
        If NboundPV > 0 Then
            '節点拘束の場合
            For ii = 1 To NboundPV
                if1 = NrestPV(ii)
                For j = 1 To NdimV
                    If JfixP(ii, j) <> 0 Then
                        Vinit(if1, j) = VfixP(ii, j)
                    End If
                Next
            Next
        End If

        ' Applied after the nodal pass, so where a node is fixed both ways the face value is what
        ' stays in Vinit.
        If NboundSV > 0 Then
            '境界面拘束の場合
            For ii = 1 To NboundSV
                if1 = KsurfRestV(ii, 1)
                if2 = KsurfRestV(ii, 2)
                If KindElem = 0 Then
                    ' After this call nex(1) to nex(8) are used as node numbers of the given
                    ' element's face.
                    Call SurfaceSet(if1, if2, nex)
                End If
                For j = 1 To NdimV
                    If JfixS(ii, j) <> 0 Then
                        vx = VfixS(ii, j)
                        For i = 1 To nface
                            Vinit(nex(i), j) = vx
                        Next
                    End If
                Next
            Next
        End If

        For ii = 1 To Npoint
            dr = Dt.NewRow
            dr(0) = Str(ii)
            For j = 1 To NdimV
                dr(j) = Str(Vinit(ii, j))
            Next
            Dt.Rows.Add(dr)
        Next
        Dtx = Dt
        DataGrid1.DataSource = Dtx
        DataGrid1.FirstDisplayedScrollingRowIndex = Inum
        DataGrid1.FirstDisplayedScrollingColumnIndex = Jnum
    End Sub

    ''' <summary>
    ''' Reads component columns 1 to NdimV of each table row into Vinit; column 0 (node number) is
    ''' ignored.
    ''' </summary>
    Private Sub VinitStore()
        Dim i As Integer
        Dim j As Integer
        For i = 1 To Npoint
            For j = 1 To NdimV
                Vinit(i, j) = Val(Dtx.Rows(i - 1).Item(j))
            Next
        Next
    End Sub

    ''' <summary>
    ''' Stores the current stage if the grid was touched, then moves KStage forward past stages that
    ''' have nothing to edit.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim ijdata As Integer
        If Kchange > 0 Then
            '入力データの格納
            Select Case KStage
                Case 1
                    Call BDatStore()
                Case 2
                    Call BSDatStore()
                Case 3
                    Call ADatStore()
                Case 4
                    Call VinitStore()
            End Select
        End If
        KStage = KStage + 1
        If KStage < 5 Then
            ijdata = 0
            ' Stage 2 is skipped when there are no face constraints, stage 3 when there is no body
            ' force, and stage 4 when InitDataV is 0, which leads to stage 5; from stage 1 with
            ' NboundSV = 0 and KBodyForce = 1 the form goes to stage 3.
            Do While ijdata = 0
                Select Case KStage
                    Case 2
                        If NboundSV = 0 Then
                            KStage = KStage + 1
                        Else
                            ijdata = 1
                        End If
                    Case 3
                        If KBodyForce = 0 Then
                            KStage = KStage + 1
                        Else
                            ijdata = 1
                        End If
                    Case 4
                        If InitDataV = 0 Then
                            KStage = KStage + 1
                        End If
                        ijdata = 1
                End Select
            Loop
        End If
        ' The next stage opens at the top-left with no pending change.
        Inum = 0
        Jnum = 0
        Kchange = 0
        Select Case KStage
            Case 2
                Call BSDatDisp()
            Case 3
                Call ADatDisp()
            Case 4
                Call VinitDisp()
            ' Past the last stage the form hands over to Diff3DDat1 and closes itself.
            Case 5
                'データ表示に戻る
                Dim Dat1 As New Diff3DDat1
                Dat1.Show()
                Me.Close()
            Case Else
                Exit Sub
        End Select
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        '  3D-Disp に戻る
        Dim Dat0 As New Diff3DDat0
        Dat0.Show()
        Me.Close()
    End Sub

    ''' <summary>
    ''' Repeats a copy dialog: source row n1, target rows n2 to n3, all 1-based, e.g. 2, 5, 7 copies
    ''' row 2 into rows 5, 6 and 7. Flags and values are copied (on faces also the face number), but
    ''' never the node or element number.
    ''' </summary>
    Private Sub Button3_Click(sender As Object, e As EventArgs) Handles Button3.Click
        '一括コピーのボタンがクリックされた時の処理
        Const ew As String = "データ入力が間違っています！"
        Dim s As String = ""
        Dim s0 As String
        Dim s1 As String
        Dim s2 As String
        Const ss As String = vbCrLf
        Dim s4 As String
        Dim i As Integer
        Dim j As Integer
        Dim kj As Integer
        Dim nf As Integer
        Dim mmax As Integer
        Dim n1 As Integer
        Dim n2 As Integer
        Dim n3 As Integer
        ' Button3 is visible only in stages 1, 2 and 4, so stage 3 needs no case here.
        Select Case KStage
            Case 1  '速度・圧力拘束の節点の入力
                Call BDatStore()
                s = "固定番号"
                mmax = NboundPV
            Case 2 '速度・圧力拘束の面の入力
                Call BSDatStore()
                s = "固定番号"
                mmax = NboundSV
            Case 4
                Call VinitStore()
                s = "節点番号"
                mmax = Npoint
        End Select
        s0 = "次の３項目を入力します。"
        s0 = s0 + ss + "  1)コピー元の" + s
        s0 = s0 + ss + "  2)コピー先の開始" + s
        s0 = s0 + ss + "  3)コピー先の終了" + s
        s0 = s0 + ss + "先ず、コピー元の" + s + "を入力してください。"
        s0 = s0 + ss + "終了させる場合は、-1を入れてください。"
        s0 = s0 + ss
        s1 = "データをコピーしました。"
        s1 = s1 + ss
        kj = 0
        Do
            If kj = 0 Then
                s2 = s0 + ss
            Else
                s2 = s1 + s0
            End If
            s2 = s2 + ss
            Try
                s4 = InputBox(s2, "一括コピー")
                ' An empty answer, as from Cancel, ends the dialog as -1 does.
                If s4 = "" Then Exit Do
                n1 = CInt(Val(s4))
            Catch
                Exit Do
            End Try
            If n1 < 0 Then Exit Do
            s2 = "次に、コピー先の開始" + s + "を入力してください。"
            Try
                s4 = InputBox(s2, "一括コピー")
                If s4 = "" Then Exit Do
                n2 = CInt(Val(s4))
            Catch
                Exit Do
            End Try
            s2 = "最後に、コピー先の終了" + s + "を入力してください。"
            Try
                s4 = InputBox(s2, "一括コピー")
                If s4 = "" Then Exit Do
                n3 = CInt(Val(s4))
            Catch
                Exit Do
            End Try
            For i = 1 To 3
                Select Case i
                    Case 1
                        nf = n1
                    Case 2
                        nf = n2
                    Case 3
                        nf = n3
                End Select
                ' Each of the three numbers must lie between 1 and the row count mmax.
                If nf < 1 Or nf > mmax Then
                    MsgBox(ew, , "データエラー")
                    Exit Do
                End If
            Next
            If n3 < n2 Then
                MsgBox(ew, , "データエラー")
                Exit Do
            End If
            Select Case KStage
                Case 1  '速度・圧力拘束の節点の入力
                    For i = n2 To n3
                        For j = 1 To NdimV
                            JfixP(i, j) = JfixP(n1, j)
                            VfixP(i, j) = VfixP(n1, j)
                        Next
                    Next
                Case 2 '速度・圧力拘束の面の入力
                    For i = n2 To n3
                        KsurfRestV(i, 2) = KsurfRestV(n1, 2)
                        For j = 1 To NdimV
                            JfixS(i, j) = JfixS(n1, j)
                            VfixS(i, j) = VfixS(n1, j)
                        Next
                    Next
                Case 4
                    For i = n2 To n3
                        For j = 1 To NdimV
                            Vinit(i, j) = Vinit(n1, j)
                        Next
                    Next
            End Select
            kj = 1
        Loop
        ' Flags the data as changed so it is kept, and sets Kchange so Button1 stores the redrawn
        ' grid.
        KdataChange = 1
        Kchange = 1
        ' The display scrolls to the first target row, or to the top when none was given.
        If n2 < 1 Or n2 > mmax Then n2 = Math.Min(1, mmax)
        Inum = n2 - 1
        ' The current horizontal scroll is kept while the rows are rebuilt.
        Jnum = DataGrid1.FirstDisplayedScrollingColumnIndex
        Select Case KStage
            Case 1  '速度・圧力拘束の節点の入力
                Call BDatDisp()
            Case 2 '速度・圧力拘束の面の入力
                Call BSDatDisp()
            Case 4
                Call VinitDisp()
        End Select
    End Sub

    ''' <summary>
    ''' Loads initial values from a result file, asking which time step to use when the file has
    ''' more than one.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        'ファイル読み込ボタンがクリックされた時の処理
        Dim fx As String
        Dim s As String
        Dim s1 As String
        Dim fxx As String = ""
        Dim fx1 As String = ""
        Dim mstatb As Integer
        Dim ntimeb As Integer
        Dim ntimex As Integer
        Dim nprow As Integer
        ' Suggests a .rep file named after the current model when Fm is set.
        If Fm <> "" Then
            FileName(Fm, fxx)
            fx1 = fxx + ".rep"
        End If
        ' KfileOK is cleared before the dialog and set only by the FileOk handler, so a cancelled
        ' dialog skips the load.
        KfileOK = 0
        OpenFileDialog1.Filter = "すべてのファイル(*.*)|*.*|データファイル(*.rep)|*.rep"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.FileName = fx1
        OpenFileDialog1.ShowDialog()
        If KfileOK > 0 Then
            fx = OpenFileDialog1.FileName
            Try
                ' Opening and closing once checks the file can be read before any parsing.
                Dim br As New StreamReader(fx)
                br.Close()
            Catch
                KfileOK = 0
                MsgBox("指定されたデータファイルが開けません！", , "オープンエラー")
                Exit Sub
            End Try
            Try
                Call CfileSpecU(fx, mstatb, ntimeb)
            Catch
                MsgBox("指定されたデータファイルを読み込めません！", , "データエラー")
                Exit Sub
            End Try
            ' With mstatb = 0, ntimeb keeps its initial 0, so CfileInputU takes the first block in
            ' the file.
            If mstatb = 0 Then
                'STEADY問題
                ntimex = 0
            Else
                s = "Diffusion3D解析の時間メッシュ数は" + Str(ntimeb) + "です。"
                s = s + ControlChars.CrLf
                s = s + "使用する時間メッシュ番号を指定してください。"
                ntimex = ntimeb
                Do
                    nprow = 0
                    Try
                        ' The default answer is the last time mesh. A number above ntimeb or below 0
                        ' is asked for again, and an empty answer cancels loading.
                        s1 = InputBox(s, "メッシュ指定", CStr(ntimex))
                        If s1 = "" Then Exit Sub
                        ntimex = CInt(Val(s1))
                    Catch
                        ' An input error ends the prompt loop and the load goes on with the last
                        ' accepted ntimex.
                        Exit Do
                    End Try
                    If ntimex > ntimeb Or ntimex < 0 Then
                        s = "指定の計算メッシュ番号がオーバーです！"
                        MsgBox(s, , "入力エラー")
                        nprow = 1
                    End If
                Loop While nprow > 0
            End If
            Try
                Call CfileInputU(fx, 0, ntimeb, ntimex)
            Catch
                ' Values read before the fault are put back from the table as it is shown.
                Call VinitStore()
                MsgBox("指定されたデータファイルを読み込めません！", , "データエラー")
                Exit Sub
            End Try
            KdataChange = 1
            Kchange = 1
            Inum = 0
            Jnum = 0
            Call VinitDisp()
        End If
    End Sub

    ''' <summary>
    ''' Opens at the first stage that has data in the same order Button1 uses; with none, goes
    ''' straight on to Diff3DDat1.
    ''' </summary>
    Private Sub Diff3DDat2F_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        If NboundPV > 0 Then
            KStage = 1
            Call BDatDisp()
        ElseIf NboundSV > 0 Then
            KStage = 2
            Call BSDatDisp()
        ElseIf KBodyForce > 0 Then
            KStage = 3
            Call ADatDisp()
        ElseIf InitDataV > 0 Then
            KStage = 4
            Call VinitDisp()
        Else
            Dim Dat1 As New Diff3DDat1
            Dat1.Show()
            Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' Ctrl+V runs the paste; any key, including arrows, marks the grid as changed.
    ''' </summary>
    Private Sub DataGrid1_KeyDown(sender As Object, e As KeyEventArgs) Handles DataGrid1.KeyDown
        If (e.Modifiers And Keys.Control) = Keys.Control Then
            If e.KeyCode = Keys.V Then
                'クリップボードのデータの貼り付け処理  Ctrl + V で呼び出される
                Call PasteTreat()
            End If
        End If
        KdataChange = 1
        Kchange = 1
    End Sub

    ''' <summary>
    ''' A click may start an edit, so it is counted as a change too.
    ''' </summary>
    Private Sub DataGrid1_MouseUp(sender As Object, e As MouseEventArgs) Handles DataGrid1.MouseUp
        KdataChange = 1
        Kchange = 1
    End Sub

    Private Sub Button5_Click(sender As Object, e As EventArgs) Handles Button5.Click
        'クリップボードにコピー
        Clipboard.SetDataObject(DataGrid1.GetClipboardContent())
    End Sub

    Private Sub Button6_Click(sender As Object, e As EventArgs) Handles Button6.Click
        'クリップボードのデータを貼り付け
        Call PasteTreat()
    End Sub

    Private Sub Button7_Click(sender As Object, e As EventArgs) Handles Button7.Click
        '貼り付けの取り消し
        Call CancelTreat()
    End Sub

    ''' <summary>
    ''' Runs only when the dialog is accepted; Button4 reads the flag after ShowDialog returns.
    ''' </summary>
    Private Sub OpenFileDialog1_FileOk(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        KfileOK = 1
    End Sub

End Class
