' Remplace le serveur de licences que joint le module ClientLicenceApi (RENRODOR_SERVEUR_LICENCES).
' Écrit d'après ce que ce module envoie et lit : il refuse toujours les requêtes POST
' wp-json/renrodor-license/v1/licenses/activate, check et deactivate par un problème HTTP 404
' (application/problem+json, code license_not_found), et son index REST (GET wp-json/) cite
' l'espace renrodor-license/v1 que TesterSanteApi y cherche. Il ne signe rien et ne sert aucune clé.

Public Class ServeurLicences
    Inherits ServeurLocal

    Private Const EspaceLicences As String = "renrodor-license/v1"

    Protected Overrides Sub Traiter(requete As HttpListenerRequest, reponse As HttpListenerResponse)
        Dim chemin = ServeurLocal.Chemin(requete)

        If requete.HttpMethod = "GET" AndAlso chemin = "/wp-json" Then
            Repondre(reponse, 200, "application/json", New JObject From {
                {"name", "Serveur de licences de remplacement"},
                {"namespaces", New JArray(EspaceLicences)}})
            Return
        End If

        Dim action = chemin.Substring(chemin.LastIndexOf("/"c) + 1)
        If requete.HttpMethod = "POST" AndAlso chemin.StartsWith("/wp-json/" & EspaceLicences & "/licenses/") AndAlso
           {"activate", "check", "deactivate"}.Contains(action) Then
            LireCorps(requete)
            Repondre(reponse, 404, "application/problem+json", New JObject From {
                {"type", "about:blank"},
                {"title", "Licence inconnue"},
                {"status", 404},
                {"code", "license_not_found"},
                {"detail", "Aucune licence ne correspond à cette clé."}})
            Return
        End If

        Repondre(reponse, 404, "application/problem+json", New JObject From {
            {"type", "about:blank"}, {"title", "Route inconnue"}, {"status", 404}, {"code", "rest_no_route"}})
    End Sub
End Class
