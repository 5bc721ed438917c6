' Fills a Word template with a direct-debit notice for the discounted invoice attached to a
' Cotisation. The year passed to the constructor picks both the template file and the writing
' routine: years up to 2013 use the national debit layout, later years use the SEPA layout.
' OnLoadingDocuments supplies the template path, OnDocumentBeginWriteData fills the form fields
' and the three named tables, and OnDocumentResetWrittenData shrinks those tables back to their
' starting shape. Both writing routines call NettoyageTableaux before adding rows, so filling the
' same document again gives the same row counts. An invoice with a zero discount rate is cancelled
' instead of written, and so is a SEPA-year invoice with no SEPA data.
Imports GallaTor.Extensions
Imports Lordaren.Facturation.Objets
Imports GallaTor.Objets.Core
Imports GallaTor.Office.Interop
Imports Lordaren.Elevage.Objets.Belterex
Imports GallaTor.Domain.Entities
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports Lordaren.Core.Editions

''' <summary>
''' Sealed document bound to Cotisation entities. The year is its only state and is read-only, so
''' one instance keeps one layout: the description, the template and the writer all branch on the
''' same comparison.
''' </summary>
Friend NotInheritable Class Doc_Cotis_AvisPrelevementAuto_RemiseFenbeLor
    Inherits LordarenWordDocument(Of Cotisation)
    ''' <summary>
    ''' Set once in the constructor and never Nothing afterwards; every layout choice below compares
    ''' it with 2013.
    ''' </summary>
    Private ReadOnly _Annee As Annee
    ''' <summary>
    ''' The number of copies goes straight to the base class; only the year is checked here, and a
    ''' missing year throws before the field is set.
    ''' </summary>
    Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee)
        MyBase.New(services, nombreExemplaires)
        ArgumentNullException.ThrowIfNull(annee, NameOf(annee))
        _Annee = annee
    End Sub

    ''' <summary>
    ''' The label follows the same threshold as the template choice, so a year of 2013 or earlier
    ''' gets the plain label and 2014 onwards gets the SEPA label.
    ''' </summary>
    Public Overrides ReadOnly Property Description As String
        Get
            If _Annee <= 2013 Then
                Return "Avis de prélèvement Chambre de région Quarelia (avec remise)"
            Else
                Return "Avis de prélèvement SEPA Chambre de région Quarelia (avec remise)"
            End If
        End Get
    End Property

    ''' <summary>
    ''' The base handler runs first, and the template name is set after it, so this choice wins over
    ''' anything the base set.
    ''' </summary>
    Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        ArgumentNullException.ThrowIfNull(e, NameOf(e))
        MyBase.OnLoadingDocuments(e)

        If _Annee <= 2013 Then
            ' The path is built under the model directory's Facturation subfolder; the two file
            ' names differ only by the SEPA suffix.
            e.ModeleFileName = System.IO.Path.Combine(Me.ModeleDirectory.FullName, "Facturation", "RALLADOR_Avis de prelevement Remise.doc")
        Else
            e.ModeleFileName = System.IO.Path.Combine(Me.ModeleDirectory.FullName, "Facturation", "RALLADOR_Avis de prelevement Remise SEPA.doc")
        End If
    End Sub

    ''' <summary>
    ''' Dispatches to one of the two writers by year, then marks the event handled. A cancelled
    ''' invoice is still marked handled, so Cancel and Handled are both set in that case.
    ''' </summary>
    Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        MyBase.OnDocumentBeginWriteData(e)
        If _Annee <= 2013 Then
            Write_PrelNational(e)
        Else
            Write_Sepa(e)
        End If
        e.Handled = True
    End Sub


    ''' <summary>
    ''' Writes the national (pre-SEPA) notice. It reads the invoice and service from the Cotisation,
    ''' picks the mailing address, fills the header fields, rebuilds the article and VAT tables row
    ''' by row, writes the totals, then sets or clears the CVO mention fields.
    ''' </summary>
    Private Shared Sub Write_PrelNational(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        Dim chep As Cheptel = Nothing

        Dim fact As Facture = e.DataEntity.Facture
        Dim prest As Prestation = fact.Prestation

        ' The rate is compared exactly with zero, so any non-zero rate, however small, produces a
        ' notice.
        If fact.TauxRemiseFacture = 0D Then
            ' pas de remise, même pas deux goûte d'alcool, pas de gnôle, sinon y a pas de remise...
            e.Cancel = True
        Else

            Dim strFormattedTiers As String = fact.Tiers.FormattedNumeroTiers


            ' A herd (Cheptel) is used only for dairy-cattle tiers, and TryCast leaves chep
            ' Nothing if the tiers is not a Cheptel, so the invoice's own address is the fallback
            ' in both cases.
            If fact.Tiers.NumeroTiers.TypeTiers = Lordaren.Core.Entities.TypeTiersEnum.BovinLait Then
                chep = TryCast(fact.Tiers, Cheptel)
            End If

            ' The first address block can therefore differ from the "Fact" block below, which
            ' always comes from the invoice itself.
            Dim adresse As IAdresse = If(chep Is Nothing, DirectCast(fact, IAdresse), chep.AdresseCourrier)
            ' Called before any amount, VAT group or net value is read, so whatever it updates is
            ' in place before the tables and totals are filled.
            fact.RecalculTotaux()
            ' Once the notice has been edited, reprints keep the date of the first edition; a
            ' notice never edited shows the current date.
            Dim dateEdition As Date = If(fact.EditionAvisPrelevement Is Nothing, Date.Now, fact.EditionAvisPrelevement.SuiviInitial.DateHeureEdition)
            With e.Document

                .FormFieldSetValue("NumAvis", fact.LibelleNumeroOrdreComplet)
                .FormFieldSetValue("NumTitre", fact.LibelleNumeroTitreComplet)
                Dim cmd As Commande = fact.Commande
                ' An invoice with no order shows " - " rather than an empty field.
                If cmd Is Nothing Then
                    .FormFieldSetValue("NumCommande", " - ")
                Else
                    .FormFieldSetValue("NumCommande", cmd.LibelleNumeroCommandeComplet)
                End If
                .FormFieldSetValue("DtSaisie", fact.DateCreation.ToShortDateString)
                .FormFieldSetValue("NomEleveur", adresse.Destinataire1)
                .FormFieldSetValue("Adresse", adresse.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", adresse.CodePostalCommune)
                .FormFieldSetValue("DtEdition", dateEdition.ToShortDateString)
                .FormFieldSetValue("NumTiers", strFormattedTiers)
                ' An empty or missing code clears the field; otherwise the code is wrapped in
                ' parentheses, e.g. a code 1234 prints as "(1234)".
                If String.IsNullOrEmpty(fact.Tiers.CodeOctagri) Then
                    .FormFieldSetValue("NumCompta", "")
                Else
                    .FormFieldSetValue("NumCompta", "(" & fact.Tiers.CodeOctagri & ")")
                End If

                .FormFieldSetValue("NomEleveurFact", fact.Destinataire1)
                .FormFieldSetValue("AdresseFact", fact.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVilleFact", fact.CodePostalCommune)

                ' The year/month label is appended only when present, giving "Service - label" or
                ' just the service label.
                Dim typeAvis As String = If(String.IsNullOrEmpty(fact.LibelleAnneeMoisCL), prest.LibellePrestationForPrint, prest.LibellePrestationForPrint & " - " & fact.LibelleAnneeMoisCL)
                .FormFieldSetValue("TypeAvis", typeAvis)
                ' The P2 specifier multiplies by 100 with two decimals, so a stored rate of 0.05
                ' prints as 5.00 % (separator and symbol placement follow the current culture).
                .FormFieldSetValue("Remise", "Remise {0:P2}".ToFormat(fact.TauxRemiseFacture))
                .FormFieldSetValue("MessageRemise", "Une remise de {0:P2} vous a été accordée sur cette prestation car vous avez choisi de payer par prélèvement automatique.".ToFormat(fact.TauxRemiseFacture))
                .FormFieldSetValue("DtEcheance", fact.DemandeFacturation.DateReglement.ToShortDateString())


                ' Without a debit membership the field still gets "." so the sentence in the
                ' template ends cleanly.
                If fact.AdhesionPrelevement IsNot Nothing Then
                    .FormFieldSetValue("InfoBanque", fact.AdhesionPrelevement.NomBanque & " n° " & fact.AdhesionPrelevement.RibComplet & ".")
                Else
                    .FormFieldSetValue("InfoBanque", ".")
                End If

                ' Recherche du secteur (contrôle laitier) d'après l'année et le groupe indiqué dans la facture.
                Dim nomControleur As String = " "
                ' The controller line is written only for a non-empty sector on a service of
                ' category "CLAIT"; in every other case the field gets a single space.
                If Not String.IsNullOrEmpty(fact.SecteurCL) AndAlso prest IsNot Nothing AndAlso prest.CodeCategorie = "CLAIT" Then
                    Dim sect As Secteur = Nothing
                    ' Existence is checked first so that GetSecteur is called only for a known
                    ' sector.
                    If Secteur.SecteurExists(fact.SecteurCL) Then
                        sect = Secteur.GetSecteur(fact.SecteurCL)
                    End If
                    If sect IsNot Nothing Then
                        nomControleur = "Votre contrôleur laitier : " & sect.NumeroSecteur & " - " & sect.NomControleur
                    End If
                End If
                .FormFieldSetValue("ControleurLaitier", nomControleur)

                ' Resets both tables to a header plus one blank row before rows are added; without
                ' this a reused document would keep earlier rows and the row count below would be
                ' off.
                NettoyageTableaux(e.Document)

                ' Ajoute les lignes manquantes dans les tableaux si nécessaire
                If fact.Articles.Count > 1 Then .TableauAjouterLignesDessous("Tableau_Articles", 2, fact.Articles.Count - 1)
                If fact.GroupesTva.Count > 1 Then .TableauAjouterLignesDessous("Tableau_TVA", 2, fact.GroupesTva.Count - 1)

                ' Tableau des articles
                Dim index As Integer = 0
                ' One format for the whole column: if any count has decimals every count shows
                ' two, so 3 and 2.5 print as 3.00 and 2.50; otherwise 3 prints as 3.
                Dim fmt As String = If(fact.Articles.NombreElementsContainsDecimales, "N2", "N0")
                For Each art As Article In fact.Articles
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 1, art.NombreElement.ToCustomString(fmt))
                    ' Observations are shown under the label on a second line, but never for
                    ' "CLAIT" invoices, which always get the bare label.
                    If String.IsNullOrEmpty(art.Observations) Or fact.CodeCategoriePrestation = "CLAIT" Then
                        .TableauSetValeurCellule("Tableau_Articles", 2 + index, 2, art.TarifArticleLibelle)
                    Else
                        .TableauSetValeurCellule("Tableau_Articles", 2 + index, 2, ("{0}" & vbLf & "({1})").ToFormatInvariant(art.TarifArticleLibelle, art.Observations))
                    End If
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 3, art.MontantUnitBrutHT.ToCurrencyString(2))
                    ' The total unit price keeps three decimals, while the gross unit price and
                    ' the net line amount use two.
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 4, art.MontantUnitTotalHT.ToCurrencyString(3))
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 5, art.Net.HT.ToCurrencyString(2))
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 6, art.TarifArticleCodeTva)
                    index += 1
                Next

                ' Tableau des TVA
                Dim lstGroupesTva As New List(Of GroupeTva)
                ' The dictionary's keys are dropped and only the groups are kept, so the printed
                ' order comes from the sort below, not from the keys.
                For Each kvp As KeyValuePair(Of Integer, GroupeTva) In fact.GroupesTva
                    lstGroupesTva.Add(kvp.Value)
                Next
                ' Sort without a comparer uses GroupeTva's default comparison, which sets the row
                ' order of the VAT table.
                lstGroupesTva.Sort()
                index = 0
                For Each grp As GroupeTva In lstGroupesTva
                    .TableauSetValeurCellule("Tableau_TVA", 2 + index, 1, grp.CodeTva)
                    .TableauSetValeurCellule("Tableau_TVA", 2 + index, 2, grp.TotalHT.ToCurrencyString(2))
                    .TableauSetValeurCellule("Tableau_TVA", 2 + index, 3, grp.TauxTva.ToPourcentString(2))
                    .TableauSetValeurCellule("Tableau_TVA", 2 + index, 4, grp.TotalTva.ToCurrencyString(2))
                    index += 1
                Next

                ' Total net
                .TableauSetValeurCellule("Tableau_Total", 1, 2, fact.Net.HT.ToCurrencyString(2))
                .TableauSetValeurCellule("Tableau_Total", 2, 2, fact.Net.Tva.ToCurrencyString(2))
                .TableauSetValeurCellule("Tableau_Total", 3, 2, fact.Net.Ttc.ToCurrencyString(2))

                ' Cas particulier de l'ATM : Y a t-il de la CVO dans la facture ?
                Dim bHasCvo As Boolean = False
                ' Stops at the first article with CVO; one such article is enough to print the
                ' whole mention.
                For Each art As Article In fact.Articles
                    If art.HasCvo Then
                        bHasCvo = True
                        Exit For
                    End If
                Next
                If bHasCvo Then
                    ' The title carries the invoice's four-digit year.
                    .FormFieldSetValue("MentionATM_Titre", "CVO EQUARISSAGE ATM {0} :".ToFormatInvariant(fact.Annee.Notation4Chiffres))
                    .FormFieldSetValue("MentionATM_1", "Facturé au nom et pour le compte de l’ATM Ruminants, sise Tour Mattei – 207 Rue de Bercy – 75012 PARIS.")
                    .FormFieldSetValue("MentionATM_2", "N° TVA ATM Ruminants : FR41798936274.")
                    .FormFieldSetValue("MentionATM_3", "Option pour les débits autorisant les éleveurs à déduire la TVA.")
                Else
                    ' The fields are emptied rather than left alone so that template placeholder
                    ' text does not remain in invoices without CVO.
                    .FormFieldSetValue("MentionATM_Titre", String.Empty)
                    .FormFieldSetValue("MentionATM_1", String.Empty)
                    .FormFieldSetValue("MentionATM_2", String.Empty)
                    .FormFieldSetValue("MentionATM_3", String.Empty)
                End If

            End With
        End If
        ' Marked handled on both branches, including the cancelled one.
        e.Handled = True

    End Sub


    ''' <summary>
    ''' Writes the SEPA notice. It follows the same steps as Write_PrelNational, but also needs the
    ''' invoice's SEPA data: it adds the mandate reference and title date, writes the tiers code to
    ''' "NumOctave", and builds the bank line from IBAN and BIC.
    ''' </summary>
    Private Shared Sub Write_Sepa(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        Dim chep As Cheptel = Nothing

        Dim fact As Facture = e.DataEntity.Facture
        Dim prest As Prestation = fact.Prestation
        ' Read once here; a missing SEPA record cancels the notice below, so the later uses of
        ' sepa only run when it is set.
        Dim sepa As SepaMuse = fact.Sepa

        ' The discount test comes first, so an invoice with no discount is cancelled whether or
        ' not it has SEPA data.
        If fact.TauxRemiseFacture = 0D Then
            ' pas de remise, même pas deux goûte d'alcool, pas de gnôle, sinon y a pas de remise...
            e.Cancel = True
        ElseIf sepa Is Nothing Then
            ' pas de SEPA... la totale, même!
            e.Cancel = True
        Else

            Dim strFormattedTiers As String
            strFormattedTiers = fact.Tiers.FormattedNumeroTiers

            If fact.Tiers.NumeroTiers.TypeTiers = Lordaren.Core.Entities.TypeTiersEnum.BovinLait Then
                chep = TryCast(fact.Tiers, Cheptel)
            End If

            ' Same address rule as the national notice: the herd's mailing address for
            ' dairy-cattle tiers that are a Cheptel, otherwise the invoice.
            Dim destinataire As IAdresse = If(chep Is Nothing, DirectCast(fact, IAdresse), chep.AdresseCourrier)
            ' Called before any amount is read so that the tables and totals written below reflect
            ' whatever it updates.
            fact.RecalculTotaux()
            Dim dateEdition As Date = If(fact.EditionAvisPrelevement Is Nothing, Date.Now, fact.EditionAvisPrelevement.SuiviInitial.DateHeureEdition)
            With e.Document
                .FormFieldSetValue("NumAvis", fact.LibelleNumeroOrdreComplet)
                ' Unlike the national layout, the title number and the title date go into two
                ' separate fields.
                .FormFieldSetValue("NumTitre", fact.LibelleNumeroTitre)
                .FormFieldSetValue("DtTitre", fact.LibelleDateTitre)
                Dim cmd As Commande = fact.Commande
                If cmd Is Nothing Then
                    .FormFieldSetValue("NumCommande", " - ")
                Else
                    .FormFieldSetValue("NumCommande", cmd.LibelleNumeroCommandeComplet)
                End If
                .FormFieldSetValue("DtSaisie", fact.DateCreation.ToShortDateString)
                ' The mandate reference comes from the SEPA record, which the cancel test above
                ' has already required.
                .FormFieldSetValue("NumRUM", sepa.ReferenceUniqueMandat)
                .FormFieldSetValue("NomEleveur", destinataire.Destinataire1)
                .FormFieldSetValue("Adresse", destinataire.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVille", destinataire.CodePostalCommune)
                .FormFieldSetValue("DtEdition", dateEdition.ToShortDateString)
                .FormFieldSetValue("NumTiers", strFormattedTiers)
                ' Empty codes clear "NumOctave"; otherwise the code is printed in parentheses.
                If String.IsNullOrEmpty(fact.Tiers.CodeOctagri) Then
                    .FormFieldSetValue("NumOctave", "")
                Else
                    .FormFieldSetValue("NumOctave", "(" & fact.Tiers.CodeOctagri & ")")
                End If

                .FormFieldSetValue("NomEleveurFact", fact.Destinataire1)
                .FormFieldSetValue("AdresseFact", fact.AdresseSeuleFormatted.ToPrintString)
                .FormFieldSetValue("CPVilleFact", fact.CodePostalCommune)

                Dim typeAvis As String = If(String.IsNullOrEmpty(fact.LibelleAnneeMoisCL), prest.LibellePrestationForPrint, prest.LibellePrestationForPrint & " - " & fact.LibelleAnneeMoisCL)
                .FormFieldSetValue("TypeAvis", typeAvis)
                .FormFieldSetValue("Remise", "Remise {0:P2}".ToFormat(fact.TauxRemiseFacture))
                .FormFieldSetValue("MessageRemise", "Une remise de {0:P2} vous a été accordée sur cette prestation car vous avez choisi de payer par prélèvement automatique.".ToFormat(fact.TauxRemiseFacture))
                .FormFieldSetValue("DtEcheance", fact.DemandeFacturation.DateReglement.ToShortDateString())

                ' The bank line is built directly from the SEPA record, e.g. "Bank IBAN : ... -
                ' BIC : ...." with a closing period.
                .FormFieldSetValue("InfoBanque", sepa.NomBanque & " IBAN : " & sepa.Iban & " - BIC : " & sepa.Bic & ".")

                ' Recherche du secteur (contrôle laitier) d'après l'année et le groupe indiqué dans la facture.
                Dim nomControleur As String = " "
                ' Same rule as the national notice: only a non-empty sector on a "CLAIT" service
                ' gives a controller line; otherwise a single space is written.
                If Not String.IsNullOrEmpty(fact.SecteurCL) AndAlso prest IsNot Nothing AndAlso prest.CodeCategorie = "CLAIT" Then
                    Dim sect As Secteur = Nothing
                    If Secteur.SecteurExists(fact.SecteurCL) Then
                        sect = Secteur.GetSecteur(fact.SecteurCL)
                    End If
                    If sect IsNot Nothing Then
                        nomControleur = "Votre contrôleur laitier : " & sect.NumeroSecteur & " - " & sect.NomControleur
                    End If
                End If
                .FormFieldSetValue("ControleurLaitier", nomControleur)

                ' Must run before rows are added, so that Count - 1 added rows give exactly Count
                ' data rows from row 2.
                NettoyageTableaux(e.Document)

                ' Ajoute les lignes manquantes dans les tableaux si nécessaire
                If fact.Articles.Count > 1 Then .TableauAjouterLignesDessous("Tableau_Articles", 2, fact.Articles.Count - 1)
                ' For 3 VAT groups, 2 rows are added under row 2, filling rows 2 to 4.
                If fact.GroupesTva.Count > 1 Then .TableauAjouterLignesDessous("Tableau_TVA", 2, fact.GroupesTva.Count - 1)

                ' Tableau des articles
                Dim index As Integer = 0
                ' If any count has decimals, all counts show two decimals; otherwise none do.
                Dim fmt As String = If(fact.Articles.NombreElementsContainsDecimales, "N2", "N0")
                For Each art As Article In fact.Articles
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 1, art.NombreElement.ToCustomString(fmt))
                    'Si DescriptionFacture est vide, ArticleFacture est renseigné avec Libellé de l'article
                    If String.IsNullOrEmpty(art.Observations) Or fact.CodeCategoriePrestation = "CLAIT" Then
                        .TableauSetValeurCellule("Tableau_Articles", 2 + index, 2, art.TarifArticleLibelle)
                    Else
                        'Sinon ArticleFacture est renseigné avec Libellé de l'article suivi de la DescriptionFacture entre parenthèses
                        .TableauSetValeurCellule("Tableau_Articles", 2 + index, 2, ("{0}" & vbLf & "({1})").ToFormatInvariant(art.TarifArticleLibelle, art.Observations))
                    End If
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 3, art.MontantUnitBrutHT.ToCurrencyString(2))
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 4, art.MontantUnitTotalHT.ToCurrencyString(3))
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 5, art.Net.HT.ToCurrencyString(2))
                    .TableauSetValeurCellule("Tableau_Articles", 2 + index, 6, art.TarifArticleCodeTva)
                    index += 1
                Next

                ' Tableau des TVA
                Dim lstGroupesTva As New List(Of GroupeTva)
                For Each kvp As KeyValuePair(Of Integer, GroupeTva) In fact.GroupesTva
                    lstGroupesTva.Add(kvp.Value)
                Next
                ' The default comparison of GroupeTva sets the row order; the dictionary keys play
                ' no part.
                lstGroupesTva.Sort()
                index = 0
                For Each grp As GroupeTva In lstGroupesTva
                    .TableauSetValeurCellule("Tableau_TVA", 2 + index, 1, grp.CodeTva)
                    .TableauSetValeurCellule("Tableau_TVA", 2 + index, 2, grp.TotalHT.ToCurrencyString(2))
                    .TableauSetValeurCellule("Tableau_TVA", 2 + index, 3, grp.TauxTva.ToPourcentString(2))
                    .TableauSetValeurCellule("Tableau_TVA", 2 + index, 4, grp.TotalTva.ToCurrencyString(2))
                    index += 1
                Next

                ' Total net
                .TableauSetValeurCellule("Tableau_Total", 1, 2, fact.Net.HT.ToCurrencyString(2))
                .TableauSetValeurCellule("Tableau_Total", 2, 2, fact.Net.Tva.ToCurrencyString(2))
                .TableauSetValeurCellule("Tableau_Total", 3, 2, fact.Net.Ttc.ToCurrencyString(2))

                ' Cas particulier de l'ATM : Y a t-il de la CVO dans la facture ?
                Dim bHasCvo As Boolean = False
                ' One article with CVO is enough to turn on the four mention fields.
                For Each art As Article In fact.Articles
                    If art.HasCvo Then
                        bHasCvo = True
                        Exit For
                    End If
                Next
                If bHasCvo Then
                    .FormFieldSetValue("MentionATM_Titre", "CVO EQUARISSAGE ATM {0} :".ToFormatInvariant(fact.Annee.Notation4Chiffres))
                    .FormFieldSetValue("MentionATM_1", "Facturé au nom et pour le compte de l’ATM Ruminants, sise Tour Mattei – 207 Rue de Bercy – 75012 PARIS.")
                    .FormFieldSetValue("MentionATM_2", "N° TVA ATM Ruminants : FR41798936274.")
                    .FormFieldSetValue("MentionATM_3", "Option pour les débits autorisant les éleveurs à déduire la TVA.")
                Else
                    .FormFieldSetValue("MentionATM_Titre", String.Empty)
                    .FormFieldSetValue("MentionATM_1", String.Empty)
                    .FormFieldSetValue("MentionATM_2", String.Empty)
                    .FormFieldSetValue("MentionATM_3", String.Empty)
                End If

            End With
        End If
        ' Handled is set after both the cancelled branches and the written one.
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Brings the tables back to their starting shape and marks the event handled; the form fields
    ''' are left as they are here.
    ''' </summary>
    Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Cotisation, WordDocument))
        ArgumentNullException.ThrowIfNull(e, NameOf(e))
        MyBase.OnDocumentResetWrittenData(e)
        NettoyageTableaux(e.Document)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Brings the article and VAT tables back to a header plus one empty row and clears the values
    ''' column of the totals table. It relies on each table having at least two rows.
    ''' </summary>
    Private Shared Sub NettoyageTableaux(doc As WordDocument)
        ' On efface toutes les lignes sauf les 2 premières dans le tableau "Tableau_Articles"
        With doc
            ' Deletes from the last row down to row 3, so that each deletion leaves the lower row
            ' numbers unchanged: with 5 rows, rows 5, 4 and 3 go. With 2 rows the loop does not
            ' run.
            For i As Integer = .TableauNombreLignes("Tableau_Articles") To 3 Step -1
                .TableauSupprimeLigne("Tableau_Articles", i)
            Next

            ' Row 2 is kept as the template row and only its content is erased, so the writers can
            ' fill it and copy rows below it.
            .TableauEffaceContenuLigne("Tableau_Articles", 2)

            ' On efface toutes les lignes sauf les 2 premières dans le tableau "Tableau_TVA"
            For i As Integer = .TableauNombreLignes("Tableau_TVA") To 3 Step -1
                .TableauSupprimeLigne("Tableau_TVA", i)
            Next

            .TableauEffaceContenuLigne("Tableau_TVA", 2)

            ' Dans le tableau "Tableau_Total", on efface uniquement la colonne 2
            .TableauEffaceContenuColonne("Tableau_Total", 2)
        End With
    End Sub

End Class
