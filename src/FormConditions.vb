' Displays the terms of use and the privacy policy, read as UTF-8 text files from the Ressources
' folder beside the executable, and records acceptance only when both files are present and not
' blank and both boxes are ticked. On load, the checkboxes and the accept button are reset, and
' then ChargerDocuments sets documentsCharges. That flag is tested by both MettreAJourBouton and
' the accept handler. Accepting stores the choice through GestionLicence, reads it back and closes
' with OK, while refusing closes with Cancel.
Imports System.IO

Public Class FormConditions
    Private ReadOnly cheminCgu As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ressources", "CGU_0.2-PROJET.txt")
    Private ReadOnly cheminConfidentialite As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ressources", "Politique_Confidentialite_0.2-PROJET.txt")
    ''' <summary>
    ''' True only after both files were read and neither is empty or whitespace.
    ''' </summary>
    Private documentsCharges As Boolean = False

    Private Sub FormConditions_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        lblVersionCgu.Text = "Version CGU : 0.2-PROJET"
        lblVersionConfidentialite.Text = "Version confidentialité : 0.2-PROJET"

        chkCgu.Checked = False
        chkConfidentialite.Checked = False
        btnAccepter.Enabled = False

        ChargerDocuments()
    End Sub

    Private Sub ChargerDocuments()
        ' Cleared first so that a missing file or a read error leaves acceptance blocked.
        documentsCharges = False

        If Not File.Exists(cheminCgu) Then
            AfficherRessourceManquante("Conditions Générales d'Utilisation", cheminCgu)
            ' Returning here skips MettreAJourBouton, but AfficherRessourceManquante has already
            ' disabled the button and both checkboxes.
            Return
        End If

        If Not File.Exists(cheminConfidentialite) Then
            AfficherRessourceManquante("Politique de confidentialité", cheminConfidentialite)
            Return
        End If

        Try
            txtCgu.Text = File.ReadAllText(cheminCgu, System.Text.Encoding.UTF8)
            txtConfidentialite.Text = File.ReadAllText(cheminConfidentialite, System.Text.Encoding.UTF8)
            ' A file containing only line breaks counts as empty and keeps the flag false.
            documentsCharges = Not String.IsNullOrWhiteSpace(txtCgu.Text) AndAlso
                               Not String.IsNullOrWhiteSpace(txtConfidentialite.Text)

            If documentsCharges Then
                lblEtat.Text = "Veuillez lire les deux documents avant de continuer."
                lblEtat.ForeColor = Color.DimGray
            Else
                lblEtat.Text = "Un des documents est vide. L'acceptation est impossible."
                lblEtat.ForeColor = Color.Firebrick
            End If
        Catch ex As Exception
            ' If either read throws, the assignment above is never reached, so documentsCharges
            ' stays false and the button stays disabled.
            lblEtat.Text = "Impossible de charger les documents."
            lblEtat.ForeColor = Color.Firebrick
            MessageBox.Show(
                "Les conditions n'ont pas pu être chargées." & vbCrLf & vbCrLf & ex.Message,
                "Erreur de lecture",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
        End Try

        MettreAJourBouton()
    End Sub

    Private Sub AfficherRessourceManquante(nomDocument As String, chemin As String)
        txtCgu.Clear()
        txtConfidentialite.Clear()
        lblEtat.Text = "Document obligatoire manquant : " & nomDocument
        lblEtat.ForeColor = Color.Firebrick
        chkCgu.Enabled = False
        chkConfidentialite.Enabled = False
        btnAccepter.Enabled = False

        MessageBox.Show(
            nomDocument & " introuvable." & vbCrLf & vbCrLf &
            "Fichier attendu :" & vbCrLf & chemin & vbCrLf & vbCrLf &
            "Veuillez réparer ou réinstaller l'application.",
            "Ressource manquante",
            MessageBoxButtons.OK,
            MessageBoxIcon.Error)
    End Sub

    Private Sub chkConditions_CheckedChanged(sender As Object, e As EventArgs) Handles chkCgu.CheckedChanged, chkConfidentialite.CheckedChanged
        MettreAJourBouton()
    End Sub

    Private Sub MettreAJourBouton()
        ' All three conditions are required, so unticking either box disables the button again.
        btnAccepter.Enabled = documentsCharges AndAlso chkCgu.Checked AndAlso chkConfidentialite.Checked
    End Sub

    Private Sub btnAccepter_Click(sender As Object, e As EventArgs) Handles btnAccepter.Click
        ' The full condition is checked again here instead of relying on the button's Enabled
        ' state.
        If documentsCharges AndAlso chkCgu.Checked AndAlso chkConfidentialite.Checked Then
            Try
                GestionLicence.EnregistrerAcceptationConditions()
                ' The stored state is read back, and a missing or non-accepted result is thrown
                ' into the catch below, so the form stays open and shows the error.
                Dim etat As EtatAcceptationConditions = GestionLicence.ObtenirEtatAcceptationConditions()
                If etat Is Nothing OrElse Not etat.Acceptee Then
                    Throw New InvalidOperationException("L'acceptation n'a pas pu être relue après son enregistrement.")
                End If

                DialogResult = DialogResult.OK
                Close()
            Catch ex As Exception
                MessageBox.Show(
                    "L'acceptation des conditions n'a pas pu être enregistrée." & vbCrLf & vbCrLf & ex.Message,
                    "Enregistrement impossible",
                    MessageBoxButtons.OK,
                    MessageBoxIcon.Error)
            End Try
        End If
    End Sub

    Private Sub btnRefuser_Click(sender As Object, e As EventArgs) Handles btnRefuser.Click
        ' Cancel tells the caller that the conditions were refused.
        DialogResult = DialogResult.Cancel
        Close()
    End Sub
End Class
