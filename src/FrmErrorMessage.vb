''' <summary>
''' Window whose only behavior is closing itself when its OK button is clicked.
''' </summary>
Public Class FrmErrorMessage

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        Me.Close()
    End Sub

End Class
