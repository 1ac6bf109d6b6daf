Imports System.IO

''' <summary>
''' Main screen: it summarises and outlines the model held in program-wide variables such as Fm,
''' Npoint and KdataChange, and opens the data-entry, solver and post-processing screens; apart from
''' Kmove it keeps no data of its own.
''' </summary>
Public Class Diff3DDat0
    '3D-Disp：モデルの表示と各処理の呼び出し（メイン画面）

    Dim Kmove As Integer        '他の画面へ移る時は保存を確認しない

    ''' <summary>
    ''' バッチ計算：args(0) はソルバー（ICCG または BAND）、以降はデータファイル
    ''' </summary>
    Friend Shared Sub BatchRun(ByVal args As IList(Of String))
        Dim i As Integer
        Dim solver As String = UCase(args(0))

        ' A wrong solver name, or no data file after it, ends the run with exit code 2 before any
        ' file is touched.
        If (solver <> "ICCG" And solver <> "BAND") Or args.Count < 2 Then
            Console.Error.WriteLine("使い方: Diffusion3D.exe ICCG|BAND データファイル ...")
            Environment.ExitCode = 2
            Exit Sub
        End If
        ' KindBatch stays 1 for the solver screens shown in the loop; Exit For jumps to the reset
        ' after the loop, so the flag is cleared on failure too.
        KindBatch = 1
        For i = 1 To args.Count - 1
            ' This is set before reading, so the error message names this file and Fy points at
            ' its .rep result file.
            Call FilesSet(Path.GetFullPath(args(i)))
            Try
                Call DfileInputU(Fm)
            Catch ex As Exception
                Console.Error.WriteLine(Fm & " : 入力データファイルを読み込めません！")
                ' A file that can't be read gives exit code 1, and the remaining files are not
                ' processed.
                Environment.ExitCode = 1
                Exit For
            End Try
            ' Kfinish is cleared for each file, so a finish left by the previous file can't count
            ' for this one.
            Kfinish = 0
            If solver = "ICCG" Then
                Dim cal As New Diff3DCal3
                cal.Show()
            Else
                Dim cal As New Diff3DCal4
                cal.Show()
            End If
            ' If Kfinish is still 0 after Show returns, this solver run didn't finish, and the run
            ' stops with exit code 1.
            If Kfinish = 0 Then
                Console.Error.WriteLine(Fm & " : 計算が終了しませんでした。")
                Environment.ExitCode = 1
                Exit For
            End If
            ' One result path goes to standard output for each finished file, in argument order.
            Console.WriteLine(Fy)
        Next
        KindBatch = 0
    End Sub

    ''' <summary>
    ''' 入力データファイル Fm、そのフォルダ DirOpen、計算結果ファイル Fy（拡張子 .rep）を設定する
    ''' </summary>
    Friend Shared Sub FilesSet(ByVal fxx As String)
        Dim s As String = ""
        Fm = fxx
        DirOpen = Path.GetDirectoryName(Fm) & Path.DirectorySeparatorChar
        FileName(Fm, s)
        Fy = s & ".rep"
    End Sub

    ''' <summary>
    ''' 入力データファイルを読み込み、Fm, DirOpen, Fy を設定する
    ''' </summary>
    Friend Sub DataOpen(ByVal fxx As String)
        Try
            ' The file is read first and the name adopted only afterwards, so a failed read leaves
            ' Fm naming the file that was open before.
            Call DfileInputU(fxx)
        Catch ex As Exception
            MsgBox("入力データファイルを読み込めません！", vbOKOnly, "ファイルエラー")
            '前に開いていたファイルを読み直す
            If Fm <> "" Then Call DfileInputU(Fm)
            Exit Sub
        End Try
        Call FilesSet(fxx)
        Call DataDisp()
    End Sub

    ''' <summary>
    ''' 変更したデータの保存を確認する。取り消した時は False
    ''' </summary>
    Private Function SaveAsk() As Boolean
        SaveAsk = True
        If KdataChange = 0 Then Exit Function
        Select Case MsgBox("データが変更されています。保存しますか？", MsgBoxStyle.YesNoCancel, "データ保存")
            Case MsgBoxResult.Yes
                Call DataSaveTreat()
                ' This is True only if the save cleared KdataChange; cancelling the save dialog
                ' leaves the flag set, which the caller treats like Cancel. Answering No returns
                ' True and drops the changes.
                SaveAsk = (KdataChange = 0)
            Case MsgBoxResult.Cancel
                SaveAsk = False
        End Select
    End Function

    Private Sub DataSaveTreat()
        ' Only the FileOk handler sets KfileOK, so clearing it first tells a confirmed name apart
        ' from a cancelled dialog.
        KfileOK = 0
        SaveFileDialog1.Filter = "すべてのファイル(*.*)|*.*|データファイル(*.dat)|*.dat"
        SaveFileDialog1.FilterIndex = 2
        SaveFileDialog1.FileName = Fm
        SaveFileDialog1.OverwritePrompt = True
        SaveFileDialog1.ShowDialog()
        If KfileOK > 0 Then
            ' The chosen name becomes the current file before writing, so later saves and Fy
            ' follow it.
            Call FilesSet(SaveFileDialog1.FileName)
            Call DfileOutputU(Fm)
            Call DataDisp()
        End If
    End Sub

    Private Sub DataDisp()
        Dim s As String
        Label1.Text = "データファイル：" & Fm
        Label2.Text = "タイトル：" & Title
        s = "節点数" & Str(Npoint) & "  要素数" & Str(Nelem)
        s = s & "  " & If(Mstat = 0, "定常", "非定常") & If(KindFmove = 0, "拡散", "移流拡散")
        s = s & "  濃度固定節点" & Str(NboundP) & "  濃度固定面" & Str(NboundS)
        ' With no file loaded, the summary is blank and the save, boundary and solver buttons are
        ' disabled.
        Label3.Text = If(Fm = "", "", s)
        Button2.Enabled = (Fm <> "") : Button3.Enabled = (Fm <> "")
        Button4.Enabled = (Fm <> "") : Button5.Enabled = (Fm <> "")
        'モデルの外表面の輪郭
        If Npoint > 0 Then
            ' The outline is drawn only when the model has nodes; Elem3DPrep runs right before the
            ' kind-0 plot, which has no time label.
            Call Elem3DPrep()
            PictureBox1.Image = PlotImage(PictureBox1.ClientSize.Width, PictureBox1.ClientSize.Height, 0, "")
        End If
    End Sub

    Private Sub PostOpen(ByVal kind As Integer)
        ' KindPost is set before the post screen is created, so that screen sees which of kinds 0
        ' to 4 (Buttons 6 to 10) was asked for.
        KindPost = kind
        Dim post As New Diff3DPost
        post.Show()
    End Sub

    Private Sub Diff3DDat0_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call DataDisp()
    End Sub

    Private Sub Diff3DDat0_FormClosing(ByVal sender As Object, ByVal e As FormClosingEventArgs) Handles Me.FormClosing
        ' Kmove is 1 only when leaving for the boundary screens, so that close skips the save
        ' question; any other close is cancelled if the user cancels.
        If Kmove = 0 AndAlso Not SaveAsk() Then e.Cancel = True
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        'データファイルを開く
        If Not SaveAsk() Then Exit Sub
        KfileOK = 0
        OpenFileDialog1.Filter = "すべてのファイル(*.*)|*.*|データファイル(*.dat)|*.dat"
        OpenFileDialog1.FilterIndex = 2
        OpenFileDialog1.FileName = Fm
        OpenFileDialog1.ShowDialog()
        If KfileOK > 0 Then Call DataOpen(OpenFileDialog1.FileName)
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Call DataSaveTreat()
    End Sub

    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        '境界データの入力画面へ
        Kmove = 1
        ' Advection-diffusion models (KindFmove > 0) start with Diff3DDat1F; the others go
        ' straight to Diff3DDat1.
        If KindFmove > 0 Then
            Dim newdisp As New Diff3DDat1F
            newdisp.Show()
        Else
            Dim newdisp As New Diff3DDat1
            newdisp.Show()
        End If
        Me.Close()
    End Sub

    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        ' This is an interactive run: Button4 uses Diff3DCal3 and Button5 uses Diff3DCal4, the
        ' same classes that BatchRun uses for ICCG and BAND.
        KindBatch = 0
        Dim cal As New Diff3DCal3
        cal.Show()
    End Sub

    Private Sub Button5_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button5.Click
        KindBatch = 0
        Dim cal As New Diff3DCal4
        cal.Show()
    End Sub

    Private Sub Button6_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button6.Click
        Call PostOpen(0)
    End Sub

    Private Sub Button7_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button7.Click
        Call PostOpen(1)
    End Sub

    Private Sub Button8_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button8.Click
        Call PostOpen(2)
    End Sub

    Private Sub Button9_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button9.Click
        Call PostOpen(3)
    End Sub

    Private Sub Button10_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button10.Click
        Call PostOpen(4)
    End Sub

    Private Sub Button11_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button11.Click
        Me.Close()
    End Sub

    Private Sub OpenFileDialog1_FileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles OpenFileDialog1.FileOk
        ' FileOk fires only on a confirmed choice, so KfileOK > 0 after ShowDialog means a name
        ' was accepted.
        KfileOK = 1
    End Sub

    Private Sub SaveFileDialog1_FileOk(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles SaveFileDialog1.FileOk
        KfileOK = 1
    End Sub
End Class
