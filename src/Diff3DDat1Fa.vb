' Lets the user edit the shared values Rou and Rmyu in two text boxes and, when Kvisc is nonzero,
' the coefficients Avisc as one grid row (A0..A2 or A0..A5) for the formula that Kvisc picks. Load
' fills the controls and calls VDatDisp, which binds the one-row table Dtx. VDatStore reads that
' row back into Avisc. Button1 writes everything back and opens Diff3DDat2F. PasteTreat and
' CancelTreat share DataBuf as a one-step undo of row 0, and Kchange and KdataChange record
' possible edits.
Option Strict Off
Public Class Diff3DDat1Fa
    ''' <summary>
    ''' Undo snapshot of grid row 0, indexed (column, row). It is filled only by PasteTreat, so it
    ''' stays Nothing until the first paste and CancelTreat does nothing before that.
    ''' </summary>
    Dim DataBuf(,) As String
    ''' <summary>
    ''' First visible row and column, saved by PasteTreat and reapplied by VDatDisp. Both are still
    ''' zero at load.
    ''' </summary>
    Dim Inum As Integer
    Dim Jnum As Integer
    ''' <summary>
    ''' Set to 1 once the grid may have been edited. Button1 reads Avisc back from the grid only
    ''' when it is set.
    ''' </summary>
    Dim Kchange As Integer
    ''' <summary>
    ''' The one-row table bound to DataGrid1. It stays empty when Kvisc is 0, because VDatDisp is
    ''' then not called.
    ''' </summary>
    Dim Dtx As New DataTable

    Private Sub CancelTreat()

        Dim I As Integer
        Dim N As Integer

        If DataBuf Is Nothing Then
            Exit Sub
        End If

        ' Kvisc 1 uses A0..A2 (last index 2), and 2 or 3 use A0..A5. Any other value leaves N at
        ' 0. The same mapping is repeated in every method and must match the columns VDatDisp
        ' builds.
        Select Case Kvisc
            Case 1
                N = 2
            Case 2
                N = 5
            Case 3
                N = 5
        End Select


        ' Only row 0 is restored, using the strings saved just before the paste.
        For I = 0 To N
            DataGrid1.Item(I, 0).Value = DataBuf(I, 0)
        Next


    End Sub

    Private Sub PasteTreat()

        Dim ColArray() As String
        Dim LineArray() As String
        Dim J, Jx As Integer
        Dim I, Ix, IIx, IInum As Integer
        Dim JJx, NJnum As Integer
        Dim Inumx, N As Integer
        Dim StrCr() As Char = {vbCr}
        Dim StrSep() As Char = {vbTab, ","}

        'クリップボードに文字列が書き込まれているか？
        Dim nlLine As String
        If Clipboard.GetDataObject.GetDataPresent(DataFormats.Text) = False Then
            MsgBox("クリップボードのデータ形式が違います！", , "データエラー")
            Exit Sub
        Else
            'クリップボード内容の取得
            nlLine = Clipboard.GetText()
            ' Windows CR LF endings become CR alone, so the split gives one entry per line. A
            ' trailing line break adds an empty last entry.
            nlLine = nlLine.Replace(vbLf, "")
            LineArray = nlLine.Split(StrCr)
        End If


        'データグリッドに貼り付け
        Jx = LineArray.Length
        JJx = DataGrid1.CurrentCell.ColumnIndex
        IIx = DataGrid1.CurrentCell.RowIndex

        Inum = DataGrid1.FirstDisplayedScrollingRowIndex
        Jnum = DataGrid1.FirstDisplayedScrollingColumnIndex
        ' Copies the current grid values into Avisc before pasting. The pasted values reach Avisc
        ' only when VDatStore runs again from Button1.
        Call VDatStore()
        ' Row 0 is the last writable row, because the table holds one row. So only that row is
        ' snapshotted and pasted into.
        Inumx = 0

        Select Case Kvisc
            Case 1
                N = 2
            Case 2
                N = 5
            Case 3
                N = 5
        End Select


        'Undo用配列設定
        ReDim DataBuf(N, Inumx)
        For I = 0 To Inumx
            For J = 0 To N
                DataBuf(J, I) = DataGrid1.Item(J, I).Value
            Next
        Next

        For I = 0 To Jx - 1
            Ix = IIx + I
            If Ix > Inumx Then
                Exit For
            End If

            ' Tab and comma both separate cells, so spreadsheet copies and comma lists paste the
            ' same way.
            ColArray = LineArray(I).Split(StrSep)
            For J = 0 To ColArray.Length - 1
                Jx = JJx + J
                If Jx <= N Then
                    '貼り付け
                    DataGrid1.Item(Jx, Ix).Value = ColArray(J)
                End If
            Next
        Next


    End Sub

    Private Sub VDatDisp()

        Dim Dtw As New DataTable
        Dim S As String
        Dim I As Integer
        Dim Dr As DataRow
        Dim N As Integer

        Select Case Kvisc
            Case 1
                N = 2
            Case 2
                N = 5
            Case 3
                N = 5
        End Select


        'データテーブルの作成
        Dtw.MinimumCapacity = 1 '一行目を表とする時は必要
        '列の作成と列ヘッダ−の設定
        For I = 0 To N
            ' Str puts a leading space before non-negative numbers, so LTrim is needed to get the
            ' names A0, A1 and so on.
            S = "A" & LTrim(Str(I))
            Dtw.Columns.Add(S, GetType(String))
        Next

        '行の作成と各行の値の設定
        Dr = Dtw.NewRow()

        For I = 0 To N
            ' Cells hold Str text, which has the leading space and always uses a period as the
            ' decimal separator.
            Dr.Item(I) = Str(Avisc(I))
        Next
        Dtw.Rows.Add(Dr)

        'データテーブルを結合するDataGridViewに関連付ける
        Dtx = Dtw
        ' Grid edits land in this table's row 0, which is where VDatStore reads from.
        DataGrid1.DataSource = Dtx

        '画面のセット（スクロール位置)
        DataGrid1.FirstDisplayedScrollingRowIndex = Inum
        DataGrid1.FirstDisplayedScrollingColumnIndex = Jnum

    End Sub

    Private Sub VDatStore()

        Dim I As Integer
        Dim N As Integer

        '全てのデータ再読込み
        Select Case Kvisc
            Case 1
                N = 2
            Case 2
                N = 5
            Case 3
                N = 5
        End Select


        For I = 0 To N

            ' Val parses leading numeric text and gives 0 for text it cannot read, so a blank or
            ' non-numeric cell becomes 0.
            Avisc(I) = Val(Dtx.Rows(0)(I))

        Next

    End Sub

    Private Sub Diff3DDat1Fa_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load

        TextBox1.Text = LTrim(Str(Rou))
        TextBox4.Text = LTrim(Str(Rmyu))


        ' With no coefficients, the grid and buttons 3 to 5 are hidden and disabled and VDatDisp
        ' is skipped.
        If Kvisc = 0 Then
            Label6.Visible = False
            Label7.Visible = False
            Label8.Visible = False
            DataGrid1.Visible = False
            DataGrid1.Enabled = False
            Button3.Visible = False
            Button3.Enabled = False
            Button4.Visible = False
            Button4.Enabled = False
            Button5.Visible = False
            Button5.Enabled = False

            Exit Sub
        Else

            Dim S1, S2 As String

            Label6.Visible = True
            Label7.Visible = True

            Select Case Kvisc
                Case 1
                    ' The labels show the formula that the coefficient columns belong to. The long
                    ' forms are split across Label7 and Label8.
                    Label7.Text = "1)μ=A0*EXP(A1*Temp)*(GD^A2)"
                    Label8.Visible = False
                Case 2
                    Label8.Visible = True
                    S1 = "2)LGT(μ)=A0+A1*LGT(GD)+A2*Temp"
                    S2 = "+A3*(LGT(GD)^2)+A4*LGT(GD)*Temp+A5*(Temp^2)"
                    Label7.Text = S1
                    Label8.Text = S2
                ' Covers 3 and any other nonzero value.
                Case Else
                    Label8.Visible = True
                    S1 = "3)LOG(μ)=A0+A1*LOG(GD)+A2*Temp"
                    S2 = "+A3*(LOG(GD)^2)+A4*LOG(GD)*Temp+A5*(Temp^2)"
                    Label7.Text = S1
                    Label8.Text = S2
            End Select


            DataGrid1.Visible = True
            DataGrid1.Enabled = True
            Button3.Visible = True
            Button3.Enabled = True
            Button4.Visible = True
            Button4.Enabled = True
            Button5.Visible = True
            Button5.Enabled = True
            Call VDatDisp()

        End If

    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click

        Dim S As Single

        S = Rou
        ' The old value is kept in S so that KdataChange is raised only on a real difference.
        ' Unreadable text becomes 0.
        Rou = Val(TextBox1.Text)
        If S <> Rou Then
            KdataChange = 1
        End If
        S = Rmyu
        Rmyu = Val(TextBox4.Text)
        If S <> Rmyu Then
            KdataChange = 1
        End If
        ' Avisc is read back only if the grid was touched. Kchange is set by grid key or mouse
        ' events and by the paste button.
        If Kvisc > 0 And Kchange > 0 Then
            Call VDatStore()
        End If

        Dim fm3 As New Diff3DDat2F

        fm3.Show()
        Me.Close()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' Returns to Diff3DDat1F without storing the text boxes or the grid.
        Dim fm As New Diff3DDat1F

        fm.Show()
        'データ入力モードの終了
        Me.Close()
    End Sub

    Private Sub DataGrid1_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles DataGrid1.KeyDown

        'コントロールキーを押しながらVキーが押された時
        If (((e.Modifiers And Keys.Control) = Keys.Control) AndAlso _
            (e.KeyCode = Keys.V)) Then
            Call PasteTreat()
        End If

        ' Any key pressed in the grid, not only an edit, marks the data as changed.
        KdataChange = 1
        Kchange = 1

    End Sub

    Private Sub DataGrid1_MouseUp(ByVal sender As Object, ByVal e As System.Windows.Forms.MouseEventArgs) Handles DataGrid1.MouseUp

        KdataChange = 1
        Kchange = 1

    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        ' Copies the selected cells in the grid's clipboard format, which Button4 or Ctrl+V can
        ' paste back.
        Clipboard.SetDataObject(DataGrid1.GetClipboardContent())

    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        Call PasteTreat()
        KdataChange = 1
        Kchange = 1
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        ' Undoes only the last paste. Hand edits made after that paste are overwritten as well.
        Call CancelTreat()

    End Sub
End Class
