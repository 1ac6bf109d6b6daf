''' <summary>
''' Draws, once on load, the velocity arrows of a steady result: OutputRead(0) loads the values, and
''' PlotImage kind 2 draws them with no time label.
''' </summary>
Public Class Diff3DPos6
    '定常流れベクトル図：計算結果の流速を節点ごとの矢印で描く

    Private Sub Diff3DPos6_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Call OutputRead(0)
        PictureBox1.Image = PlotImage(PictureBox1.ClientSize.Width, PictureBox1.ClientSize.Height, 2, "")
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
