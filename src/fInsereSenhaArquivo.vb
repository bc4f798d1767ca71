''' <summary>
''' Collects a password typed twice and hands it out through the SenhaPDF event. Loading the form
''' first raises the event with an empty string, so a listener starts from no password. Apply
''' compares the trimmed entries: if either is blank or they differ, a message shows and the form
''' stays open. Otherwise it raises the trimmed password, then closes with OK. Cancel closes without
''' raising anything.
''' </summary>
Public Class fInsereSenhaArquivo

    Public Event SenhaPDF(ByVal pSenha As String)

    Private Sub btnAplica_Click(sender As Object, e As EventArgs) Handles btnAplica.Click
        If txSenha.Text.Trim = "" Then
            MessageBox.Show("Informe uma senha!", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If txConfirmaSenha.Text.Trim = "" Then
            MessageBox.Show("Confirme a senha!", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        If txSenha.Text.Trim <> txConfirmaSenha.Text.Trim Then
            MessageBox.Show("As senhas digitadas não conferem! Verifique.", "Aviso", MessageBoxButtons.OK, MessageBoxIcon.Error)
            Exit Sub
        End If

        RaiseEvent SenhaPDF(txSenha.Text.Trim)

        Me.DialogResult = Windows.Forms.DialogResult.OK
        Me.Close()

    End Sub

    Private Sub fInsereSenhaArquivo_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        RaiseEvent SenhaPDF("")
        Me.DialogResult = Windows.Forms.DialogResult.None
    End Sub

    Private Sub btnCancela_Click(sender As Object, e As EventArgs) Handles btnCancela.Click
        Me.DialogResult = Windows.Forms.DialogResult.Cancel
        Me.Close()
    End Sub

End Class
