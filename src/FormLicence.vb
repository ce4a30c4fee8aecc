''' <summary>
''' Shows the local licence state of this machine and lets the user activate a typed annual key,
''' deactivate the stored key, or open the purchase page. Activation and deactivation first call the
''' licence server through ClientLicenceApi with the installation identifier. They change local
''' storage through GestionLicence only after the server answers Ok. During each server call,
''' BasculerInterface locks the controls, and the Finally block unlocks them again. On success the
''' form closes with DialogResult.OK so the caller can tell the licence state changed.
''' </summary>
Public Class FormLicence

    Private Sub FormLicence_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ActualiserEtatLocal()
        txtCleLicence.Clear()
        txtCleLicence.Focus()
    End Sub

    ''' <summary>
    ''' Maps the stored status to the label text and the deactivate button. An expired licence still
    ''' allows deactivation, so the key can be released on the server. Any other status disables the
    ''' button.
    ''' </summary>
    Private Sub ActualiserEtatLocal()
        Dim etat As EtatLicenceLocale = GestionLicence.ObtenirEtatLicence()

        Select Case etat.Statut
            Case StatutLicenceLocale.LicenceAnnuelleActive
                lblEtat.Text = "Licence annuelle active sur ce poste : " & etat.CleMasquee
                btnDesactiver.Enabled = True
            Case StatutLicenceLocale.LicenceAnnuelleExpiree
                lblEtat.Text = "La licence annuelle enregistrée sur ce poste est expirée."
                btnDesactiver.Enabled = True
            Case Else
                lblEtat.Text = "Aucune licence annuelle n'est activée sur ce poste."
                btnDesactiver.Enabled = False
        End Select
    End Sub

    Private Sub btnActiver_Click(sender As Object, e As EventArgs) Handles btnActiver.Click
        ' Trimming makes a whitespace-only entry count as empty, and the server receives the key
        ' without stray spaces.
        Dim cle As String = txtCleLicence.Text.Trim()
        If cle = "" Then
            MessageBox.Show("Veuillez saisir votre clé de licence.", "Clé de licence manquante", MessageBoxButtons.OK, MessageBoxIcon.Warning)
            txtCleLicence.Focus()
            Exit Sub
        End If

        BasculerInterface(False)
        Try
            lblEtat.Text = "Connexion au serveur de licences RENRODOR..."
            ' The call below blocks the UI thread, so pumping messages here lets the new label
            ' text paint first.
            Application.DoEvents()

            Dim installationId As String = GestionLicence.ObtenirIdentifiantInstallation()
            Dim reponse As ReponseLicenceApi = ClientLicenceApi.ActiverLicence(cle, installationId)

            ' A null response and a refused response are handled the same way. Exit Sub inside the
            ' Try still runs Finally, which re-enables the controls.
            If reponse Is Nothing OrElse Not reponse.Ok Then
                lblEtat.Text = If(reponse Is Nothing, "Activation impossible.", reponse.Message)
                MessageBox.Show(If(reponse Is Nothing, "Le serveur n'a retourné aucune réponse.", reponse.Message), "Activation refusée", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' The key is written locally only after the server accepted it, so a refusal or an
            ' exception leaves the local state unchanged.
            GestionLicence.EnregistrerLicenceAnnuelle(cle, reponse)
            lblEtat.Text = "Licence activée avec succès."
            MessageBox.Show("La licence annuelle a été activée sur ce poste." & vbCrLf & vbCrLf &
                            "Expiration : " & If(String.IsNullOrWhiteSpace(reponse.DateExpiry), "-", reponse.DateExpiry),
                            "Licence activée", MessageBoxButtons.OK, MessageBoxIcon.Information)
            ' Setting DialogResult closes a modal dialog on its own; Close makes the exit
            ' explicit. Finally still runs afterwards on the closing form.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            lblEtat.Text = "Une erreur est survenue pendant l'activation."
            MessageBox.Show(ex.Message, "Erreur d'activation", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            BasculerInterface(True)
        End Try
    End Sub

    Private Sub btnDesactiver_Click(sender As Object, e As EventArgs) Handles btnDesactiver.Click
        ' Deactivation uses the key stored on this machine, not the text box content.
        Dim cle As String = GestionLicence.ObtenirCleLicenceAnnuelle()
        If String.IsNullOrWhiteSpace(cle) Then
            MessageBox.Show("Aucune licence annuelle locale n'a été trouvée.", "Aucune licence", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Exit Sub
        End If

        Dim rep As DialogResult = MessageBox.Show(
            "Voulez-vous vraiment désactiver la licence sur ce poste ?" & vbCrLf & vbCrLf &
            "La clé pourra ensuite être activée sur un autre ordinateur.",
            "Désactiver ce poste", MessageBoxButtons.YesNo, MessageBoxIcon.Question)

        ' Any answer other than Yes, including closing the box, cancels with the controls never
        ' locked.
        If rep <> DialogResult.Yes Then Exit Sub

        BasculerInterface(False)
        Try
            lblEtat.Text = "Désactivation en cours..."
            Application.DoEvents()

            Dim installationId As String = GestionLicence.ObtenirIdentifiantInstallation()
            Dim reponse As ReponseLicenceApi = ClientLicenceApi.DesactiverLicence(cle, installationId)

            If reponse Is Nothing OrElse Not reponse.Ok Then
                lblEtat.Text = If(reponse Is Nothing, "Désactivation impossible.", reponse.Message)
                MessageBox.Show(If(reponse Is Nothing, "Le serveur n'a retourné aucune réponse.", reponse.Message), "Désactivation refusée", MessageBoxButtons.OK, MessageBoxIcon.Warning)
                Exit Sub
            End If

            ' Local removal happens only after the server confirms. If the server refuses, the key
            ' stays stored and the user can retry.
            GestionLicence.SupprimerLicenceAnnuelle()
            MessageBox.Show("La licence a été désactivée sur ce poste." & vbCrLf & vbCrLf &
                            "Elle peut maintenant être activée sur un autre ordinateur.",
                            "Licence désactivée", MessageBoxButtons.OK, MessageBoxIcon.Information)
            Me.DialogResult = DialogResult.OK
            Me.Close()
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Erreur de désactivation", MessageBoxButtons.OK, MessageBoxIcon.Error)
        Finally
            BasculerInterface(True)
        End Try
    End Sub

    Private Sub btnAcheter_Click(sender As Object, e As EventArgs) Handles btnAcheter.Click
        Try
            ' UseShellExecute set to True lets the system open the address with its default
            ' handler instead of treating it as an executable path.
            Process.Start(New ProcessStartInfo() With {
                .FileName = GestionLicence.UrlAchat,
                .UseShellExecute = True
            })
        Catch ex As Exception
            MessageBox.Show("Impossible d'ouvrir la page d'achat." & vbCrLf & vbCrLf &
                            GestionLicence.UrlAchat & vbCrLf & vbCrLf & ex.Message,
                            "Ouverture du site impossible", MessageBoxButtons.OK, MessageBoxIcon.Error)
        End Try
    End Sub

    Private Sub btnFermer_Click(sender As Object, e As EventArgs) Handles btnFermer.Click
        Me.Close()
    End Sub

    Private Sub BasculerInterface(active As Boolean)
        txtCleLicence.Enabled = active
        btnActiver.Enabled = active
        btnAcheter.Enabled = active
        btnFermer.Enabled = active
        If active Then
            ' The button is not restored to its earlier state but recomputed from storage. After a
            ' successful activation it becomes available at once.
            btnDesactiver.Enabled = GestionLicence.AUneLicenceAnnuelleLocale()
        Else
            btnDesactiver.Enabled = False
        End If
        Me.Cursor = If(active, Cursors.Default, Cursors.WaitCursor)
    End Sub
End Class
