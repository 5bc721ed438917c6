' Produces the Word document for a cancelled cotisation call from a template, one per Facture. The
' overrides plug into base class hooks. OnLoadingDocuments picks the template file.
' OnDocumentBeginWriteData delegates to Write. OnDocumentResetWrittenData clears the tables
' through NettoyageTableaux. Write gathers the selected articles from the cotisation and from its
' ATM transfer cotisation, and groups them by VAT sector. It then fills the form fields, grows the
' article and VAT tables to fit, and fills the totals table. Write calls NettoyageTableaux first,
' so each write starts from tables cut back to a single data row.
Imports GallaTor.Extensions
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets

Friend NotInheritable Class Doc_AppelCotisationTransfertDetteCvoFenbeLor
    Inherits BaseMultiDepartementWordDocument(Of Facture)

    ''' <summary>
    ''' Year given at construction; in this class it is read only by Description.
    ''' </summary>
    Private ReadOnly _Annee As Annee

#Region " Constructeur "

    ''' <summary>
    ''' The base constructor runs before the null check, so a null annee throws only after the base
    ''' has received services and the copy count.
    ''' </summary>
    Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee)
        MyBase.New(services, nombreExemplaires)
        ArgumentNullException.ThrowIfNull(annee, NameOf(annee))
        _Annee = annee
    End Sub

#End Region

#Region " Description "

    Public Overrides ReadOnly Property Description As String
        Get
            ' The year is formatted with the invariant culture, so the description text does not
            ' vary with the machine's regional settings.
            Return "COPIE ANNULEE : Appel Cotisation Elevage Quarelia - Ann�e {0}".ToFormatInvariant(_Annee)
        End Get
    End Property

#End Region

#Region " Objet Document "

    '-------------------------------------------------------------------------------------------------
    Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        ArgumentNullException.ThrowIfNull(e, NameOf(e))
        ' The base handler runs first and the template path is set after it, so this class's
        ' template replaces whatever the base may have set.
        MyBase.OnLoadingDocuments(e)
        ' The template is resolved under the Cotisation subfolder of ModeleDirectory.
        e.ModeleFileName = IO.Path.Combine(ModeleDirectory.FullName, "Cotisation", "COTIS_CARAE_Facture Cvo Annulee.doc")
    End Sub

    '-------------------------------------------------------------------------------------------------
    Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        ArgumentNullException.ThrowIfNull(e, NameOf(e))
        MyBase.OnDocumentBeginWriteData(e)
        Call Write(e)
        ' Handled is set only after Write returns, so it stays unset if Write throws partway
        ' through filling.
        e.Handled = True
    End Sub

    '-------------------------------------------------------------------------------------------------
    Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        ArgumentNullException.ThrowIfNull(e, NameOf(e))
        MyBase.OnDocumentResetWrittenData(e)
        ' Reset only trims and empties the three tables; the form fields keep their values until
        ' the next Write overwrites them.
        Call NettoyageTableaux(e.Document)
        e.Handled = True
    End Sub

    '-------------------------------------------------------------------------------------------------
    Private Shared Sub Write(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))

        '' Modele factur� : Aucun acc�s edition document disponible.
        ''
        '' @Cheptel1            : N� Tiers.
        '' @NumFact1            : N� Facture compl�te.
        '' @NumFactSeul         : Meme que NumFact1 (ou Avoir/Duplicata).
        '' @MentionATM_Titre    : "CVO EQUARISSAGE ATM {2017} :"
        '' @MentionATM_1        : "Factur� au nom et pour le compte de l�ATM Ruminants, sise Tour Mattei � 207 Rue de Bercy � 75012 PARIS."
        '' @MentionATM_2        : "N� TVA ATM Ruminants : FR41798936274."
        '' @MentionATM_3        : "Option pour les d�bits autorisant les �leveurs � d�duire la TVA."
        '' @NomEleveur1         : Destinataire1 facture.
        '' @Adresse             : Adresse facturation : Ligne Identite + 3 lignes adresse.
        '' @CPVille1            : Code Postal + Commune facturation.
        '' @DtEdition           : Date aujourd'hui.
        '' @Annee1              : Annee Ex: 2018.
        '' @Espece1             : Espece ("Ovins / Caprins" / "Ovine / Caprine").
        '' @Annee2              : Annee Ex: 2018.
        '' @Espece2             : Espece ("Ovine / Caprine").
        '' @Montant1            : Montant Ttc Articles + ATM.
        '' @DtLimite            : Date Limite Paiement.
        '' @Espece3             : Espece ("Ovi./Cap.")
        '' @Annee3              : Annee Ex: 2018.

        Dim doc As WordDocument = e.Document
        ' Cleaning first means rows added by an earlier write do not pile up when the same
        ' document is refilled without a reset.
        Call NettoyageTableaux(doc)

        Dim factureCourante As Facture = e.DataEntity
        With factureCourante
            ' ComplementCotisation and its TypeCotisation are used without a null check, so an
            ' invoice lacking them fails here with a NullReferenceException.
            Dim cotisationCourante As Cotisation = e.DataEntity.ComplementCotisation
            Dim typeCotis As TypeCotisation = cotisationCourante.TypeCotisation

            Dim referenceTiers As String = .Tiers.FormattedNumeroTiers
            ' Totals are recalculated on the invoice, but the amounts printed below come from
            ' montantTotal, which is summed from the selected articles.
            Call .RecalculTotaux()
            Dim dateEdition As Date = .EditionAppelCotisation.SuiviInitial.DateHeureEdition

            '------- Remplacements texte -------
            Dim especeCourte As String
            Dim especeLongue As String
            Dim especeModele As String
            ' The species code selects three labels. For example, "BO" with sub-type "FOIP" gives
            ' "Bovins (Forfait)", "bovine" and "Bovine". An unknown code prints "#ERROR#" in each
            ' field rather than throwing.
            Select Case typeCotis.Espece.ValRef
                Case "BO"
                    especeCourte = "Bovins"
                    especeLongue = "bovine"
                    especeModele = "Bovine"
                    If typeCotis.CodeSousTypeCotisation = "FOIP" Then
                        especeCourte &= " (Forfait)"
                    End If
                Case "OC"
                    especeCourte = "Ovins / Caprins"
                    especeLongue = "ovine / caprine"
                    especeModele = "Ovi./Cap."
                Case Else
                    especeCourte = "#ERROR#"
                    especeLongue = "#ERROR#"
                    especeModele = "#ERROR#"
            End Select

            '------- Calcul montant -------
            Dim groupeTvaDictionary As New GroupeTvaDictionary
            Dim listeArticles As New List(Of CotisationArticle)
            ' Selected articles of the main cotisation are taken before those of
            ' CotisationTransfertAtm, and this order becomes the row order of the article table.
            ' Each one is also added to the VAT grouping, which row 202 later looks up by the
            ' article's VAT sector id.
            For Each article As CotisationArticle In cotisationCourante.ArticlesTous.Values
                If article.Selectionne Then
                    listeArticles.Add(article)
                    Call groupeTvaDictionary.AddArticle(article)
                End If
            Next
            For Each article As CotisationArticle In cotisationCourante.CotisationTransfertAtm.ArticlesTous.Values
                If article.Selectionne Then
                    listeArticles.Add(article)
                    Call groupeTvaDictionary.AddArticle(article)
                End If
            Next
            ' Each article's Net is added in. For example, nets of 10.00 HT and 5.00 HT give 15.00
            ' HT, and the matching Ttc feeds both Montant1 and the totals table.
            Dim montantTotal As New Montant
            For Each article As CotisationArticle In listeArticles
                Call montantTotal.Add(article.Net)
            Next

            '------- Remplissage Document modele Produit -------
            With doc

                '' -- Partie Dynamique --
                Call .FormFieldSetValue("Cheptel1", referenceTiers)
                Call .FormFieldSetValue("NumFact1", factureCourante.LibelleNumeroOrdreComplet)


                ' One selected article with HasCvo is enough to print all four ATM mention fields.
                ' Otherwise all four are set to empty so they print blank.
                Dim hasATM As Boolean = False
                For Each article As CotisationArticle In listeArticles
                    If article.HasCvo Then
                        hasATM = True
                        Exit For
                    End If
                Next
                If hasATM = True Then
                    Call .FormFieldSetValue("MentionATM_Titre", "CVO EQUARISSAGE ATM {0} :".ToFormatInvariant(cotisationCourante.Annee.Notation4Chiffres))
                    Call .FormFieldSetValue("MentionATM_1", "Factur� au nom et pour le compte de l�ATM Ruminants, sise Tour Mattei � 207 Rue de Bercy � 75012 PARIS.")
                    Call .FormFieldSetValue("MentionATM_2", "N� TVA ATM Ruminants : FR41798936274.")
                    Call .FormFieldSetValue("MentionATM_3", "Option pour les d�bits autorisant les �leveurs � d�duire la TVA.")
                Else
                    Call .FormFieldSetValue("MentionATM_Titre", String.Empty)
                    Call .FormFieldSetValue("MentionATM_1", String.Empty)
                    Call .FormFieldSetValue("MentionATM_2", String.Empty)
                    Call .FormFieldSetValue("MentionATM_3", String.Empty)
                End If

                Call .FormFieldSetValue("NomEleveur1", factureCourante.Destinataire1)
                Call .FormFieldSetValue("Adresse", factureCourante.AdresseSeuleFormatted.ToPrintString)
                Call .FormFieldSetValue("CPVille1", factureCourante.CodePostalCommune)
                Call .FormFieldSetValue("DtEdition", dateEdition.ToShortDateString)

                Call .FormFieldSetValue("Annee1", factureCourante.Annee.Notation4Chiffres)
                Call .FormFieldSetValue("Espece1", especeCourte)
                Call .FormFieldSetValue("Annee2", factureCourante.Annee.Notation4Chiffres)
                Call .FormFieldSetValue("Espece2", especeLongue)
                Call .FormFieldSetValue("Montant1", montantTotal.Ttc.ToCurrencyString(2))

                '------- Articles facture -------
                If listeArticles.Count > 1 Then
                    Call .TableauAjouterLignesDessous("Tableau_Articles", 2, listeArticles.Count - 1)
                End If

                If groupeTvaDictionary.Count > 1 Then
                    ' The VAT table grows the same way, one row per distinct VAT group.
                    Call .TableauAjouterLignesDessous("Tableau_TVA", 2, groupeTvaDictionary.Count - 1)
                End If

                Dim i As Integer = 0
                Dim nombreDeciArticle As String
                ' The quantity format is chosen from the invoice's own Articles collection: two
                ' decimals (N2) when NombreElementsContainsDecimales is true, otherwise none (N0).
                If factureCourante.Articles.NombreElementsContainsDecimales Then
                    nombreDeciArticle = "N2"
                Else
                    nombreDeciArticle = "N0"
                End If

                ' Row 2 + i holds article i. The columns are quantity, label, unit price HT, net
                ' HT, and the VAT code of the article's sector group.
                For Each article As CotisationArticle In listeArticles
                    Call .TableauSetValeurCellule("Tableau_Articles", 2 + i, 1, article.NombreElement.ToCustomString(nombreDeciArticle))
                    If String.IsNullOrEmpty(article.Observations) Then
                        Call .TableauSetValeurCellule("Tableau_Articles", 2 + i, 2, article.TarifArticleLibelle)
                    Else
                        ' Observations go on a second line in parentheses. For example, label "X"
                        ' and observations "Y" give "X", a line feed, then "(Y)".
                        Call .TableauSetValeurCellule("Tableau_Articles", 2 + i, 2, ("{0}" & vbLf & "({1})").ToFormatInvariant(article.TarifArticleLibelle, article.Observations))
                    End If
                    Call .TableauSetValeurCellule("Tableau_Articles", 2 + i, 3, article.TarifArticleMontantUnitHT.ToCurrencyString(2))
                    Call .TableauSetValeurCellule("Tableau_Articles", 2 + i, 4, article.Net.HT.ToCurrencyString(2))
                    Call .TableauSetValeurCellule("Tableau_Articles", 2 + i, 5, groupeTvaDictionary.Item(article.TarifArticleCodeIdSecteurTva).CodeTva)

                    i += 1
                Next

                '------- Ventilation TVA -------
                Dim listeGroupeTva As New List(Of GroupeTva)
                ' The groups are copied into a list and sorted with GroupeTva's own ordering, so
                ' the VAT rows do not depend on the dictionary's enumeration order.
                For Each paire As KeyValuePair(Of Integer, GroupeTva) In groupeTvaDictionary
                    listeGroupeTva.Add(paire.Value)
                Next
                listeGroupeTva.Sort()

                i = 0
                For Each groupe As GroupeTva In listeGroupeTva
                    Call .TableauSetValeurCellule("Tableau_TVA", 2 + i, 1, groupe.CodeTva)
                    Call .TableauSetValeurCellule("Tableau_TVA", 2 + i, 2, groupe.TotalHT.ToCurrencyString(2))
                    Call .TableauSetValeurCellule("Tableau_TVA", 2 + i, 3, groupe.TauxTva.ToPourcentString(2))
                    Call .TableauSetValeurCellule("Tableau_TVA", 2 + i, 4, groupe.TotalTva.ToCurrencyString(2))

                    i += 1
                Next

                '------- Ligne Totaux -------
                Call .TableauSetValeurCellule("Tableau_Total", 1, 2, montantTotal.HT.ToCurrencyString(2))
                Call .TableauSetValeurCellule("Tableau_Total", 2, 2, montantTotal.Tva.ToCurrencyString(2))
                Call .TableauSetValeurCellule("Tableau_Total", 3, 2, montantTotal.Ttc.ToCurrencyString(2))

                '------- Mode de Paiement -------
                Call .FormFieldSetValue("DtLimite", factureCourante.DateLimitePaiement.ToShortDateString)
                Call .FormFieldSetValue("Espece3", especeModele)
                Call .FormFieldSetValue("Annee3", factureCourante.Annee.Notation4Chiffres)
                ' NumFactSeul gets the short order label, while NumFact1 earlier got the complete
                ' one.
                Call .FormFieldSetValue("NumFactSeul", factureCourante.LibelleNumeroOrdre)


                '-------- End Remplisssage --------
            End With
        End With

    End Sub

    ''' <summary>
    ''' Rows are deleted from the last row down to row 3, so each deletion leaves the indexes of the
    ''' rows still to delete unchanged. For example, 5 rows deletes rows 5, 4 and 3. A table with 2
    ''' rows or fewer skips the loop. Row 2 is then emptied but kept as the template row that later
    ''' writes copy from.
    ''' </summary>
    Private Shared Sub NettoyageTableaux(doc As WordDocument)
        With doc
            '------- Suppression des lignes articles et Tva existantes -------
            For i As Integer = .TableauNombreLignes("Tableau_Articles") To 3 Step -1
                Call .TableauSupprimeLigne("Tableau_Articles", i)
            Next
            Call .TableauEffaceContenuLigne("Tableau_Articles", 2)

            For i As Integer = .TableauNombreLignes("Tableau_TVA") To 3 Step -1
                Call .TableauSupprimeLigne("Tableau_TVA", i)
            Next
            Call .TableauEffaceContenuLigne("Tableau_TVA", 2)
            Call .TableauEffaceContenuColonne("Tableau_Total", 2)

        End With
    End Sub

#End Region

End Class
