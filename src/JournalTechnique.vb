' Keeps a small local diagnostic log. Events and exceptions are formatted into timestamped lines
' and appended to a file in a folder under the user's local application data. Before each append,
' the file is renamed to a single backup once it reaches the size limit, so at most two log files
' exist. Initialiser hooks the UI-thread and app-domain unhandled-exception events once and
' records a start event. Local paths are masked before writing, and writing, rotating and reading
' all swallow errors so logging never interrupts the caller.
Imports System.IO
Imports System.Text
Imports System.Threading

Public Module JournalTechnique
    ''' <summary>
    ''' 512 × 1024 = 524,288 bytes. The size is checked before a line is added, so the live file can
    ''' go past this by the last line written.
    ''' </summary>
    Private Const TailleMaxOctets As Long = 512L * 1024L
    Private Const NomJournal As String = "diagnostic.log"
    Private Const NomAncienJournal As String = "diagnostic.old.log"
    ''' <summary>
    ''' Guards Initialiser so that a second call does not attach the handlers again, which would log
    ''' every unhandled exception twice.
    ''' </summary>
    Private initialise As Boolean = False

    Public Sub Initialiser()
        If initialise Then Exit Sub
        initialise = True

        AddHandler Application.ThreadException, AddressOf GererExceptionInterface
        AddHandler AppDomain.CurrentDomain.UnhandledException, AddressOf GererExceptionDomaine

        EnregistrerEvenement("Application", "Démarrage du logiciel.")
    End Sub

    Public Sub EnregistrerEvenement(categorie As String, message As String)
        EcrireLigne(categorie, message)
    End Sub

    Public Sub EnregistrerException(contexte As String, ex As Exception)
        If ex Is Nothing Then
            EcrireLigne(contexte, "Exception non disponible.")
            Exit Sub
        End If

        ' Only the category is flattened by EcrireLigne, so an exception's stack trace spans
        ' several physical lines of the file, and LireDernieresLignes counts those lines rather
        ' than entries.
        Dim message As String = ex.GetType().FullName & " : " & ex.Message

        If Not String.IsNullOrWhiteSpace(ex.StackTrace) Then
            message &= vbCrLf & NettoyerInformationsLocales(ex.StackTrace)
        End If

        EcrireLigne(contexte, message)
    End Sub

    Public Function ObtenirCheminJournal() As String
        Return Path.Combine(ObtenirDossier(), NomJournal)
    End Function

    Public Function ObtenirDossierJournal() As String
        Return ObtenirDossier()
    End Function

    Public Function LireDernieresLignes(nombreMaximum As Integer) As String
        Try
            Dim chemin As String = ObtenirCheminJournal()
            If Not File.Exists(chemin) Then Return "Aucun événement technique enregistré."

            Dim toutesLesLignes() As String = File.ReadAllLines(chemin, Encoding.UTF8)
            If toutesLesLignes.Length = 0 Then Return "Aucun événement technique enregistré."

            ' With 100 lines and nombreMaximum = 20, reading starts at index 80 and returns the
            ' last 20 lines. Zero or negative counts are treated as 1, and a count above 100
            ' starts at 0.
            Dim indexDepart As Integer = Math.Max(0, toutesLesLignes.Length - Math.Max(1, nombreMaximum))
            Dim resultat As New StringBuilder

            For i As Integer = indexDepart To toutesLesLignes.Length - 1
                resultat.AppendLine(toutesLesLignes(i))
            Next

            ' TrimEnd drops the newline that AppendLine added after the last line.
            Return resultat.ToString().TrimEnd()
        Catch ex As Exception
            ' Failures come back as text for display instead of being thrown.
            Return "Lecture du journal impossible : " & ex.Message
        End Try
    End Function

    ''' <summary>
    ''' The exception is logged before the message box so the entry exists even if showing the box
    ''' fails. Application.Exit still runs in that case.
    ''' </summary>
    Private Sub GererExceptionInterface(sender As Object, e As ThreadExceptionEventArgs)
        EnregistrerException("Exception interface non gérée", e.Exception)

        Try
            MessageBox.Show(
                "Une erreur technique inattendue est survenue." & vbCrLf & vbCrLf &
                "Un journal local a été enregistré pour faciliter le diagnostic." & vbCrLf &
                "Le logiciel va se fermer.",
                "Erreur technique",
                MessageBoxButtons.OK,
                MessageBoxIcon.Error)
        Catch
        End Try

        Application.Exit()
    End Sub

    ''' <summary>
    ''' ExceptionObject is typed Object and need not be an Exception, hence the TryCast and the
    ''' generic fallback message. This handler only records the error.
    ''' </summary>
    Private Sub GererExceptionDomaine(sender As Object, e As UnhandledExceptionEventArgs)
        Dim ex As Exception = TryCast(e.ExceptionObject, Exception)

        If ex IsNot Nothing Then
            EnregistrerException("Exception non gérée", ex)
        Else
            EnregistrerEvenement("Exception non gérée", "Une erreur non gérée de type inconnu est survenue.")
        End If
    End Sub

    Private Sub EcrireLigne(categorie As String, message As String)
        Try
            Dim chemin As String = ObtenirCheminJournal()
            ' Rotation happens before the line is built, so the new line goes into a fresh file
            ' when the limit was reached.
            EffectuerRotationSiNecessaire(chemin)

            ' Each line reads "timestamp | category | message". Line breaks in the category are
            ' replaced so the separators stay on the entry's first line.
            Dim ligne As String =
                DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") &
                " | " & NettoyerUneLigne(categorie) &
                " | " & NettoyerInformationsLocales(If(message, "")) & vbCrLf

            File.AppendAllText(chemin, ligne, Encoding.UTF8)
        Catch
            ' Le journal technique ne doit jamais bloquer le logiciel.
        End Try
    End Sub

    Private Function ObtenirDossier() As String
        Dim dossier As String = Path.Combine(
            Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
            "RENRODOR Formation",
            "Generateur XML EDOF")

        ' CreateDirectory does nothing when the folder exists, so every path lookup also ensures
        ' the folder is present.
        Directory.CreateDirectory(dossier)
        Return dossier
    End Function

    Private Sub EffectuerRotationSiNecessaire(chemin As String)
        ' If rotation fails, the error is ignored and writing continues into the oversized file.
        Try
            If Not File.Exists(chemin) Then Exit Sub

            Dim infos As New FileInfo(chemin)
            If infos.Length < TailleMaxOctets Then Exit Sub

            Dim cheminAncien As String = Path.Combine(ObtenirDossier(), NomAncienJournal)

            ' The old backup is removed first because File.Move throws when the destination
            ' already exists.
            If File.Exists(cheminAncien) Then
                File.Delete(cheminAncien)
            End If

            File.Move(chemin, cheminAncien)
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Turns CR and LF into spaces and trims. Nothing passes through as Nothing; it becomes an
    ''' empty string.
    ''' </summary>
    Private Function NettoyerUneLigne(valeur As String) As String
        Return If(valeur, "").
               Replace(vbCr, " ").
               Replace(vbLf, " ").
               Trim()
    End Function

    Private Function NettoyerInformationsLocales(valeur As String) As String
        Dim resultat As String = If(valeur, "")

        Try
            ' The profile is replaced before the application folder. If the application folder
            ' lies inside the profile, its text already begins with %USERPROFILE% and the second
            ' replacement finds no match.
            Dim profil As String = Environment.GetFolderPath(Environment.SpecialFolder.UserProfile)
            If Not String.IsNullOrWhiteSpace(profil) Then
                resultat = resultat.Replace(profil, "%USERPROFILE%")
            End If
        Catch
        End Try

        Try
            ' Trailing separators are removed so the folder path also matches where a trace names
            ' the folder itself. String.Replace compares case-sensitively.
            Dim application As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar)
            If Not String.IsNullOrWhiteSpace(application) Then
                resultat = resultat.Replace(application, "%APPLICATION%")
            End If
        Catch
        End Try

        Return resultat
    End Function

End Module
