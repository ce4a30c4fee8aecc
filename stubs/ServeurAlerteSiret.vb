' Remplace le serveur d'alerte SIRET auquel FormGenerateur.EnvoyerAlerteSiretServeur écrit
' (RENRODOR_SERVEUR_ALERTE_SIRET). Écrit d'après ce que le programme envoie (POST d'un formulaire
' installation_id, siret_reference, sirets_xml, file_name, app_version, license_type, masked_key) et
' lit (JSON ok / code / message, LireReponseAlerteSiret) : chaque alerte reçue est gardée, affichée
' sur la console et ajoutée au fichier journal donné ; un corps sans installation_id ou
' siret_reference est refusé (ok false).

Public Class ServeurAlerteSiret
    Inherits ServeurLocal

    Private ReadOnly fichierJournal As String

    ''' <summary>Alertes reçues et acceptées, dans l'ordre (nom du champ → valeur).</summary>
    Public ReadOnly Alertes As New List(Of Dictionary(Of String, String))

    ''' <param name="fichierJournal">Fichier auquel chaque alerte est ajoutée (une ligne) ; aucun si vide.</param>
    Public Sub New(Optional fichierJournal As String = "")
        Me.fichierJournal = fichierJournal
    End Sub

    Protected Overrides Sub Traiter(requete As HttpListenerRequest, reponse As HttpListenerResponse)
        If requete.HttpMethod <> "POST" OrElse Chemin(requete) <> "/alert-siret" Then
            Repondre(reponse, 404, "application/json", New JObject From {{"ok", False}, {"code", "rest_no_route"}, {"message", "Route inconnue."}})
            Return
        End If

        ' Corps application/x-www-form-urlencoded : champs séparés par « & », valeurs encodées.
        Dim champs As New Dictionary(Of String, String)
        For Each paire In LireCorps(requete).Split({"&"c}, StringSplitOptions.RemoveEmptyEntries)
            Dim morceaux = paire.Split({"="c}, 2)
            champs(Decoder(morceaux(0))) = If(morceaux.Length > 1, Decoder(morceaux(1)), "")
        Next

        If String.IsNullOrWhiteSpace(Valeur(champs, "installation_id")) OrElse String.IsNullOrWhiteSpace(Valeur(champs, "siret_reference")) Then
            Repondre(reponse, 400, "application/json", New JObject From {
                {"ok", False}, {"code", "missing_fields"}, {"message", "installation_id et siret_reference sont requis."}})
            Return
        End If

        Dim ligne = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss") & " alerte SIRET : " &
            String.Join(" ", champs.Select(Function(c) c.Key & "=" & c.Value))
        SyncLock Alertes
            Alertes.Add(champs)
            Console.WriteLine(ligne)
            If fichierJournal <> "" Then File.AppendAllText(fichierJournal, ligne & Environment.NewLine)
        End SyncLock
        Repondre(reponse, 200, "application/json", New JObject From {
            {"ok", True}, {"code", "alert_recorded"}, {"message", "Alerte SIRET enregistrée par le serveur de remplacement."}})
    End Sub

    Private Shared Function Decoder(texte As String) As String
        Return Uri.UnescapeDataString(texte.Replace("+", " "))
    End Function

    Private Shared Function Valeur(champs As Dictionary(Of String, String), nom As String) As String
        Dim resultat As String = Nothing
        Return If(champs.TryGetValue(nom, resultat), resultat, "")
    End Function
End Class
