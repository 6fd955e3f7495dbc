Public Class frmNameEntry

    Private Sub btnOK_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles btnOK.Click
        'Hand The Name To The Game; CheckForNewHighScore Turns A Blank One Into "Anonymous"
        frmGame.PlayerName = txtName.Text
        Me.DialogResult = Windows.Forms.DialogResult.OK
    End Sub

End Class
