Imports System.Text.RegularExpressions

'Description : Fenêtre bloquante d'identification du SIRET de l'établissement.

Public Class FormSiret

    'Description : Expose le SIRET saisi par l'utilisateur après validation.
    Public ReadOnly Property SiretSaisi As String
        Get
            ' Trimmed as in btnValider_Click, so after an OK result this returns the same 14
            ' digits that passed the check.
            Return Me.txtSiret.Text.Trim()
        End Get
    End Property

    'Description : Prépare le formulaire à l'ouverture.
    Private Sub FormSiret_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        'Réinitialise la zone de saisie et les indications visuelles.
        Me.txtSiret.Clear()
        Me.lblErreur.Visible = False

        'Place directement le curseur dans le champ obligatoire.
        Me.txtSiret.Focus()

    End Sub

    'Description : Limite volontairement la saisie aux chiffres.
    Private Sub txtSiret_KeyPress(sender As Object, e As KeyPressEventArgs) Handles txtSiret.KeyPress

        'Ignore toute touche qui n'est ni une commande de saisie ni un chiffre.
        If Not Char.IsControl(e.KeyChar) AndAlso Not Char.IsDigit(e.KeyChar) Then

            ' Typed non-digits are dropped, but control characters pass so Backspace and clipboard
            ' shortcuts work; pasted text is not filtered here, hence the regex check on
            ' validation.
            e.Handled = True

        End If

    End Sub

    'Description : Met à jour le compteur de saisie et retire l'état d'erreur dès le prochain caractère saisi.
    Private Sub txtSiret_TextChanged(sender As Object, e As EventArgs) Handles txtSiret.TextChanged

        Me.lblErreur.Visible = False
        ' Counts the raw length, capped at 14 by MaxLength; for example, five digits show "5 / 14
        ' chiffres".
        Me.lblCompteur.Text = Me.txtSiret.Text.Length.ToString() & " / 14 chiffres"

    End Sub

    'Description : Valide le SIRET et ferme le formulaire pour autoriser le logiciel à démarrer.
    Private Sub btnValider_Click(sender As Object, e As EventArgs) Handles btnValider.Click

        Dim valeurSiret As String = Me.txtSiret.Text.Trim()

        'Refuse toute valeur qui n'est pas un SIRET français de 14 chiffres.
        If Not Regex.IsMatch(valeurSiret, "^\d{14}$") Then

            Me.lblErreur.Text = "Le SIRET doit contenir exactement 14 chiffres."
            Me.lblErreur.Visible = True

            MessageBox.Show(
                "Veuillez saisir un SIRET composé exactement de 14 chiffres.",
                "SIRET invalide",
                MessageBoxButtons.OK,
                MessageBoxIcon.Exclamation
            )

            Me.txtSiret.Focus()
            Me.txtSiret.SelectAll()

            Return

        End If

        'Demande une confirmation volontaire avant de retenir cette valeur.
        Dim reponse As DialogResult = MessageBox.Show(
            "SIRET saisi : " & valeurSiret & vbCrLf & vbCrLf &
            "Ce SIRET sera utilisé pour contrôler les catalogues XML générés." & vbCrLf & vbCrLf &
            "Confirmez-vous ce SIRET ?",
            "Confirmer le SIRET",
            MessageBoxButtons.YesNo,
            MessageBoxIcon.Question
        )

        ' Any answer other than Yes keeps the dialog open with the text selected for correction.
        If reponse <> DialogResult.Yes Then

            Me.txtSiret.Focus()
            Me.txtSiret.SelectAll()
            Return

        End If

        ' OK is set only here, after both the format check and the confirmation have passed.
        Me.DialogResult = DialogResult.OK
        Me.Close()

    End Sub

    'Description : Annule le démarrage du logiciel lorsque l'utilisateur choisit de quitter.
    Private Sub btnQuitter_Click(sender As Object, e As EventArgs) Handles btnQuitter.Click

        ' Also reached by pressing Escape, since this button is the form's CancelButton.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()

    End Sub

End Class
