''' <summary>
''' Starts the Windows Forms application. It enables visual styles, then starts the diagnostic log
''' before showing anything, then requires acceptance of the current conditions and, if needed, a
''' SIRET entry. Cancelling either dialog ends the program without opening the home form. Once the
''' home form closes or fails, a shutdown call always runs.
''' </summary>
Public Module Program

    <STAThread>
    Public Sub Main()
        Application.EnableVisualStyles()
        Application.SetCompatibleTextRenderingDefault(False)

        JournalTechnique.Initialiser()

        ' La version courante des conditions doit d'abord être acceptée.
        If Not GestionLicence.ConditionsAccepteesPourVersionCourante() Then
            Using formConditions As New FormConditions()
                If formConditions.ShowDialog() <> DialogResult.OK Then
                    Exit Sub
                End If
            End Using

            ' The check is repeated after OK, so the dialog's result alone is not enough to
            ' continue.
            If Not GestionLicence.ConditionsAccepteesPourVersionCourante() Then
                Exit Sub
            End If
        End If

        If Not GestionLicence.SiretEstEnregistre() Then
            Using formSiret As New FormSiret()
                If formSiret.ShowDialog() <> DialogResult.OK Then
                    Exit Sub
                End If

                Try
                    GestionLicence.EnregistrerSiret(formSiret.SiretSaisi)
                Catch ex As Exception
                    ' A failed save is logged and shown to the user, and the program stops before
                    ' the home form.
                    JournalTechnique.EnregistrerException("Enregistrement du SIRET", ex)
                    MessageBox.Show("Le SIRET n'a pas pu être enregistré." & vbCrLf & vbCrLf & ex.Message, "Enregistrement du SIRET impossible",
                                    MessageBoxButtons.OK, MessageBoxIcon.Error)
                    Exit Sub
                End Try
            End Using
        End If

        Try
            Application.Run(New FormAccueil())
        Finally
            ' Finally runs even when Application.Run throws.
            FormRecuperationCatalogueEdof.ShutdownApplicationSession()
        End Try
    End Sub

End Module
