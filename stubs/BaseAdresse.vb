' Remplace la Base Adresse nationale (service de géocodage /geocodage/search) qu'interroge
' EdofGeocoder.FindAsync. Écrit d'après ce que le programme envoie (GET ?q=adresse&limit=5) et lit
' (features[].properties.postcode, features[].properties.city, features[].geometry.coordinates
' [longitude, latitude]) : les adresses viennent de la petite table adresses.csv de ce dossier.

Public Class BaseAdresse
    Inherits ServeurLocal

    ''' <summary>Une ligne de adresses.csv.</summary>
    Private Class Adresse
        Public Texte, CodePostal, Ville As String
        Public Longitude, Latitude As Double
        Public Mots As HashSet(Of String)
    End Class

    Private ReadOnly adresses As List(Of Adresse) = ChargerTable()

    Private Shared Function ChargerTable() As List(Of Adresse)
        Using flux = GetType(BaseAdresse).Assembly.GetManifestResourceStream("adresses.csv"),
              lecteur As New StreamReader(flux, Encoding.UTF8)
            ' La première ligne porte les noms des colonnes.
            Return lecteur.ReadToEnd().Split({vbCrLf, vbLf}, StringSplitOptions.RemoveEmptyEntries).Skip(1).
                Select(Function(ligne) ligne.Split(";"c)).
                Select(Function(c) New Adresse With {
                    .Texte = c(0), .CodePostal = c(1), .Ville = c(2),
                    .Longitude = Double.Parse(c(3), Globalization.CultureInfo.InvariantCulture),
                    .Latitude = Double.Parse(c(4), Globalization.CultureInfo.InvariantCulture),
                    .Mots = New HashSet(Of String)(Mots(c(0) & " " & c(1) & " " & c(2)))}).
                ToList()
        End Using
    End Function

    ''' <summary>Mots en minuscules, sans accents ni ponctuation.</summary>
    Private Shared Function Mots(texte As String) As String()
        Dim sansAccents = New String(texte.Normalize(NormalizationForm.FormD).
            Where(Function(c) Globalization.CharUnicodeInfo.GetUnicodeCategory(c) <> Globalization.UnicodeCategory.NonSpacingMark).ToArray())
        Return sansAccents.ToLowerInvariant().
            Select(Function(c) If(Char.IsLetterOrDigit(c), c, " "c)).
            Aggregate(New StringBuilder(), Function(sb, c) sb.Append(c)).ToString().
            Split({" "c}, StringSplitOptions.RemoveEmptyEntries)
    End Function

    Protected Overrides Sub Traiter(requete As HttpListenerRequest, reponse As HttpListenerResponse)
        If requete.HttpMethod <> "GET" OrElse Chemin(requete) <> "/geocodage/search" Then
            Repondre(reponse, 404, "application/json", New JObject From {{"code", 404}, {"message", "Route inconnue."}})
            Return
        End If
        Dim q = requete.QueryString("q")
        If String.IsNullOrWhiteSpace(q) Then
            Repondre(reponse, 400, "application/json", New JObject From {{"code", 400}, {"message", "q: paramètre requis."}})
            Return
        End If
        Dim limite As Integer
        If Not Integer.TryParse(requete.QueryString("limit"), limite) OrElse limite < 1 Then limite = 10

        ' Une adresse répond quand chaque mot de q figure dans son texte, son code postal ou sa
        ' ville : une adresse absente de la table ne donne aucun résultat.
        Dim motsRecherches = Mots(q)
        Dim resultats = adresses.Where(Function(a) motsRecherches.All(Function(m) a.Mots.Contains(m))).Take(limite).
            Select(Function(a) New JObject From {
                {"type", "Feature"},
                {"geometry", New JObject From {{"type", "Point"}, {"coordinates", New JArray(a.Longitude, a.Latitude)}}},
                {"properties", New JObject From {
                    {"label", a.Texte & " " & a.CodePostal & " " & a.Ville},
                    {"postcode", a.CodePostal},
                    {"city", a.Ville}}}})
        Repondre(reponse, 200, "application/json", New JObject From {
            {"type", "FeatureCollection"},
            {"features", New JArray(resultats)},
            {"query", q}})
    End Sub
End Class
