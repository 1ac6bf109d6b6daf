''' <summary>
''' Walks through up to five grid tables of diffusion boundary data, chosen by the shared KStage.
''' NextTable advances KStage past every table whose RowCount is 0. DatDisp builds a string
''' DataTable from the shared arrays, and DatStore parses the edited rows back into the same arrays.
''' Kchange is set by cell edits and cleared by DatDisp, and it decides whether Button1 stores a
''' table before moving on. After the last table, a new Diff3DDat0 is shown and this form closes.
''' </summary>
Public Class Diff3DDat2
    '濃度境界条件データの入力画面
    'KStage 1：濃度固定節点、2：濃度固定面、3：濃度流束面、4：濃度伝達面、5：濃度の初期値

    Private Kchange As Integer
    Private Dtx As New DataTable

    ''' <summary>
    ''' Tables 1 to 4 take their size from their boundary counts. Table 5 has one row per node only
    ''' when InitData &gt; 0; otherwise it returns 0, like any k outside 1 to 5, and NextTable skips
    ''' it.
    ''' </summary>
    Private Function RowCount(ByVal k As Integer) As Integer
        '表 k の行数（行のない表は飛ばす）
        Select Case k
            Case 1
                RowCount = NboundP
            Case 2
                RowCount = NboundS
            Case 3
                RowCount = Nflux
            Case 4
                RowCount = Namb
            Case 5
                If InitData > 0 Then RowCount = Npoint
        End Select
    End Function

    ''' <summary>
    ''' With Nstep = 2 the concentration columns are 濃度1 and 濃度2; with one step the plain name is
    ''' used.
    ''' </summary>
    Private Sub StepColumn(ByVal Dt As DataTable, ByVal s As String, ByVal j As Integer)
        '境界条件のステップ j の列（ステップが複数の時は番号を付ける）
        If Nstep > 1 Then s = s & LTrim(Str(j))
        Dt.Columns.Add(s, GetType(String))
    End Sub

    Private Sub DatDisp()
        Dim Dt As New DataTable
        Dim dr As DataRow
        Dim i, j As Integer
        Dim title() As String = {"", "濃度固定節点の入力", "濃度固定面の入力", "濃度流束面の入力", "濃度伝達面の入力", "濃度の初期値の入力"}
        Label1.Text = title(KStage)
        Label2.Text = ""
        If KStage >= 2 And KStage <= 4 Then
            Label2.Text = "［面番号］1：t=-1、2：t=+1、3：s=-1、4：s=+1、5：r=-1、6：r=+1"
            If KStage = 3 Then Label2.Text = Label2.Text & "　（流束は外向き法線方向が正）"
        End If
        If KStage = 5 Then
            Dt.Columns.Add("節点番号", GetType(String))
            Dt.Columns.Add("初期濃度", GetType(String))
        Else
            Dt.Columns.Add("番号", GetType(String))
            If KStage = 1 Then
                Dt.Columns.Add("節点番号", GetType(String))
            Else
                Dt.Columns.Add("要素番号", GetType(String))
                Dt.Columns.Add("面番号", GetType(String))
            End If
            For j = 1 To Nstep
                Select Case KStage
                    Case 1, 2
                        StepColumn(Dt, "濃度", j)
                    Case 3
                        StepColumn(Dt, "法線流束", j)
                    Case 4
                        StepColumn(Dt, "伝達係数", j)
                        StepColumn(Dt, "周囲濃度", j)
                End Select
            Next
        End If
        For i = 1 To RowCount(KStage)
            dr = Dt.NewRow
            dr(0) = Str(i)
            Select Case KStage
                Case 1
                    dr(1) = Str(NrestP(i))
                    For j = 1 To Nstep
                        dr(j + 1) = Str(ConcFixP(i, j))
                    Next
                Case 2
                    dr(1) = Str(KsurfRest(i, 1))
                    dr(2) = Str(KsurfRest(i, 2))
                    For j = 1 To Nstep
                        dr(j + 2) = Str(ConcFixS(i, j))
                    Next
                Case 3
                    dr(1) = Str(KsurfFlux(i, 1))
                    dr(2) = Str(KsurfFlux(i, 2))
                    For j = 1 To Nstep
                        dr(j + 2) = Str(Pnorm(i, j))
                    Next
                Case 4
                    dr(1) = Str(KsurfAmb(i, 1))
                    dr(2) = Str(KsurfAmb(i, 2))
                    For j = 1 To Nstep
                        ' Transfer faces take two columns per step after the number, element and
                        ' face columns: for j = 2, Alpha goes to column 5 and ConcAmb to column 6.
                        dr(2 * j + 1) = Str(Alpha(i, j))
                        dr(2 * j + 2) = Str(ConcAmb(i, j))
                    Next
                Case 5
                    dr(1) = Str(ConcInit(i))
            End Select
            Dt.Rows.Add(dr)
        Next
        ' The table is kept so DatStore reads back the same table the grid is showing.
        Dtx = Dt
        DataGrid1.DataSource = Dtx
        DataGrid1.Focus()
        ' Kchange is cleared last, so only edits made after the table is shown let Button1 store
        ' it.
        Kchange = 0
    End Sub

    ''' <summary>
    ''' Row i-1 of the table is written to index i of the shared arrays, so the rows must stay in
    ''' count and order; Val turns blank or non-numeric cells into 0, and CInt rounds the integer
    ''' columns.
    ''' </summary>
    Private Sub DatStore()
        Dim i, j As Integer
        Dim r As DataRow
        For i = 1 To RowCount(KStage)
            r = Dtx.Rows(i - 1)
            Select Case KStage
                Case 1
                    NrestP(i) = CInt(Val(r(1)))
                    For j = 1 To Nstep
                        ConcFixP(i, j) = Val(r(j + 1))
                    Next
                Case 2
                    KsurfRest(i, 1) = CInt(Val(r(1)))
                    KsurfRest(i, 2) = CInt(Val(r(2)))
                    For j = 1 To Nstep
                        ConcFixS(i, j) = Val(r(j + 2))
                    Next
                Case 3
                    KsurfFlux(i, 1) = CInt(Val(r(1)))
                    KsurfFlux(i, 2) = CInt(Val(r(2)))
                    For j = 1 To Nstep
                        Pnorm(i, j) = Val(r(j + 2))
                    Next
                Case 4
                    KsurfAmb(i, 1) = CInt(Val(r(1)))
                    KsurfAmb(i, 2) = CInt(Val(r(2)))
                    For j = 1 To Nstep
                        Alpha(i, j) = Val(r(2 * j + 1))
                        ConcAmb(i, j) = Val(r(2 * j + 2))
                    Next
                Case 5
                    ConcInit(i) = Val(r(1))
            End Select
        Next
    End Sub

    Private Sub NextTable()
        '行のある次の表へ進む。最後の表の後は 3D-Disp に戻る
        Do
            KStage = KStage + 1
        Loop While KStage <= 5 AndAlso RowCount(KStage) = 0
        If KStage <= 5 Then
            Call DatDisp()
        Else
            Dim Dat0 As New Diff3DDat0
            Dat0.Show()
            Me.Close()
        End If
    End Sub

    Private Sub Diff3DDat2_Load(ByVal sender As Object, ByVal e As EventArgs) Handles MyBase.Load
        ' Starting from 0 makes NextTable open the first table that has rows, or return to the
        ' main screen if none has.
        KStage = 0
        Call NextTable()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        '入力データを格納して次の表へ
        DataGrid1.EndEdit()
        If Kchange > 0 Then Call DatStore()
        Call NextTable()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Dim Dat1 As New Diff3DDat1
        Dat1.Show()
        Me.Close()
    End Sub

    Private Sub DataGrid1_CellValueChanged(ByVal sender As Object, ByVal e As DataGridViewCellEventArgs) Handles DataGrid1.CellValueChanged
        ' KdataChange marks the whole model unsaved for the main screen's save question; Kchange
        ' concerns only the table on screen.
        KdataChange = 1
        Kchange = 1
    End Sub
End Class
