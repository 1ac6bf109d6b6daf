''' <summary>
''' Draws the velocity arrows of one saved output of an unsteady result, starting at the last output
''' Ntime. Load runs Elem3DPrep once. Button1 takes the number typed in TextBox1, refuses numbers
''' above Ntime, stores it in the shared Ktime and redraws through OutputRead and PlotImage kind 2.
''' </summary>
Public Class Diff3DPos0
    '非定常流れベクトル図：指定した時間メッシュ番号の出力の流速を節点ごとの矢印で描く

    Private Sub VectorDisp()
        Dim stime As String = OutputRead(Ktime)
        Dim old As Image = PictureBox1.Image
        PictureBox1.Image = PlotImage(PictureBox1.ClientSize.Width, PictureBox1.ClientSize.Height, 2, stime)
        ' The previous image is disposed only after it has been replaced, so repeated redraws
        ' don't keep old bitmaps.
        If old IsNot Nothing Then old.Dispose()
    End Sub

    Private Sub Diff3DPos0_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call Elem3DPrep()
        Label1.Text = "出力時間メッシュ数は" + Str(Ntime) + "      計算打切り時間は" + Str(TimeMax)
        Ktime = Ntime
        TextBox1.Text = LTrim(Str(Ktime))
        Call VectorDisp()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        '表示
        Dim k As Integer = CInt(Val(TextBox1.Text))
        If k > Ntime Then
            MsgBox("指定の計算メッシュ番号がオーバーです！", vbOKOnly, "入力エラー")
            Exit Sub
        End If
        Ktime = k
        Call VectorDisp()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub
End Class
