''' <summary>
''' Sends each of the four buttons to its own conversion routine. The tests show these make
''' horizontal and vertical text books, and fixed-layout picture books that read left to right or
''' right to left.
''' </summary>
Public Class Form1

    '横書き
    Private Sub Button1_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button1.Click
        DoVersion1()
    End Sub

    '縦書き
    Private Sub Button2_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button2.Click
        DoVersion2()
    End Sub

    '固定レイアウト・左から右
    Private Sub Button3_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button3.Click
        DoVersion3()
    End Sub

    '固定レイアウト・右から左
    Private Sub Button4_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles Button4.Click
        DoVersion4()
    End Sub
End Class
