' Post-processes a Diffusion3D analysis. The user names an input data file and a result (.rep)
' file, and Button1_Click checks and loads both. Then, by KindPost, it opens a contour or
' flow-vector view, writes a rounded copy of the result file, or shows the file's key values. The
' rounding path reads the result file twice: ResDataTreat first scans it for the largest
' magnitudes and for the counts Nout and Nside, then one of three ResFileMake routines rewrites it
' line by line using those counts, so both must agree on the line layout. KindFmove and Mstat,
' read in Button1_Click, decide which layout is assumed, and both file dialogs report acceptance
' only through the shared KfileOK flag.
Option Strict Off
Option Explicit On

Public Class Diff3DPost

    '++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '
    '           Ｄｉｆｆ３ＤＰｏｓｔ Ｆｏｒｍ１
    '           Ｄｉｆｆu３Ｄ／ＦｕＴ／ＦＵの後処理
    '          ( Diff3DPost )                 10/09/14
    '++++++++++++++++++++++++++++++++++++++++++++++++++++++
    '
    Private Nout As Integer
    ''' <summary>
    ''' Number of element-face flow rows, counted by ResDataTreat for advection runs. ResFileMakeFTU
    ''' and ResFileMakeFU copy exactly this many face rows per table, so a wrong count shifts every
    ''' later read.
    ''' </summary>
    Private Nside As Integer

    ''' <summary>
    ''' Builds CalcRes from the title plus fixed-length blocks, each found by scanning forward for
    ''' its heading line, then offers the text in a message box. Advection runs (KindFmove &gt; 0)
    ''' add the inflow totals, the maximum-value block and separators, and every run adds the
    ''' min/max concentration block. Each block is a fixed number of lines after its heading, so
    ''' these counts must match the result file's layout.
    ''' </summary>
    Private Sub ResDataKeyDisp()
        '
        ' ***  解析結果の主要データ表示  ***
        '
        Dim nFile As IO.StreamReader
        Dim i As Integer
        Dim s As String
        Dim K As String
        '
        nFile = New IO.StreamReader(Fy)
        ' The first line is skipped and the second is taken as the title, which starts the summary
        ' text.
        s = nFile.ReadLine()
        Title = nFile.ReadLine()
        CalcRes = Title
        '
        If (KindFmove > 0) Then
            '
            ' ***移流計算する場合***
            '
            If (Mstat = 1) Then
                ' Each pass scans forward to the next inflow-total heading, so after Ntime passes
                ' s holds the last one. With Ntime = 3, the first two headings are passed over and
                ' only the third is kept, together with its 7 following lines. Only Mstat = 1
                ' takes this path.
                For i = 1 To Ntime
                    Do
                        s = nFile.ReadLine()
                        If (s = "［流入側合計］") Then Exit Do
                    Loop
                Next
                CalcRes = CalcRes & Cr & s
                For i = 1 To 7
                    s = nFile.ReadLine()
                    CalcRes = CalcRes & Cr & s
                Next
                s = "----------------------------------------"
                CalcRes = CalcRes & Cr & s

            End If
            ' The maximum-value heading and the 9 lines after it are copied as they stand.
            Do
                s = nFile.ReadLine()
            Loop Until s = "＜最大値データ＞"
            CalcRes = CalcRes & Cr & s
            For i = 1 To 9
                s = nFile.ReadLine()
                CalcRes = CalcRes & Cr & s
            Next
            ' For a steady field the inflow totals come after the maximum-value block, so they are
            ' read here instead of before it.
            If (Mstat = 0) Then
                '
                ' ***定常場の移流拡散解析の場合***
                '
                s = "----------------------------------------"
                CalcRes = CalcRes & Cr & s
                Do
                    s = nFile.ReadLine()
                Loop Until s = "［流入側合計］"
                CalcRes = CalcRes & Cr & s
                For i = 1 To 7
                    s = nFile.ReadLine()
                    CalcRes = CalcRes & Cr & s
                Next

            End If
            s = "----------------------------------------"
            CalcRes = CalcRes & Cr & s
        End If
        ' This block is read in every mode, with or without advection. A run that stopped before
        ' its end did not write it.
        Do
            s = nFile.ReadLine()
        Loop Until s = "＜最低・最高濃度データ＞" Or s Is Nothing
        ' ReadLine returns Nothing at end of file, which ends the scan; the reader is then closed
        ' before the error message.
        If s Is Nothing Then
            nFile.Close()
            MsgBox("結果データファイルを読み込めません！", vbOKOnly, "ファイルエラー")
            Exit Sub
        End If
        CalcRes = CalcRes & Cr & s
        For i = 1 To 3
            s = nFile.ReadLine()
            CalcRes = CalcRes & Cr & s
        Next
        ' The trailing Cr makes the text end with a line break, both in the message and on the
        ' clipboard.
        CalcRes = CalcRes + Cr
        nFile.Close()
        ' クリップボードコピー
        K = CalcRes & Cr & Cr & "クリップボードにコピーしますか？"
        ' Only CalcRes goes to the clipboard; the question added in K is for the message box
        ' alone.
        If MsgBox(K, MsgBoxStyle.YesNo, "解析結果の主要値表示") = MsgBoxResult.Yes Then
            ' システムのクリップボードに文字列を設定
            System.Windows.Forms.Clipboard.SetData(DataFormats.Text, CalcRes)
        End If
    End Sub
    ''' <summary>
    ''' Derives a rounding setting for six value categories from the largest magnitudes in the
    ''' result file, asks where to save, and writes a rounded copy through the ResFileMake routine
    ''' chosen by KindFmove and Mstat. It also sets Nout, Nside, KindFlow and Kconv, which those
    ''' routines rely on, so it must run before them in the same pass.
    ''' </summary>
    Private Sub ResDataTreat()
        '
        ' ***  解析結果の端数処理  ***
        '
        Dim i As Integer
        Dim KX(6), Nx(6) As Integer
        Dim xabs As Single
        Dim x As Single
        Dim s, sFy, sFy2 As String
        Dim sPart() As String
        ' Each category's rounding is prepared from one millionth of its largest magnitude, so a
        ' maximum of 2.5 hands RoundPrep the value 2.5E-06.
        Dim RoundX As Single = 0.000001
        Dim ZX(6) As Single
        Dim nFile As IO.StreamReader
        Dim ncyc, idcyc As Integer
        '
        s = ""
        ' ZX(1) holds the largest of the first three maximum rows, ZX(2) to ZX(5) hold rows 4 to
        ' 7, and ZX(6) holds the concentration extreme. A category left at 0 gets no RoundPrep
        ' call, so its KX and Nx entries stay 0; in a pure diffusion run this applies to
        ' categories 1 to 5.
        ZX(1) = 0.0
        ZX(2) = 0.0
        ZX(3) = 0.0
        ZX(4) = 0.0
        ZX(5) = 0.0
        ZX(6) = 0.0
        nFile = New IO.StreamReader(Fy)
        ' The first line and the next three are skipped to reach the time-control line that
        ' unsteady runs carry.
        s = nFile.ReadLine()
        For i = 1 To 3
            s = nFile.ReadLine()
        Next
        '
        If (Mstat > 0) Then
            ' With Nstep = 1 the output count is read straight from field 3.
            If (Nstep = 1) Then
                s = nFile.ReadLine()
                sPart = s.Split(","c)
                Nout = CInt(sPart(3))
            Else
                ' Fields 1 and 3 of this line (Ncycle, Idcycle) give Nout, the output cycles after
                ' time 0: Ncycle / Idcycle rounded up.
                s = nFile.ReadLine()
                sPart = s.Split(","c)
                ncyc = CInt(sPart(1))
                idcyc = CInt(sPart(3))
                ' For example, Ncycle = 100 and Idcycle = 30 give 100 \ 30 = 3 with remainder 10,
                ' so Nout becomes 4.
                Nout = ncyc \ idcyc
                If (ncyc Mod idcyc > 0) Then
                    Nout = Nout + 1
                End If
            End If
        End If
        If (KindFmove > 0) Then
            ' KindFlow = 0 only when this line matches the Newtonian-flow text. The second column
            ' of the second table is rounded only when KindFlow > 0.
            s = nFile.ReadLine()
            If (s = "ニュートン流") Then
                KindFlow = 0
            Else
                KindFlow = 1
            End If
            s = nFile.ReadLine()
            ' A steady run has one extra header line before the convection option.
            If (Mstat = 0) Then
                s = nFile.ReadLine()
            End If
            s = nFile.ReadLine()
            If (s = "対流項なし") Then
                Kconv = 0
            Else
                Kconv = 1
            End If
            ' In unsteady runs the face-flow section comes before the maximum-value block, and one
            ' line after its heading is skipped before counting.
            If (Mstat > 0) Then
                Do
                    s = nFile.ReadLine()
                Loop Until s = "＊＊ 要素面の流出入量の出力 ＊＊"
                s = nFile.ReadLine()
                Nside = 0
                Do
                    s = nFile.ReadLine()
                    sPart = s.Split(","c)
                    ' Counting stops at the first line whose first comma field is longer than six
                    ' characters.
                    If (Len(sPart(0)) > 6) Then Exit Do
                    Nside = Nside + 1
                Loop

            End If
            Do
                s = nFile.ReadLine()
            Loop Until s = "＜最大値データ＞"
            s = nFile.ReadLine()
            s = nFile.ReadLine()
            ' After the heading and one more line, 7 rows follow. Field 1 of rows 1 to 3 keeps
            ' only the largest absolute value in ZX(1). Rows 4 to 7 go one each to ZX(2) to ZX(5)
            ' through i - 2, so row 6 fills ZX(4).
            For i = 1 To 7
                s = nFile.ReadLine()
                sPart = s.Split(","c)
                xabs = Math.Abs(CSng(sPart(1)))
                If (i <= 3) Then
                    If (xabs > ZX(1)) Then
                        ZX(1) = xabs
                    End If
                Else
                    ZX(i - 2) = xabs
                End If
            Next

            ' In steady runs the face rows follow the maximum-value block after two lines, and are
            ' counted by the same rule.
            If (Mstat = 0) Then
                s = nFile.ReadLine()
                s = nFile.ReadLine()
                Nside = 0
                Do
                    s = nFile.ReadLine()
                    sPart = s.Split(","c)
                    If (Len(sPart(0)) > 6) Then Exit Do
                    Nside = Nside + 1
                Loop

            End If
        End If
        '
        Do
            s = nFile.ReadLine()
        Loop Until s = "＜最低・最高濃度データ＞" Or s Is Nothing
        If s Is Nothing Then
            nFile.Close()
            MsgBox("結果データファイルを読み込めません！", vbOKOnly, "ファイルエラー")
            Exit Sub
        End If
        ' Two lines after the concentration heading are skipped, and field 1 of the third gives
        ' ZX(6).
        s = nFile.ReadLine()
        s = nFile.ReadLine()
        s = nFile.ReadLine()
        sPart = s.Split(","c)
        xabs = Math.Abs(CSng(sPart(1)))
        ZX(6) = xabs
        nFile.Close()
        '
        For i = 1 To 6
            x = ZX(i) * RoundX
            If (x <> 0) Then
                RoundPrep(KX(i), Nx(i), x)
            End If
        Next

        '
        KfileOK = 0
        s = "すべてのファイル(*.*)|*.*|計算結果ファイル(*."
        SaveFileDialog1.Filter = s & "rep)|*.rep"
        SaveFileDialog1.FilterIndex = 2
        ' The suggested target is the result file itself, which the chosen routine still has to
        ' read. Output therefore goes first to ResFileBuf.dat in DirOpen, and the target is
        ' replaced only after that routine has closed both files.
        SaveFileDialog1.FileName = Fy
        SaveFileDialog1.CreatePrompt = True
        SaveFileDialog1.OverwritePrompt = True
        SaveFileDialog1.ShowDialog()

        If (KfileOK > 0) Then
            sFy2 = SaveFileDialog1.FileName
            sFy = DirOpen + "ResFileBuf.dat"
            ' KindFmove = 0 selects the diffusion layout whatever Mstat is. Otherwise, Mstat = 0
            ' selects the steady layout and any other value the unsteady one.
            If (KindFmove = 0) Then
                '
                ' ***拡散解析の場合***
                '
                ResFileMakeU(Fy, sFy, KX, Nx)
            ElseIf (Mstat = 0) Then
                '
                ' ***定常場の移流拡散解析の場合***
                '
                ResFileMakeFU(Fy, sFy, KX, Nx)
            Else
                '
                ' ***非定常場の移流拡散解析の場合***
                '
                ResFileMakeFTU(Fy, sFy, KX, Nx)
            End If
            ' File.Copy does not overwrite an existing file by default, so an existing target is
            ' deleted first.
            If (IO.File.Exists(sFy2) = True) Then
                IO.File.Delete(sFy2)
            End If
            IO.File.Copy(sFy, sFy2)
            IO.File.Delete(sFy)
            s = "端数処理した解析結果のファイル出力が終了しました。"
            MsgBox(s, vbOKOnly, "ファイル出力理完了")
        End If
    End Sub
    ''' <summary>
    ''' Rewrites an unsteady advection-diffusion result, copying text lines unchanged and
    ''' re-emitting numeric rows with rounded values. It reads in the order ResDataTreat assumed and
    ''' uses Nout, Nside, KindFlow and Npoint as row counts, so any change to one layout must be
    ''' mirrored in the other.
    ''' </summary>
    Private Sub ResFileMakeFTU(ByVal fyy As String, ByVal fxx As String, ByVal kind() As Integer, ByVal nx() As Integer)
        '
        ' ***非定常場の移流拡散処理結果ファイルの作成  ***
        '
        Dim Nf1 As IO.StreamReader
        Dim Nf2 As IO.StreamWriter
        Dim i, j, k, nt As Integer
        Dim s As String
        Dim x As Single
        Dim sPart() As String
        '
        Nf1 = New IO.StreamReader(fyy)
        Nf2 = New IO.StreamWriter(fxx)
        ' Everything up to and including the velocity/pressure output heading is copied unchanged,
        ' followed by one more line.
        Do
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Loop Until s = "＊＊ 速度・圧力等の出力 ＊＊"
        s = Nf1.ReadLine()
        Nf2.WriteLine(s)
        ' There are Nout + 1 blocks, time 0 plus Nout outputs, so Nout = 4 writes 5. Only blocks
        ' after time 0 carry the three lead lines and the further tables.
        For nt = 0 To Nout
            If (nt > 0) Then
                For j = 1 To 3
                    s = Nf1.ReadLine()
                    Nf2.WriteLine(s)
                Next
            End If
            ' In each node row, fields 1 to 3 share category 1, field 4 uses category 2 and field
            ' 5 uses the concentration category 6.
            For k = 1 To Npoint
                s = Nf1.ReadLine()
                sPart = s.Split(","c)
                ' The row number is rewritten from the loop counter k, and Str puts a leading
                ' space before non-negative values.
                s = Str(k)
                For j = 1 To 5
                    x = CSng(sPart(j))
                    If (j <= 3) Then
                        RoundTreat(kind(1), nx(1), x)
                    ElseIf (j = 4) Then
                        RoundTreat(kind(2), nx(2), x)
                    Else
                        RoundTreat(kind(6), nx(6), x)
                    End If
                    s = s & ",  " & Str(x)
                Next
                Nf2.WriteLine(s)
            Next
            If (nt > 0) Then
                For j = 1 To 2
                    s = Nf1.ReadLine()
                    Nf2.WriteLine(s)
                Next
                For k = 1 To Npoint
                    s = Nf1.ReadLine()
                    sPart = s.Split(","c)
                    s = Str(k)
                    For j = 1 To 3
                        x = CSng(sPart(j))
                        Select Case j
                            Case 1
                                RoundTreat(kind(3), nx(3), x)
                            Case 2
                                ' Field 2 is rounded only when KindFlow > 0; otherwise it is
                                ' passed through Str as read.
                                If (KindFlow > 0) Then
                                    RoundTreat(kind(4), nx(4), x)
                                End If
                            Case 3
                                RoundTreat(kind(5), nx(5), x)
                        End Select
                        s = s & ",  " & Str(x)
                    Next
                    Nf2.WriteLine(s)
                Next
                '
                For j = 1 To 2
                    s = Nf1.ReadLine()
                    Nf2.WriteLine(s)
                Next
                '
                For k = 1 To Nside
                    s = Nf1.ReadLine()
                    sPart = s.Split(","c)
                    s = sPart(0) & ",  " & sPart(1)
                    For j = 1 To 3
                        x = CSng(sPart(j + 1))
                        If (j = 3) Then
                            RoundTreat(kind(1), nx(1), x)
                        End If
                        s = s & ",  " & Str(x)
                    Next
                    Nf2.WriteLine(s)
                Next
                ' Two groups follow, each made of three copied lines and then one row whose field
                ' 1 is rounded with category 1 and rejoined with a bare comma.
                For i = 1 To 2
                    For j = 1 To 3
                        s = Nf1.ReadLine()
                        Nf2.WriteLine(s)
                    Next
                    s = Nf1.ReadLine()
                    sPart = s.Split(","c)
                    x = CSng(sPart(1))
                    RoundTreat(kind(1), nx(1), x)
                    s = sPart(0) & "," & Str(x)
                    Nf2.WriteLine(s)
                Next
            End If
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        For j = 1 To 3
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        ' Of the 7 maximum rows, only rows 1 to 3 are rounded, with category 1. The line is padded
        ' to 10, 30 and 42 characters before fields 1, 2 and 3 are appended.
        For j = 1 To 7
            s = Nf1.ReadLine()
            sPart = s.Split(","c)
            x = CSng(sPart(1))
            If (j <= 3) Then
                RoundTreat(kind(1), nx(1), x)
            End If
            nt = CInt(sPart(2))
            s = sPart(0) & ",  "
            s = s & Space(10 - Len(s)) & Str(x) & ",  "
            s = s & Space(30 - Len(s)) & Str(nt) & ",  "
            x = CSng(sPart(3))
            s = s & Space(42 - Len(s)) & Str(x)
            Nf2.WriteLine(s)
        Next
        For j = 1 To 2
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        ' The concentration extreme row is rounded with category 6, with padding to 12, 32 and 42
        ' characters.
        s = Nf1.ReadLine()
        sPart = s.Split(","c)
        x = CSng(sPart(1))
        RoundTreat(kind(6), nx(6), x)
        s = sPart(0) & ",  "
        s = s & Space(12 - Len(s)) & Str(x) & ",  "
        nt = CInt(sPart(2))
        s = s & Space(32 - Len(s)) & Str(nt) & ",  "
        x = CSng(sPart(3))
        s = s & Space(42 - Len(s)) & Str(x)
        Nf2.WriteLine(s)
        For j = 1 To 2
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        '
        Nf1.Close()
        Nf2.Close()
    End Sub
    ''' <summary>
    ''' Same rewrite for a steady advection-diffusion result. It writes one velocity table and one
    ''' second table of Npoint rows each, then the maximum rows, the face rows, two single-value
    ''' rows and the concentration extreme. Its order must match what ResDataTreat read for Mstat =
    ''' 0.
    ''' </summary>
    Private Sub ResFileMakeFU(ByVal fyy As String, ByVal fxx As String, ByVal kind() As Integer, ByVal nx() As Integer)
        '
        ' ***定常場の移流拡散処理結果ファイルの作成  ***
        '
        Dim Nf1 As IO.StreamReader
        Dim Nf2 As IO.StreamWriter
        Dim i, j, k, nt As Integer
        Dim s As String
        Dim x As Single
        Dim sPart() As String
        '
        Nf1 = New IO.StreamReader(fyy)
        Nf2 = New IO.StreamWriter(fxx)
        Do
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Loop Until s = "＊＊ 速度・圧力等の出力 ＊＊"
        s = Nf1.ReadLine()
        Nf2.WriteLine(s)
        For k = 1 To Npoint
            s = Nf1.ReadLine()
            sPart = s.Split(","c)
            s = Str(k)
            For j = 1 To 5
                x = CSng(sPart(j))
                If (j <= 3) Then
                    RoundTreat(kind(1), nx(1), x)
                ElseIf (j = 4) Then
                    RoundTreat(kind(2), nx(2), x)
                Else
                    RoundTreat(kind(6), nx(6), x)
                End If
                s = s & ",  " & Str(x)
            Next
            Nf2.WriteLine(s)
        Next
        For j = 1 To 2
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        For k = 1 To Npoint
            s = Nf1.ReadLine()
            sPart = s.Split(","c)
            s = Str(k)
            For j = 1 To 3
                x = CSng(sPart(j))
                Select Case j
                    Case 1
                        RoundTreat(kind(3), nx(3), x)
                    Case 2
                        If (KindFlow > 0) Then
                            RoundTreat(kind(4), nx(4), x)
                        End If
                    Case 3
                        RoundTreat(kind(5), nx(5), x)
                End Select
                s = s & ",  " & Str(x)
            Next
            Nf2.WriteLine(s)
        Next
        ' Four copied lines separate the second table from the maximum rows.
        For j = 1 To 4
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        For j = 1 To 7
            s = Nf1.ReadLine()
            sPart = s.Split(","c)
            x = CSng(sPart(1))
            If (j <= 3) Then
                RoundTreat(kind(1), nx(1), x)
            End If
            nt = CInt(sPart(2))
            ' Maximum rows here have no third field, and padding is to 10 and 30 characters.
            s = sPart(0) & ",  "
            s = s & Space(10 - Len(s)) & Str(x) & ",  "
            s = s & Space(30 - Len(s)) & Str(nt)
            Nf2.WriteLine(s)
        Next
        For j = 1 To 2
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        ' Face rows follow the same rules as in the unsteady rewrite: only the last number is
        ' rounded, with category 1.
        For k = 1 To Nside
            s = Nf1.ReadLine()
            sPart = s.Split(","c)
            s = sPart(0) & ",  " & sPart(1)
            For j = 1 To 3
                x = CSng(sPart(j + 1))
                If (j = 3) Then
                    RoundTreat(kind(1), nx(1), x)
                End If
                s = s & ",  " & Str(x)
            Next
            Nf2.WriteLine(s)
        Next
        For i = 1 To 2
            For j = 1 To 3
                s = Nf1.ReadLine()
                Nf2.WriteLine(s)
            Next
            s = Nf1.ReadLine()
            sPart = s.Split(","c)
            x = CSng(sPart(1))
            RoundTreat(kind(1), nx(1), x)
            s = sPart(0) & "," & Str(x)
            Nf2.WriteLine(s)
        Next
        For j = 1 To 2
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        ' The concentration extreme row uses category 6, with padding to 12 and 32 characters.
        s = Nf1.ReadLine()
        sPart = s.Split(","c)
        x = CSng(sPart(1))
        RoundTreat(kind(6), nx(6), x)
        s = sPart(0) & ",  "
        s = s & Space(12 - Len(s)) & Str(x) & ",  "
        nt = CInt(sPart(2))
        s = s & Space(32 - Len(s)) & Str(nt)
        Nf2.WriteLine(s)
        For j = 1 To 2
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        '
        Nf1.Close()
        Nf2.Close()
    End Sub
    ''' <summary>
    ''' Rewrites a diffusion-only result, where only concentrations are rounded, always with
    ''' category 6; the other categories stay unprepared in this mode. The header length depends on
    ''' Mstat and Nstep.
    ''' </summary>
    Private Sub ResFileMakeU(ByVal fyy As String, ByVal fxx As String, ByVal kind() As Integer, ByVal nx() As Integer)
        '
        ' ***拡散処理結果ファイルの作成  ***
        '
        Dim Nf1 As IO.StreamReader
        Dim Nf2 As IO.StreamWriter
        Dim ns As Integer
        Dim i, j, k, nt As Integer
        Dim s As String
        Dim x As Single
        Dim sPart() As String
        '
        Nf1 = New IO.StreamReader(fyy)
        Nf2 = New IO.StreamWriter(fxx)
        For j = 1 To 4
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        ' Unsteady runs add two header lines here, or three when Nstep > 1.
        If (Mstat > 0) Then
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
            If (Nstep > 1) Then
                s = Nf1.ReadLine()
                Nf2.WriteLine(s)
            End If
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        End If
        For j = 1 To 4
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        If (Mstat > 0) Then
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        End If
        s = Nf1.ReadLine()
        Nf2.WriteLine(s)
        ' Each node row keeps only field 1, rounded with category 6 and renumbered from k.
        For k = 1 To Npoint
            s = Nf1.ReadLine()
            sPart = s.Split(","c)
            s = Str(k)
            x = CSng(sPart(1))
            RoundTreat(kind(6), nx(6), x)
            s = s & ",  " & Str(x)
            Nf2.WriteLine(s)
        Next
        If (Mstat > 0) Then
            ' Unsteady runs then hold Nout × Nstep tables, each made of two heading lines plus
            ' Npoint rows; Nout = 4 and Nstep = 3 give 12 tables.
            For ns = 1 To Nout
                For k = 1 To Nstep
                    For j = 1 To 2
                        s = Nf1.ReadLine()
                        Nf2.WriteLine(s)
                    Next
                    For i = 1 To Npoint
                        s = Nf1.ReadLine()
                        sPart = s.Split(","c)
                        s = Str(i)
                        x = CSng(sPart(1))
                        RoundTreat(kind(6), nx(6), x)
                        s = s & ",  " & Str(x)
                        Nf2.WriteLine(s)
                    Next
                Next
            Next
        End If
        '
        For j = 1 To 3
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        s = Nf1.ReadLine()
        sPart = s.Split(","c)
        x = CSng(sPart(1))
        RoundTreat(kind(6), nx(6), x)
        s = sPart(0) & ",  "
        s = s & Space(12 - Len(s)) & Str(x) & ",  "
        nt = CInt(sPart(2))
        ' A steady run's extreme row has two numeric fields, while an unsteady one has a third,
        ' padded to 44 characters.
        If (Mstat = 0) Then
            s = s & Space(32 - Len(s)) & Str(nt)
        Else
            s = s & Space(32 - Len(s)) & Str(nt) & ",  "
            x = CSng(sPart(3))
            s = s & Space(44 - Len(s)) & Str(x)
        End If
        Nf2.WriteLine(s)
        For j = 1 To 2
            s = Nf1.ReadLine()
            Nf2.WriteLine(s)
        Next
        '
        Nf1.Close()
        Nf2.Close()
    End Sub
    ''' <summary>
    ''' Lets the user choose the input data file and proposes a result-file name from it. KfileOK is
    ''' cleared first, so a cancel changes neither Fm nor the text boxes.
    ''' </summary>
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        '
        ' ***入力データファイル指定***
        '
        Dim s As String
        s = ""
        KfileOK = 0
        OpenFileDialog1.Filter = "すべてのファイル(*.*)|*.*|データファイル(*.dat)|*.dat"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.FileName = Fm
        OpenFileDialog1.ShowDialog()
        If (KfileOK > 0) Then
            Fm = OpenFileDialog1.FileName
            TextBox1.Text = Fm
            If (Fm <> "") Then
                FileName(Fm, s)
                ' The name returned by FileName gets ".rep" appended, which replaces any
                ' result-file name chosen before.
                Fy = s & ".rep"
                TextBox2.Text = Fy
            End If

        End If
    End Sub
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        ' 中止
        Me.Close()
    End Sub
    ''' <summary>
    ''' Checks and loads both files, then acts on KindPost. Paths are taken from the text boxes, so
    ''' typed edits count.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        ' 設定
        Dim s As String

        s = ""
        Dim SS1 As Diff3DPos0 '非定常流れベクトル図
        Dim SS2 As Diff3DPos1 '等濃度線図
        Dim SS5 As Diff3DPos6 '定常流れベクトル図
        Dim nFile As IO.StreamReader
        Dim i, ix As Integer
        '
        Fm = TextBox1.Text
        Fy = TextBox2.Text
        For i = 1 To 2
            If (i = 1) Then
                s = Fm
            Else
                s = Fy
            End If
            Try
                nFile = New IO.StreamReader(s)
                If (i = 1) Then
                    s = nFile.ReadLine()
                    If (s.Split(","c)(1) <> "Diffusion3D") Then
                        s = "データファイルが違います！"
                        MsgBox(s, MsgBoxStyle.OkOnly, "データエラー")
                        nFile.Close()
                        Exit Sub
                    End If
                    s = nFile.ReadLine()
                    KindElem = CInt(s.Split(","c)(1))
                    Title = nFile.ReadLine()
                    s = nFile.ReadLine()
                    KindFmove = CInt(s.Split(","c)(1))
                Else
                    ' Field 1 of the result file's fourth line gives Mstat.
                    s = nFile.ReadLine()
                    s = nFile.ReadLine()
                    s = nFile.ReadLine()
                    s = nFile.ReadLine()
                    Mstat = CInt(s.Split(","c)(1))
                End If
                nFile.Close()
            Catch
                ' Any exception while reading, including a short line or a non-numeric field, is
                ' reported as an open error naming the file that failed.
                If (i = 1) Then
                    s = "入力"
                Else
                    s = "結果"
                End If
                s = s + "データファイルが開けません！"
                MsgBox(s, MsgBoxStyle.OkOnly, "オープンエラー")
                If nFile IsNot Nothing Then nFile.Close()
                Exit Sub
            End Try
        Next
        '
        ix = 0
        Try
            ' A failure while loading the input data stops here, before the result file is read.
            DfileInputU(Fm)
        Catch ex As Exception
            ix = -1
        End Try
        If (ix < 0) Then
            KfileOK = 0
            s = "入力データファイルを読み込めません！"
            MsgBox(s, vbOKOnly, "ファイルエラー")
            Exit Sub
        End If
        ' CfileIn1U and TmpFileOut run only after DfileInputU succeeded, and Tu is then sized to
        ' Npoint.
        Call CfileIn1U(Fy)
        Call TmpFileOut()
        ReDim Tu(Npoint)
        '
        Select Case KindPost
            Case 2 ' 流れベクトル図
                ' Only the steady vector view and the contour view call Elem3DPrep before opening.
                If (Mstat = 0) Then
                    '
                    ' ***定常流れベクトル図の場合***
                    '
                    Call Elem3DPrep()
                    SS5 = New Diff3DPos6()
                    SS5.Show()
                Else
                    '
                    ' ***非定常流れベクトル図の場合***
                    '
                    SS1 = New Diff3DPos0()
                    SS1.Show()
                End If
            Case 3 ' 解析結果データの端数処理
                ' ResDataTreat and ResDataKeyDisp rely on Mstat and KindFmove as just read from
                ' the two files.
                Call ResDataTreat()
            Case 4 ' 主要データの表示
                Call ResDataKeyDisp()
            Case Else
                ' 等濃度線図
                ReDim Tu(Npoint)
                Call Elem3DPrep()
                SS2 = New Diff3DPos1()
                SS2.Show()
        End Select

        ' The form closes on every path that reaches here, after a view has been shown modelessly
        ' or the file task has finished.
        Me.Close()
    End Sub
    ''' <summary>
    ''' Picks the result file alone, starting from the name in TextBox2 when there is one; Fy
    ''' changes only when the dialog is accepted.
    ''' </summary>
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        '
        ' ***解析結果ファイル指定***
        '
        Dim s As String
        '
        KfileOK = 0
        s = "すべてのファイル(*.*)|*.*|計算結果ファイル(*."
        OpenFileDialog1.Filter = s & "rep)|*.rep"
        OpenFileDialog1.FilterIndex = 2
        If (TextBox2.Text <> "") Then
            OpenFileDialog1.FileName = TextBox2.Text
        End If
        OpenFileDialog1.ShowDialog()
        If (KfileOK > 0) Then
            Fy = OpenFileDialog1.FileName
            TextBox2.Text = Fy
        End If
    End Sub
    ''' <summary>
    ''' Titles the form according to KindPost, using the same codes Button1_Click acts on, then
    ''' fills the text boxes.
    ''' </summary>
    Private Sub Diff3DPost_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim s As String
        s = ""
        Select Case KindPost
            Case 2
                Label1.Text = "流れベクトル図の作成"
            Case 3
                Label1.Text = "解析結果の端数処理"
            Case 4
                Label1.Text = "解析結果の主要値表示"
            Case Else
                Label1.Text = "等濃度線図の作成"
        End Select

        ' With no input name yet, TmpFileIn is called before Fm is shown.
        If (Fm = "") Then
            TmpFileIn()
        End If
        TextBox1.Text = Fm
        ' A result name is derived from Fm only when none is set, so an earlier choice of Fy is
        ' kept.
        If (Fm <> "" And Fy = "") Then
            FileName(Fm, s)
            Fy = s & ".rep"
        End If
        TextBox2.Text = Fy
    End Sub
    ''' <summary>
    ''' Both dialogs set the shared KfileOK flag to 1 only when a name is accepted; callers clear it
    ''' before ShowDialog and test it afterwards.
    ''' </summary>
    Private Sub OpenFileDialog1_FileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        KfileOK = 1
    End Sub
    Private Sub SaveFileDialog1_FileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SaveFileDialog1.FileOk
        KfileOK = 1
    End Sub
End Class
