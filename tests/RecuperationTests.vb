''' <summary>
''' Récupération du catalogue EDOF à partir d'un Bearer capturé : la chaîne telle que
''' FormRecuperationCatalogueEdof.OnStart la joint (client, service, exportateur), puis les règles
''' sur lesquelles elle repose. La fenêtre elle-même demande le runtime WebView2, absent ici.
''' </summary>
Public Class RecuperationTests
    ''' <summary>
    ''' The organism SIRET used both in the authorisation context and in the API routes.
    ''' </summary>
    Private Const Siret As String = "12345678901234"
    ''' <summary>
    ''' The same template the generator checks against. The exporter writes from it, and the last
    ''' test alters copies of it.
    ''' </summary>
    Private Shared ReadOnly Modele As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Ressources", "Modele_Catalogue_EDOF_RENRODOR.xlsx")

    Public Sub New()
        ' Runs before each test, as in the generation tests.
        Serveurs.Demarrer()
    End Sub

    Private Shared Function Catalogue(nombreFormations As Integer) As JObject
        ' Produces {"trainings":[{"shortId":"F1"}, …]} with n entries. Catalogue(0) gives an empty
        ' array.
        Return New JObject(New JProperty("trainings", New JArray(Enumerable.Range(1, nombreFormations).Select(Function(i) New JObject(New JProperty("shortId", "F" & i.ToString()))))))
    End Function

    <Fact>
    Public Async Function ChaineDepuisUnBearerCapture() As Task
        ' Le Bearer capturé a expiré : EDOF le refuse, et le renouvellement (le navigateur
        ' rechargé) fournit celui qu'EDOF attend désormais.
        Dim api As New Stubs.ApiEdofPrivee("Bearer renouvele")
        ' The stub accepts only "Bearer renouvele", so the first request made with this Bearer is
        ' refused.
        Dim auth As New EdofAuthContext("Bearer capture", Siret)
        Dim renouvellements As Integer = 0
        Dim resultat As EdofRecoveryResult
        ' Renewal callback: it counts calls, copies the Bearer the stub now expects into the
        ' context, and returns True so the client retries the refused request.
        Using client As New EdofCatalogueClient(auth, api, Function(ancien, ct)
                                                               renouvellements += 1
                                                               auth.RefreshAuthorization(api.Bearer, Siret)
                                                               Return Task.FromResult(True)
                                                           End Function)
            resultat = Await New EdofCatalogueRecoveryService(client, auth.Siret).RecoverAsync(Nothing, Threading.CancellationToken.None)
        End Using
        Dim sortie = Path.Combine(Path.GetTempPath(), "Catalogue_EDOF_recupere_" & Guid.NewGuid().ToString("N") & ".xlsx")
        ' Le classeur est écrit sous la culture des utilisateurs.
        Dim culture = Globalization.CultureInfo.CurrentCulture
        ' The culture is switched to fr-FR, which uses a decimal comma, and restored in Finally
        ' even when an assertion fails. The dotted coordinates expected below show that the export
        ' does not follow this culture.
        Globalization.CultureInfo.CurrentCulture = New Globalization.CultureInfo("fr-FR")
        Try
            Dim lignes = EdofWorkbookExporter.Export(Modele, sortie, resultat, auth.Siret)

            ' La première page, refusée, est redemandée avec le nouveau Bearer ; la seconde commence à
            ' l'indice 10.
            Assert.Equal(1, renouvellements)
            ' Keeps only catalogue page requests; element 1 after splitting on '=' and '&' is the
            ' first query value. The values are 0 (refused), 0 again with the new Bearer, then 10:
            ' eleven formations need a second page starting at 10.
            Assert.Equal({"0", "0", "10"}, api.Requetes.Where(Function(r) r.Contains("/organisms/")).Select(Function(r) r.Split("="c, "&"c)(1)))
            ' F01 : A1 avec sa session S1, A2 sans session ; F02 à F11 sans action.
            Assert.Equal({11, 2, 1, 12, 12}, {resultat.FormationCount, resultat.ActionCount, resultat.SessionCount, resultat.Items.Count, lignes})
            ' Lieu de formation et inscription de A1 résolus, information de A1 non résolue ; le
            ' lieu de A2 portait déjà ses coordonnées.
            Assert.Equal({2, 1, 0}, {resultat.GeocodedCount, resultat.UngeocodedCount, resultat.Warnings.Count})

            ' The exported sheet goes through the generator's own structure check. It throws
            ' (wrapped) if the file no longer matches the template, so reaching the next line is
            ' the assertion.
            Using classeur As New XLWorkbook(sortie)
                Dim feuille = classeur.Worksheet(EdofWorkbookExporter.SheetName)
                Using generateur As New FormGenerateur()
                    GetType(FormGenerateur).GetMethod("ValiderStructureClasseur", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Invoke(generateur, {feuille})
                End Using
                ' Finds a column by its row 1 header. First throws if the header is missing, so a
                ' renamed column fails here.
                Dim cellule = Function(ligne As Integer, entete As String) feuille.Cell(ligne, feuille.Row(1).CellsUsed().First(Function(c) c.GetString() = entete).Address.ColumnNumber)
                Assert.Equal({"F01", "A1", "S1"}, {cellule(2, "numero_formation").GetString(), cellule(2, "numero_action").GetString(), cellule(2, "numero_session").GetString()})
                ' Chaque date garde le jour écrit dans son propre décalage (minuit à +01:00 pour le début de session).
                Assert.Equal({"20240115", "20240603", "20250214", "20241002", "20250310"}, {cellule(2, "datecrea_formation").GetString(), cellule(2, "datemaj_action").GetString(), cellule(2, "date-information_action").GetString(), cellule(2, "datemaj_session").GetString(), cellule(2, "datedebut_session").GetString()})
                Assert.Equal({"F01", "A2", ""}, {cellule(3, "numero_formation").GetString(), cellule(3, "numero_action").GetString(), cellule(3, "numero_session").GetString()})
                ' Twelve items occupy rows 2–13: F01 takes rows 2 and 3, and F02 to F11 follow on
                ' rows 4 to 13.
                Assert.Equal({"F02", "", "F11"}, {cellule(4, "numero_formation").GetString(), cellule(4, "numero_action").GetString(), cellule(13, "numero_formation").GetString()})
                Dim objectif = cellule(2, "objectif_formation")
                ' The objective is written as rich text. GetString returns the plain text, while
                ' the bold run survives as its own fragment.
                Assert.True(objectif.HasRichText)
                Assert.Equal("Maîtriser les tableaux croisés et les formules.", objectif.GetString())
                Assert.True(objectif.GetRichText().Single(Function(r) r.Text = "tableaux croisés").Bold)
                Dim coordonnees = Function(ligne As Integer, adresse As String) cellule(ligne, "latitude-adresse_" & adresse).GetString() & " " & cellule(ligne, "longitude-adresse_" & adresse).GetString()
                Assert.Equal("48.86911 2.33139", coordonnees(2, "action_lieu_formation"))
                ' Both coordinates are empty, leaving only the separating space: the information
                ' address of A1 was not geocoded.
                Assert.Equal(" ", coordonnees(2, "action_information"))
                Assert.Equal("48.86911 2.33139", coordonnees(2, "session_inscription"))
                ' A2 already carried its coordinates in the API data, so they are written as
                ' received.
                Assert.Equal("45.757814 4.832011", coordonnees(3, "action_lieu_formation"))
            End Using
        Finally
            File.Delete(sortie)
            Globalization.CultureInfo.CurrentCulture = culture
        End Try
    End Function

    <Fact>
    Public Async Function ClientRenouvelleOuAbandonneSelonLaReponse() As Task
        ' The stub expects "Bearer en cours". The callback returns True without changing the
        ' context, so the retry is refused again and the client gives up after one renewal instead
        ' of looping.
        Dim api As New Stubs.ApiEdofPrivee("Bearer en cours", Catalogue(1))
        Dim auth As New EdofAuthContext("Bearer perime", Siret)
        Dim renouvellements As Integer = 0
        ' 401 : un renouvellement qui n'apporte pas de nouveau Bearer met fin à la session.
        Using client As New EdofCatalogueClient(auth, api, Function(ancien, ct)
                                                               renouvellements += 1
                                                               Return Task.FromResult(True)
                                                           End Function)
            Await Assert.ThrowsAsync(Of EdofSessionExpiredException)(Function() client.GetJsonAsync(EdofApiRoutes.Training(Siret, "F1"), Threading.CancellationToken.None))
        End Using
        Assert.Equal(1, renouvellements)

        ' The context now matches the stub, and the request log is emptied so the counts below
        ' start at zero.
        auth.RefreshAuthorization("Bearer en cours", Siret)
        api.Requetes.Clear()
        Using client As New EdofCatalogueClient(auth, api)
            ' 404 : jamais réessayé.
            Dim erreur = Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() client.GetJsonAsync(EdofApiRoutes.Training(Siret, "F9"), Threading.CancellationToken.None))
            Assert.StartsWith("EDOF semble avoir modifié son service.", erreur.Message)
            Assert.Equal(1, api.Requetes.Count)
            ' 429 : réessayé après le Retry-After.
            api.Refus429 = 1
            Dim formation = Await client.GetJsonAsync(EdofApiRoutes.Training(Siret, "F1"), Threading.CancellationToken.None)
            Assert.Equal("F1", formation.Value(Of String)("shortId"))
            Assert.Equal(3, api.Requetes.Count)
        End Using
    End Function

    ''' <summary>
    ''' total -1 : la réponse n'annonce pas de total.
    ''' </summary>
    <Theory>
    <InlineData(-1, 0, Nothing)>
    <InlineData(1, 0, "Pagination EDOF incohérente.")>
    <InlineData(0, 1, "Nombre total de formations EDOF incohérent.")>
    Public Async Function PaginationSArreteOuSignaleLIncoherence(total As Integer, nombreFormations As Integer, erreur As String) As Task
        ' A total of -1 becomes Nothing, meaning no announced total. Total 1 with no formation, or
        ' total 0 with one formation, must raise the matching error.
        Dim api As New Stubs.ApiEdofPrivee("Bearer en cours", Catalogue(nombreFormations)) With {.TotalAnnonce = If(total < 0, CType(Nothing, Integer?), total)}
        Using client As New EdofCatalogueClient(New EdofAuthContext("Bearer en cours", Siret), api)
            ' The task is started once and awaited in either branch; ThrowsAsync receives the same
            ' task rather than starting a new recovery.
            Dim recuperation = New EdofCatalogueRecoveryService(client, Siret).RecoverAsync(Nothing, Threading.CancellationToken.None)
            If erreur Is Nothing Then
                Assert.Equal(0, (Await recuperation).FormationCount)
            Else
                Assert.Equal(erreur, (Await Assert.ThrowsAsync(Of InvalidOperationException)(Function() recuperation)).Message)
            End If
        End Using
        ' In every case recovery stops after a single page request.
        Assert.Equal(1, api.Requetes.Count)
    End Function

    <Fact>
    Public Async Function PanneDeLaBaseAdresseDevientAvertissement() As Task
        ' One action whose address has no coordinates, so recovery must call the address service.
        Dim api As New Stubs.ApiEdofPrivee("Bearer en cours", JObject.Parse("{trainings: [{shortId: 'F1', actions: [{shortId: 'A1', trainingAddress: {number: '12', roadName: 'rue de la Paix', zipCode: '75002', city: 'Paris'}}]}]}"))
        Dim adresseBase = Environment.GetEnvironmentVariable("RENRODOR_BASE_ADRESSE")
        ' Points the service at a missing path under the current base address; the original value
        ' is restored in Finally.
        Environment.SetEnvironmentVariable("RENRODOR_BASE_ADRESSE", adresseBase & "/absente")
        Try
            Using client As New EdofCatalogueClient(New EdofAuthContext("Bearer en cours", Siret), api)
                Dim resultat = Await New EdofCatalogueRecoveryService(client, Siret).RecoverAsync(Nothing, Threading.CancellationToken.None)
                ' The failure becomes a warning: the item is kept, and it is counted as not
                ' geocoded rather than aborting recovery.
                Assert.Equal({1, 0, 1}, {resultat.Items.Count, resultat.GeocodedCount, resultat.UngeocodedCount})
                Assert.StartsWith("Adresse non géocodée (12 rue de la Paix 75002 Paris) : ", resultat.Warnings.Single())
            End Using
        Finally
            Environment.SetEnvironmentVariable("RENRODOR_BASE_ADRESSE", adresseBase)
        End Try
    End Function

    <Fact>
    Public Sub CorrespondanceDesChoixDuMappeur()
        Dim avertissements As New List(Of String)
        ' The lower-case 'rncp' still selects code_RNCP_formation. Of the five blocks, B1 to B4
        ' are kept and B5 only produces a warning.
        Dim formation = JObject.Parse("{shortId: 'F1', codeReferentiel: 'rncp', codeReconnaissance: '123', blocsCompetences: [{code: 'B1'}, {code: 'B2'}, {code: 'B3'}, {code: 'B4'}, {code: 'B5'}]}")
        ' Only the 5.5 rate has a non-zero amount, so its rate, HT and TTC amounts are copied. The
        ' blank home number falls back to phoneNumber. Contact id 7 becomes CONTACT-7, and the
        ' information contact has no id.
        Dim action = JObject.Parse("{shortId: 'A1', tvaHT0: '0', tvaHT5_5: '100', tvaTTC5_5: '105.5', " &
            "trainingContact: {id: '7', lastName: 'Martin', homePhoneNumber: ' ', phoneNumber: '0102030405'}, " &
            "informationContact: {homePhoneNumber: '0607080910', phoneNumber: '0102030405', job: 'Conseiller'}}")
        Dim valeurs = EdofCatalogueMapper.Map(New EdofRecoveryItem With {.Formation = formation, .Action = action}, Siret, avertissements)
        ' Référentiel sans égard à la casse ; quatre blocs au plus, le cinquième signalé.
        Assert.Equal("123", valeurs("code_RNCP_formation"))
        Assert.False(valeurs.ContainsKey("code_RS_formation") OrElse valeurs.ContainsKey("code_CPF_formation"))
        Assert.Equal("B4", valeurs("extra-info-code-bloc4_formation"))
        Assert.False(valeurs.ContainsKey("extra-info-code-bloc5_formation"))
        ' Un seul taux actif : le sien.
        Assert.Equal({"5.5", "100", "105.5"}, {valeurs("extra-info-taux-tva_action"), valeurs("extra-info-frais-ht-pedogogie_action"), valeurs("extra-info-frais-ttc-pedogogie_action")})
        ' Contacts : identifiant préfixé ou vide, téléphone fixe à défaut du personnel, fonction
        ' pour le seul contact d'information.
        Assert.Equal({"CONTACT-7", "0102030405", ""}, {valeurs("numero-coordonnees_action_lieu_formation"), valeurs("numtel_action_lieu_formation"), valeurs("numero-contact-information_action")})
        Assert.Equal({"0607080910", "Conseiller"}, {valeurs("numtel_contact-information_action"), valeurs("extra-info-fonction-contact-information_action")})
        Assert.Equal({"Plus de quatre blocs de compétences pour F1."}, avertissements)

        ' Aucun taux actif : taux 0 et montants à 0 ; plusieurs : aucune cellule TVA.
        valeurs = EdofCatalogueMapper.Map(New EdofRecoveryItem With {.Formation = JObject.Parse("{codeReferentiel: 'CPF200', codeReconnaissance: '200'}"), .Action = New JObject()}, Siret, avertissements)
        Assert.Equal({"200", "0.0", "0", "0"}, {valeurs("code_CPF_formation"), valeurs("extra-info-taux-tva_action"), valeurs("extra-info-frais-ht-pedogogie_action"), valeurs("extra-info-frais-ttc-pedogogie_action")})
        ' Two active rates, 0 and 20, leave every TVA cell empty. 'autre' yields no code_ column,
        ' and the warning is appended to the same list, hence Last().
        valeurs = EdofCatalogueMapper.Map(New EdofRecoveryItem With {.Formation = JObject.Parse("{codeReferentiel: 'autre', codeReconnaissance: '9'}"), .Action = JObject.Parse("{tvaHT0: '10', tvaHT20: '100'}")}, Siret, avertissements)
        Assert.False(valeurs.Keys.Any(Function(k) k.StartsWith("code_") OrElse k.Contains("tva") OrElse k.Contains("pedogogie")))
        Assert.Equal("Plusieurs taux de TVA actifs : cellules TVA laissées vides.", avertissements.Last())
    End Sub

    <Fact>
    Public Sub ChargeurWebView2DejaExtraitParUneAutreInstance()
        ' Une première instance a extrait le chargeur et le tient chargé : la seconde le trouve
        ' verrouillé, identique à celui qu'elle embarque.
        Dim architecture = If(IntPtr.Size = 8, "win-x64", "win-x86")
        Dim dossier = Path.Combine(Path.GetTempPath(), "RENRODOR-WebView2Loader", "1.0.4078.44", architecture)
        Directory.CreateDirectory(dossier)
        Using ressource = GetType(WebView2LoaderBootstrap).Assembly.GetManifestResourceStream("WebView2Loader." & architecture & ".dll"), copie As New FileStream(Path.Combine(dossier, "WebView2Loader.dll"), FileMode.Create)
            ressource.CopyTo(copie)
        End Using
        ' The copy is held open for reading, standing for the other instance. EnsureLoaderReady
        ' must accept the identical locked file, and its diagnostic is shown on failure.
        Using charge As New FileStream(Path.Combine(dossier, "WebView2Loader.dll"), FileMode.Open, FileAccess.Read, FileShare.Read)
            Assert.True(WebView2LoaderBootstrap.EnsureLoaderReady(), WebView2LoaderBootstrap.LastDiagnostic)
        End Using
    End Sub

    <Fact>
    Public Sub ExportateurRefuseModeleOuDestinationInvalides()
        Dim dossier = Directory.CreateDirectory(Path.Combine(Path.GetTempPath(), "RENRODOR-export-" & Guid.NewGuid().ToString("N"))).FullName
        Try
            Dim resultat As New EdofRecoveryResult()
            ' Saves an altered copy of the template under a random name in the test folder, so
            ' each case starts from an unmodified template.
            Dim modeleModifie = Function(modification As Action(Of IXLWorksheet))
                                    Dim chemin = Path.Combine(dossier, Guid.NewGuid().ToString("N") & ".xlsx")
                                    Using classeur As New XLWorkbook(Modele)
                                        modification(classeur.Worksheet(EdofWorkbookExporter.SheetName))
                                        classeur.SaveAs(chemin)
                                    End Using
                                    Return chemin
                                End Function
            Dim sortie = Path.Combine(dossier, "sortie.xlsx")
            ' Missing template, renamed sheet, 113 columns after deleting column 114, header 2
            ' duplicating header 1, and a missing destination folder are each rejected with their
            ' own exception or message.
            Assert.Throws(Of FileNotFoundException)(Function() EdofWorkbookExporter.Export(Path.Combine(dossier, "absent.xlsx"), sortie, resultat, Siret))
            Assert.Equal("La feuille Formation_client est absente du modèle.", Assert.Throws(Of InvalidOperationException)(Function() EdofWorkbookExporter.Export(modeleModifie(Sub(f) f.Name = "Autre"), sortie, resultat, Siret)).Message)
            Assert.Equal("Le modèle doit contenir exactement 114 colonnes.", Assert.Throws(Of InvalidOperationException)(Function() EdofWorkbookExporter.Export(modeleModifie(Sub(f) f.Column(114).Delete()), sortie, resultat, Siret)).Message)
            Assert.Equal("Les en-têtes du modèle sont invalides ou dupliqués.", Assert.Throws(Of InvalidOperationException)(Function() EdofWorkbookExporter.Export(modeleModifie(Sub(f) f.Cell(1, 2).Value = f.Cell(1, 1).Value), sortie, resultat, Siret)).Message)
            Assert.Throws(Of DirectoryNotFoundException)(Function() EdofWorkbookExporter.Export(Modele, Path.Combine(dossier, "absent", "sortie.xlsx"), resultat, Siret))
            ' Un fichier existant n'est jamais remplacé, et aucune copie intermédiaire ne reste.
            File.WriteAllText(sortie, "existant")
            ' The output already exists: export throws IOException, the file keeps its content,
            ' and no temporary ".renrodor-edof-*" file is left in the folder.
            Assert.Throws(Of IOException)(Function() EdofWorkbookExporter.Export(Modele, sortie, resultat, Siret))
            Assert.Equal("existant", File.ReadAllText(sortie))
            Assert.Empty(Directory.GetFiles(dossier, ".renrodor-edof-*"))
        Finally
            Directory.Delete(dossier, True)
        End Try
    End Sub
End Class
