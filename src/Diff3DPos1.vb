Imports System.IO
Public Class Diff3DPos1
    Dim Res As String
    ''' <summary>
    ''' Reads the result file fxx. In the Mstat = 0 case, one pass also fills Tu. When Mstat &gt; 0
    ''' it only skips past every output block. In every case it then reads the min/max block, stores
    ''' it as text in Res and returns its two values through conc1 and conc2.
    ''' </summary>
    Private Sub CfileInputU(ByVal fxx As String, ByRef conc1 As Single, ByRef conc2 As Single)

        Dim ip, kt, ipp, j, nc, nrr, jji, kstart, kend As Integer
        Dim ncf As Single

        Dim str As String
        Dim s() As String

        Dim sr As New StreamReader(fxx)

        ' Three header lines are discarded, and the fourth line's second comma field gives Mstat.
        ' Mstat picks between a single node listing (0) and repeated time-indexed output blocks
        ' (above 0).
        str = sr.ReadLine()
        str = sr.ReadLine()
        str = sr.ReadLine()
        str = sr.ReadLine()
        s = str.Split(",")
        Mstat = CInt(s(1))

        ' jji starts at 0, so ConcDataU seeds both conc1 and conc2 from the first node, and later
        ' nodes only widen that range.
        jji = 0
        If Mstat = 0 Then
            If KindFmove = 0 Then
                Do
                    str = sr.ReadLine()
                Loop While str <> "＜節点番号、濃度＞"
                Call ConcDataU(jji, conc1, conc2, sr)
            Else
                Do
                    str = sr.ReadLine()
                Loop While str <> "＊＊ 速度・圧力等の出力 ＊＊"
                ' One line after the marker is skipped, then exactly Npoint rows follow, one per
                ' node, in node order 1..Npoint.
                str = sr.ReadLine()
                For ip = 1 To Npoint
                    str = sr.ReadLine()
                    s = str.Split(",")
                    Tu(ip) = s(5)
                Next
            End If

            ProgressBar1.Value = 100
        Else

            If KindFmove = 0 Then
                ' With Nstep = 1, the line read here gives TimeMax at field 1 and Ntime at field
                ' 3. Ntime+1 marker lines are then skipped, and Tu is not assigned on this path.
                ' Example: with Ntime = 9, the bar reads 50 after kt = 4.
                If Nstep = 1 Then
                    str = sr.ReadLine()
                    s = str.Split(",")
                    TimeMax = s(1)
                    Ntime = s(3)
                    For kt = 0 To Ntime
                        Do
                            str = sr.ReadLine()
                        Loop While str <> "＜節点番号、濃度＞"
                        ProgressBar1.Value = CInt(100.0 * (kt + 1) / (Ntime + 1))
                        Application.DoEvents()
                    Next
                Else
                    ' In cyclic output, Ncycle is at field 1 and Idcycle at field 3. Cycle 0 has
                    ' one block (kstart = kend = 0), and each later output cycle has Nstep blocks.
                    ' Example: Ncycle = 10 and Idcycle = 5 give j = 0, 5, 10, so ncf = 3 and the
                    ' bar reads 33, 67, 100.
                    str = sr.ReadLine()
                    s = str.Split(",")
                    Ncycle = s(1)
                    Idcycle = s(3)
                    ipp = 0
                    ncf = Ncycle / Idcycle + 1
                    For j = 0 To Ncycle Step Idcycle
                        If j = 0 Then
                            kstart = 0
                            kend = 0
                        Else
                            kstart = 1
                            kend = Nstep
                        End If
                        For kt = kstart To kend
                            Do
                                str = sr.ReadLine()
                            Loop While str <> "＜節点番号、濃度＞"
                        Next
                        ipp = ipp + 1
                        ProgressBar1.Value = CInt(100.0 * ipp / ncf)
                        Application.DoEvents()
                    Next
                    ' When Ncycle is not a multiple of Idcycle, the loop above stops short of the
                    ' last cycle, and Nstep more blocks are skipped here. Example: Ncycle = 11 and
                    ' Idcycle = 5 give nrr = 1.
                    nrr = Ncycle Mod Idcycle
                    If nrr > 0 Then
                        For kt = 1 To Nstep
                            Do
                                str = sr.ReadLine()
                            Loop While str <> "＜節点番号、濃度＞"
                        Next
                        ProgressBar1.Value = 100
                        Application.DoEvents()
                    End If
                End If
            Else
                ' The header fields match the Nstep = 1 layout. The Ntime+1 outputs are each found
                ' by their marker. Only outputs with 0 < kt < Ntime have two further lines and
                ' their Npoint rows skipped explicitly here.
                str = sr.ReadLine()
                s = str.Split(",")
                TimeMax = s(1)
                Ntime = s(3)
                For kt = 0 To Ntime
                    Do
                        str = sr.ReadLine()
                    Loop While str <> "＊＊ 速度・圧力等の出力 ＊＊"
                    str = sr.ReadLine()
                    ProgressBar1.Value = CInt(100.0 * (kt + 1) / (Ntime + 1))
                    Application.DoEvents()
                    If kt > 0 And kt < Ntime Then
                        str = sr.ReadLine()
                        str = sr.ReadLine()
                        For ip = 1 To Npoint
                            str = sr.ReadLine()
                        Next
                    End If
                Next

            End If

        End If
        ' Whichever branch ran, the reader is now past the time data. The line after this marker
        ' becomes the heading of Res.
        Do
            str = sr.ReadLine()
        Loop While str <> "＜最低・最高濃度データ＞"
        str = sr.ReadLine()
        Res = str

        ' The two following lines are appended to Res. Field 1 of the first becomes conc1 and
        ' field 1 of the second becomes conc2. Val yields 0 for a non-numeric field.
        For nc = 1 To 2
            str = sr.ReadLine()
            Res = Res + Cr + str

            s = str.Split(",")
            If nc = 1 Then
                conc1 = Val(s(1))
            Else
                conc2 = Val(s(1))
            End If

        Next
        sr.Close()

    End Sub
    ''' <summary>
    ''' Reads Npoint records from file number ii with the legacy Input call, keeping the second
    ''' field of each in Tu. The range is tracked as in ConcDataU, and because ic is ByRef a caller
    ''' can carry it across several calls.
    ''' </summary>
    Private Sub ConcData(ByRef ic As Integer, ByVal ii As Integer, ByRef conc1 As Single, ByRef conc2 As Single)

        Dim ip, j As Integer

        For ip = 1 To Npoint
            Input(ii, j)
            Input(ii, Tu(ip))
            If ic = 0 Then
                conc1 = Tu(ip)
                conc2 = conc1
                ic = 1
            Else
                If Tu(ip) < conc1 Then conc1 = Tu(ip)
                If Tu(ip) > conc2 Then conc2 = Tu(ip)

            End If
        Next


    End Sub
    ''' <summary>
    ''' Same scheme as ConcData, but each record has six fields. Only the sixth is kept in Tu; the
    ''' other five are read and discarded.
    ''' </summary>
    Private Sub ConcData2(ByRef ic As Integer, ByVal ii As Integer, ByRef conc1 As Single, ByRef conc2 As Single)

        Dim ip, j As Integer
        Dim xu, yu, zu, Spu As Single

        For ip = 1 To Npoint
            Input(ii, j)
            Input(ii, xu)
            Input(ii, yu)
            Input(ii, zu)
            Input(ii, Spu)
            Input(ii, Tu(ip))
            If ic = 0 Then
                conc1 = Tu(ip)
                conc2 = conc1
                ic = 1
            Else
                If Tu(ip) < conc1 Then conc1 = Tu(ip)
                If Tu(ip) > conc2 Then conc2 = Tu(ip)

            End If
        Next


    End Sub
    ''' <summary>
    ''' Each of the next Npoint lines gives Tu(ip) from comma field 1. Example: values 3, 1, 5 with
    ''' ic = 0 give conc1 = conc2 = 3, then conc1 = 1, then conc2 = 5.
    ''' </summary>
    Private Sub ConcDataU(ByRef ic As Integer, ByRef conc1 As Single, ByRef conc2 As Single, ByVal sr As StreamReader)

        Dim ip As Integer
        Dim s() As String
        Dim str As String

        For ip = 1 To Npoint
            str = sr.ReadLine
            s = str.Split(",")
            Tu(ip) = s(1)
            If ic = 0 Then
                conc1 = Tu(ip)
                conc2 = conc1
                ic = 1
            Else
                If Tu(ip) < conc1 Then conc1 = Tu(ip)
                If Tu(ip) > conc2 Then conc2 = Tu(ip)

            End If
        Next

    End Sub
    ''' <summary>
    ''' Copies the display range, the division count and the fill flag into shared settings. It then
    ''' opens Diff3DPos2 when KindPost = 0 and Diff3DPos3 otherwise.
    ''' </summary>
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Dim b As String = ""
        Dim c As Integer
        VdispMin = Val(TextBox1.Text)
        VdispMax = Val(TextBox2.Text)
        NDisp = CInt(Val(TextBox3.Text))
        If CheckBox1.Checked = True Then
            Kcolorfill = 1
        Else
            Kcolorfill = 0
        End If

        ' A count above 20 is replaced by 256 with fill forced on. Example: 25 becomes 256, while
        ' 20 stays 20.
        If NDisp > 20 Then
            NDisp = 256
            Kcolorfill = 1
        End If

        ' Only upper bounds are checked here. Any failure shows the message and returns before
        ' either form is opened.
        If Mstat > 0 And KindPost = 0 Then
            c = 0
            If Nstep = 1 Then
                Ktime = CInt(Val(TextBox4.Text))
                If Ktime > Ntime Then
                    b = "指定の計算メッシュ番号がオーバーです！"
                    c = 1
                End If
            Else
                Kcycle = CInt(Val(TextBox4.Text))
                Kstep = CInt(Val(TextBox5.Text))
                If Kcycle > Ncycle Then
                    b = "指定のサイクル番号がオーバーです！"
                    c = 1
                ElseIf Kstep > Nstep Then
                    b = "指定のステップ番号がオーバーです！"
                    c = 1
                End If
            End If

            If c > 0 Then
                MsgBox(b, vbOKOnly, "入力エラー")
                Exit Sub
            End If

        End If

        ' KcontourPoint is updated only on the KindPost = 0 path, the one where CheckBox2 is
        ' visible.
        If KindPost = 0 Then
            If CheckBox2.Checked = True Then
                KcontourPoint = 1
            Else
                KcontourPoint = 0
            End If
            Dim d As New Diff3DPos2
            d.Show()
        Else
            Dim f As New Diff3DPos3
            f.Show()
        End If

    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click

        ' Res holds text only after CfileInputU has run from Load.
        MsgBox(Res, vbOKOnly, "最低・最高濃度データ")
    End Sub

    ''' <summary>
    ''' Enter recomputes the selected time. With Nstep = 1, TimeP = TimeMax * Ktime / Ntime; for
    ''' example, TimeMax = 100, Ntime = 20 and Ktime = 5 give 25.
    ''' </summary>
    Private Sub TextBox4_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox4.KeyPress
        Dim c As String = ""
        Dim aa, b As Integer
        Dim TimeP As Single
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            b = 0
            If Nstep = 1 Then
                Ktime = CInt(Val(TextBox4.Text))
                If Ktime > Ntime Then
                    c = "指定の計算メッシュ番号がオーバーです！"
                    b = 1
                Else
                    TimeP = TimeMax * Ktime / Ntime
                    Label12.Text = "左記指定時の時間は" + Str(TimeP)
                End If
            Else
                Kcycle = CInt(Val(TextBox4.Text))
                Kstep = CInt(Val(TextBox5.Text))
                If Kcycle > Ncycle Then
                    c = "指定のサイクル番号がオーバーです！"
                    b = 1
                ElseIf Kstep > Nstep Then
                    c = "指定のステップ番号がオーバーです！"
                    b = 1
                Else
                    ' A cyclic time is the sum of all TimeStep values times (Kcycle - 1), plus the
                    ' first Kstep steps. Example: steps 2 and 3 with Kcycle = 3 and Kstep = 1 give
                    ' 5*2 + 2 = 12.
                    TimeP = 0.0
                    For aa = 1 To Nstep
                        TimeP = TimeP + TimeStep(aa)
                    Next
                    TimeP = TimeP * (Kcycle - 1)
                    For aa = 1 To Kstep
                        TimeP = TimeP + TimeStep(aa)
                    Next
                    Label14.Text = "左記終了の時間は" + Str(TimeP)
                End If
            End If

            If b > 0 Then
                MsgBox(c, vbOKOnly, "入力エラー")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Repeats the cyclic branch of TextBox4's handler and does nothing when Nstep = 1, the case in
    ''' which Load hides this box.
    ''' </summary>
    Private Sub TextBox5_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles TextBox5.KeyPress
        Dim c As String = ""
        Dim aa, b As Integer
        Dim TimeP As Single
        If e.KeyChar = Microsoft.VisualBasic.ChrW(Keys.Return) Then
            b = 0
            If Nstep > 1 Then
                Kcycle = CInt(Val(TextBox4.Text))
                Kstep = CInt(Val(TextBox5.Text))
                If Kcycle > Ncycle Then
                    c = "指定のサイクル番号がオーバーです！"
                    b = 1
                ElseIf Kstep > Nstep Then
                    c = "指定のステップ番号がオーバーです！"
                    b = 1
                Else
                    TimeP = 0.0
                    For aa = 1 To Nstep
                        TimeP = TimeP + TimeStep(aa)
                    Next
                    TimeP = TimeP * (Kcycle - 1)
                    For aa = 1 To Kstep
                        TimeP = TimeP + TimeStep(aa)
                    Next
                    Label14.Text = "左記終了の時間は" + Str(TimeP)
                End If
            End If

            If b > 0 Then
                MsgBox(c, vbOKOnly, "入力エラー")
            End If
        End If

    End Sub

    ''' <summary>
    ''' Runs on every activation. A Ktime, Kcycle or Kstep of 0, or one beyond its maximum, is reset
    ''' to that maximum, so the first display after Load (which sets Ktime = 0) selects the last
    ''' output.
    ''' </summary>
    Private Sub Diff3DPos1_Activated(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Activated
        Dim q, qq As String
        Dim j As Integer
        Dim TimeP As Single
        If Mstat > 0 And KindPost = 0 Then

            If Nstep = 1 Then
                q = "出力時間メッシュ数は" + Str(Ntime)
                qq = "計算打切り時間は" + Str(TimeMax)
                Label10.Text = q + "      " + qq
                If Ktime = 0 Or Ktime > Ntime Then Ktime = Ntime
                TextBox4.Text = LTrim(Str(Ktime))

                TimeP = TimeMax * Ktime / Ntime
                Label12.Text = "左記指定時の時間は" + Str(TimeP)
            Else
                q = "計算サイクル数は" + Str(Ncycle)
                qq = "境界条件のステップ数は" + Str(Nstep)
                Label10.Text = q + "      " + qq
                If Kcycle = 0 Or Kcycle > Ncycle Then Kcycle = Ncycle
                If Kstep = 0 Or Kstep > Nstep Then Kstep = Nstep
                TextBox4.Text = LTrim(Str(Kcycle))
                TextBox5.Text = LTrim(Str(Kstep))
                TimeP = 0.0
                For j = 1 To Nstep
                    TimeP = TimeP + TimeStep(j)
                Next
                TimeP = TimeP * (Kcycle - 1)
                For j = 1 To Kstep
                    TimeP = TimeP + TimeStep(j)
                Next
                ' In cyclic mode Label12 shows the output interval instead of a time, and only
                ' Label14 carries the computed time.
                Label12.Text = "出力サイクル間隔は" + Str(Idcycle)
                Label14.Text = "左記終了の時間は" + Str(TimeP)
            End If
        End If

    End Sub

    Private Sub Diff3DPos1_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load

        Label10.Text = ""
        Label11.Text = ""
        Label12.Text = ""
        Label14.Text = ""
        ' Time selection controls are shown only when Mstat > 0 and KindPost = 0. Nstep then
        ' decides whether a second box for the step is offered.
        If Mstat = 0 Or KindPost = 1 Then
            Label10.Visible = False
            Label11.Visible = False
            Label12.Visible = False
            Label13.Visible = False
            Label14.Visible = False
            TextBox4.Visible = False
            TextBox5.Visible = False
        Else
            Label10.Visible = True
            Label11.Visible = True
            Label12.Visible = True
            TextBox4.Visible = True
            If Nstep = 1 Then
                Label13.Visible = False
                Label14.Visible = False
                TextBox5.Visible = False
                Label11.Text = "時間メッシュ番号"
            Else
                Label13.Visible = True
                Label14.Visible = True
                TextBox5.Visible = True
                Label11.Text = "サイクル番号"
            End If
        End If
        ' The form is shown before the file is read, so ProgressBar1 updates, driven by DoEvents
        ' in the read loops, are visible during loading.
        Me.Show()
        Dim conc1, conc2 As Single
        Call CfileInputU(Fy, conc1, conc2)
        If Mstat = 0 And KindPost = 1 Then
            MsgBox("定常解析ではスライドショーを実行できません！", vbOKOnly, "データエラー")
            Me.Close()
        End If
        ' The range shown is the min/max block from the file, not a scan of Tu.
        Dim s As String = Str(conc1) + "～" + Str(conc2)
        Label3.Text = "濃度範囲は" + s

        ' Because these are reset just before the test, the display range always starts as the
        ' file's min/max. The division count starts at 10, and both fill and contour point default
        ' on.
        VdispMin = 0.0
        VdispMax = 0.0
        NDisp = 0
        Ktime = 0
        If VdispMin = 0.0 And VdispMax = 0.0 Then
            VdispMin = conc1
            VdispMax = conc2
        End If

        TextBox1.Text = CStr(VdispMin)
        TextBox2.Text = CStr(VdispMax)
        If NDisp = 0 Then NDisp = 10
        TextBox3.Text = CStr(NDisp)
        Kcolorfill = 1
        KcontourPoint = 1

        CheckBox1.Checked = True

        ' CheckBox2 is offered only for KindPost = 0, matching Button1_Click, which reads it only
        ' on that path.
        If KindPost = 0 Then
            CheckBox2.Checked = True
        Else
            CheckBox2.Visible = False
            CheckBox2.Enabled = False
        End If

    End Sub
End Class
