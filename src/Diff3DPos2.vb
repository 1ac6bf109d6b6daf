''' <summary>
''' Draws, once on load, the concentration contours of the output chosen by OutputNo, passing the
''' time string from OutputRead to PlotImage kind 1.
''' </summary>
Public Class Diff3DPos2
    '等濃度線図：Diff3DPos1 で設定した出力の濃度を外表面に描く

    Private Sub Diff3DPos2_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim stime As String = OutputRead(OutputNo())
        PictureBox1.Image = PlotImage(PictureBox1.ClientSize.Width, PictureBox1.ClientSize.Height, 1, stime)
    End Sub

    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        Me.Close()
    End Sub
End Class
