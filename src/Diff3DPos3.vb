''' <summary>
''' Plays the outputs in the result file Fy as a slideshow of concentration contours. Load opens a
''' StreamReader that is kept for the form's life, draws output 0 and starts Timer1. On each tick,
''' OutputNext reads the next output from the same reader while Kout counts them, and the timer
''' stops when none is left. Closing the form stops the timer and closes the reader.
''' </summary>
Public Class Diff3DPos3
    'スライドショー：時間0から最後まで、出力ごとの等濃度線図をタイマーで順に描く

    Private Sr As IO.StreamReader
    Private Kout As Integer

    '次の出力を描く。もう無ければ終わる
    Private Sub SlideNext()
        Dim stime As String = ""
        If OutputNext(Sr, Kout, stime) Then
            Dim old As Image = PictureBox1.Image
            PictureBox1.Image = PlotImage(PictureBox1.ClientSize.Width, PictureBox1.ClientSize.Height, 1, stime)
            If old IsNot Nothing Then old.Dispose()
            Label1.Text = "出力" & Str(Kout) & "   時間 " & stime
            ' Kout advances only after an output has been drawn, so the label shows the number of
            ' the picture on screen.
            Kout = Kout + 1
        Else
            Timer1.Stop()
            Label1.Text = Label1.Text & "   終了"
        End If
    End Sub

    Private Sub Diff3DPos3_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Sr = New IO.StreamReader(Fy)
        Kout = 0
        Call SlideNext()
        Timer1.Start()
    End Sub

    Private Sub Timer1_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles Timer1.Tick
        Call SlideNext()
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        '停止
        Timer1.Stop()
    End Sub

    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        Me.Close()
    End Sub

    Private Sub Diff3DPos3_FormClosed(ByVal sender As Object, ByVal e As FormClosedEventArgs) Handles Me.FormClosed
        Timer1.Stop()
        Sr.Close()
    End Sub
End Class
