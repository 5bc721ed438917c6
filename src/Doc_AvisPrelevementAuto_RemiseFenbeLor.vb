' Builds a Word direct-debit notice for an invoice that carries a discount. The year given to the
' constructor selects one of two layouts: 2013 or earlier uses the national debit layout, and
' later years use the SEPA layout. That year drives three things on the same instance: the
' description, the template file chosen in OnLoadingDocuments, and the writer called from
' OnDocumentBeginWriteData. Each writer cancels the document when there is no discount (SEPA also
' needs a mandate); otherwise it recalculates totals, fills form fields, then resizes and fills
' the article, VAT and total tables. NettoyageTableaux returns the tables to one empty data row
' before every write and on reset, so a template reused for several invoices always starts from
' the same shape.
Imports Lordaren.Core.Editions
Imports Lordaren.Facturation.Objets
Imports GallaTor.Appinfo
Imports GallaTor.Extensions
Imports GallaTor.Objets
Imports GallaTor.Objets.Editions
Imports GallaTor.Objets.References
Imports GallaTor.Office.Interop
Imports Lordaren.Elevage.Objets.Belterex
Imports GallaTor.Domain.Entities

Friend NotInheritable Class Doc_AvisPrelevementAuto_RemiseFenbeLor
    Inherits LordarenWordDocument(Of Facture)

    ''' <summary>
    ''' Fixed at construction. Every branch compares it with 2013, so 2013 itself still takes the
    ''' national layout and 2014 onward takes SEPA.
    ''' </summary>
    Private ReadOnly _Annee As Annee

    ''' <summary>
    ''' The copy count goes to the base unchanged. A null year is rejected before it is stored, so
    ''' later comparisons never see Nothing.
    ''' </summary>
    Public Sub New(services As IServiceProvider, nombreExemplaires As Integer, annee As Annee)
        MyBase.New(services, nombreExemplaires)
        ArgumentNullException.ThrowIfNull(annee, NameOf(annee))
        _Annee = annee
    End Sub

    Public Overrides ReadOnly Property Description As String
        Get
            ' Uses the same threshold as the template and writer choices below; changing it in one
            ' place without the others would pair a label, template and writer that do not match.
            If _Annee <= 2013 Then
                Return "Avis de pr�l�vement Chambre de fenbeLor"
            Else
                Return "Avis de pr�l�vement SEPA Chambre de fenbeLor"
            End If
        End Get
    End Property

    Protected Overrides Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
        ArgumentNullException.ThrowIfNull(e, NameOf(e))
        ' The template path is assigned after the base call, so the value chosen here is the one
        ' left on e when this override returns.
        MyBase.OnLoadingDocuments(e)
        If (_Annee <= 2013) Then
            ' Both templates live in the Facturation subfolder of ModeleDirectory. The SEPA writer
            ' sets fields such as NumRUM, DtTitre and NumOctave, which the national writer does
            ' not, so the template loaded here must match the writer selected by the same year.
            e.ModeleFileName = IO.Path.Combine(ModeleDirectory.FullName, "Facturation", "RALLADOR_Avis de prelevement Remise.doc")
        Else
            e.ModeleFileName = IO.Path.Combine(ModeleDirectory.FullName, "Facturation", "RALLADOR_Avis de prelevement Remise SEPA.doc")
        End If
    End Sub

    Protected Overrides Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        MyBase.OnDocumentBeginWriteData(e)
        If (_Annee <= 2013) Then
            Write_PrelNational(e)
        Else
            Write_Sepa(e)
        End If
        ' Set after either writer returns, including when the writer cancelled the document and
        ' already set Handled itself.
        e.Handled = True
    End Sub

    Private Shared Sub Write_PrelNational(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        ' On r�cup�re les donn�es.
        Dim facture = e.DataEntity
        Dim prestation = facture.Prestation
        ' A zero discount means there is nothing to announce: the document is cancelled before any
        ' field or table is touched. A rate of 0.05 passes and later prints through P2 as five
        ' percent with two decimals.
        If facture.TauxRemiseFacture = 0 Then
            e.Cancel = True
            e.Handled = True
            Exit Sub
        End If
        Dim reference = facture.Tiers.FormattedNumeroTiers
        Dim cheptel As Cheptel = Nothing
        ' The mailing address of a Cheptel is used only when the tiers type says Cheptel and the
        ' object really is one. TryCast yields Nothing otherwise, and the invoice's own address
        ' becomes the recipient.
        If facture.Tiers.NumeroTiers.TypeTiers = Core.Entities.TypeTiersEnum.Cheptel Then
            cheptel = TryCast(facture.Tiers, Cheptel)
        End If
        Dim beneficiaire = If(cheptel Is Nothing, DirectCast(facture, IAdresse), cheptel.AdresseCourrier)

        ' Totals are recomputed before any amount is read, so the article nets, VAT groups and
        ' overall totals printed below all come from the same calculation.
        facture.RecalculTotaux()

        ' A notice already edited keeps the date of its first edition on reprint; a first print
        ' takes the current date and time.
        Dim date_edition = If(facture.EditionAvisPrelevement Is Nothing, Date.Now, facture.EditionAvisPrelevement.SuiviInitial.DateHeureEdition)
        With e.Document
            .FormFieldSetValue("NumAvis", facture.LibelleNumeroOrdreComplet)
            .FormFieldSetValue("NumTitre", facture.LibelleNumeroTitreComplet)
            Dim commande = facture.Commande
            ' An invoice with no order prints a dash instead of leaving the order number field
            ' blank.
            If commande Is Nothing Then
                .FormFieldSetValue("NumCommande", " - ")
            Else
                .FormFieldSetValue("NumCommande", commande.LibelleNumeroCommandeComplet)
            End If
            .FormFieldSetValue("DtSaisie", facture.DateCreation.ToShortDateString)
            .FormFieldSetValue("NomEleveur", beneficiaire.Destinataire1)
            .FormFieldSetValue("Adresse", beneficiaire.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVille", beneficiaire.CodePostalCommune)
            .FormFieldSetValue("DtEdition", date_edition.ToShortDateString)
            .FormFieldSetValue("NumTiers", reference)
            ' The accounting code is shown in parentheses when present; an empty or null code
            ' clears the field.
            If String.IsNullOrEmpty(facture.Tiers.CodeOctagri) Then
                .FormFieldSetValue("NumCompta", "")
            Else
                .FormFieldSetValue("NumCompta", "(" & facture.Tiers.CodeOctagri & ")")
            End If
            .FormFieldSetValue("NomEleveurFact", facture.Destinataire1)
            .FormFieldSetValue("AdresseFact", facture.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVilleFact", facture.CodePostalCommune)
            ' For example, a service label plus a non-empty year-month label prints as "label -
            ' yearmonth"; with no year-month only the service label is printed.
            Dim typeAvis = If(String.IsNullOrEmpty(facture.LibelleAnneeMoisCL), prestation.LibellePrestationForPrint, prestation.LibellePrestationForPrint & " - " & facture.LibelleAnneeMoisCL)
            .FormFieldSetValue("TypeAvis", typeAvis)
            .FormFieldSetValue("Remise", "Remise {0:P2}".ToFormat(facture.TauxRemiseFacture))
            .FormFieldSetValue("MessageRemise", "Une remise de {0:P2} vous a �t� accord�e sur cette prestation car vous avez choisi de payer par pr�l�vement automatique.".ToFormat(facture.TauxRemiseFacture))
            .FormFieldSetValue("DtEcheance", facture.DemandeFacturation.DateReglement.ToShortDateString)
            ' Without a debit adhesion the bank field still gets a lone period, so the template
            ' sentence it completes still ends.
            If facture.AdhesionPrelevement IsNot Nothing Then
                .FormFieldSetValue("InfoBanque", facture.AdhesionPrelevement.NomBanque & " n� " & facture.AdhesionPrelevement.RibComplet & ".")
            Else
                .FormFieldSetValue("InfoBanque", ".")
            End If
            ' Defaults to a single space. The controller line is filled only for the CLAIT
            ' category when the invoice's sector exists; any other case leaves the space.
            Dim nomControleur = " "
            If (Not String.IsNullOrEmpty(facture.SecteurCL)) AndAlso prestation IsNot Nothing AndAlso prestation.CodeCategorie = "CLAIT" Then
                Dim secteurControle As Secteur = Nothing
                If Secteur.SecteurExists(facture.SecteurCL) Then secteurControle = Secteur.GetSecteur(facture.SecteurCL)
                If secteurControle IsNot Nothing Then
                    nomControleur = $"Votre contr�leur laitier : {secteurControle.NumeroSecteur} - {secteurControle.NomControleur}"
                End If
            End If
            .FormFieldSetValue("ControleurLaitier", nomControleur)

            ' Gestion des tableaux 

            NettoyageTableaux(e.Document)
            ' After cleanup each table has one empty data row at row 2, and Count-1 rows are added
            ' below it. For example, three articles add two rows, giving data rows 2 to 4; one
            ' article adds none.
            If facture.Articles.Count > 1 Then
                .TableauAjouterLignesDessous("Tableau_Articles", 2, facture.Articles.Count - 1)
            End If
            If facture.GroupesTva.Count > 1 Then
                .TableauAjouterLignesDessous("Tableau_TVA", 2, facture.GroupesTva.Count - 1)
            End If

            ' R�misage tableau articles
            Dim i = 0
            ' One number format is chosen for the whole quantity column: two decimals for every
            ' article if the collection reports decimal quantities, otherwise none, so the column
            ' stays aligned.
            Dim format = If(facture.Articles.NombreElementsContainsDecimales, "N2", "N0")
            For Each article As Article In facture.Articles
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 1, article.NombreElement.ToCustomString(format))
                ' Observations go on a second line in parentheses, except when they are empty or
                ' the invoice category is CLAIT, in which case only the tariff label is shown.
                If String.IsNullOrEmpty(article.Observations) Or facture.CodeCategoriePrestation = "CLAIT" Then
                    .TableauSetValeurCellule("Tableau_Articles", 2 + i, 2, article.TarifArticleLibelle)
                Else
                    .TableauSetValeurCellule("Tableau_Articles", 2 + i, 2, ("{0}" & vbLf & "({1})").ToFormatInvariant(article.TarifArticleLibelle, article.Observations))
                End If
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 3, article.MontantUnitBrutHT.ToCurrencyString(2))
                ' The total unit amount is printed with three decimals, while the gross unit price
                ' and net amount use two.
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 4, article.MontantUnitTotalHT.ToCurrencyString(3))
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 5, article.Net.HT.ToCurrencyString(2))
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 6, article.TarifArticleCodeTva)
                i += 1
            Next

            ' R�misage tableau TVA.
            Dim coll_tva As Generic.List(Of GroupeTva) = New Generic.List(Of GroupeTva)
            ' The VAT group values are copied into a list and sorted with GroupeTva's own
            ' ordering, so the VAT rows come out in that order rather than in the collection's
            ' enumeration order.
            For Each kvp In facture.GroupesTva
                coll_tva.Add(kvp.Value)
            Next
            coll_tva.Sort()

            i = 0
            For Each tva In coll_tva
                .TableauSetValeurCellule("Tableau_TVA", 2 + i, 1, tva.CodeTva)
                .TableauSetValeurCellule("Tableau_TVA", 2 + i, 2, tva.TotalHT.ToCurrencyString(2))
                .TableauSetValeurCellule("Tableau_TVA", 2 + i, 3, tva.TauxTva.ToPourcentString(2))
                .TableauSetValeurCellule("Tableau_TVA", 2 + i, 4, tva.TotalTva.ToCurrencyString(2))
                i += 1
            Next

            'R�misage tableau total.
            .TableauSetValeurCellule("Tableau_Total", 1, 2, facture.Net.HT.ToCurrencyString(2))
            ' Only column 2 of the total table holds amounts, in rows 1 to 3 for HT, VAT and TTC;
            ' NettoyageTableaux clears just that column, so the labels in column 1 survive.
            .TableauSetValeurCellule("Tableau_Total", 2, 2, facture.Net.Tva.ToCurrencyString(2))
            .TableauSetValeurCellule("Tableau_Total", 3, 2, facture.Net.Ttc.ToCurrencyString(2))

            'On traite ensuite la mention de l'ATM.
            Dim is_cvo As Boolean = False
            ' A single article with CVO is enough to switch on all four mention fields. Otherwise
            ' they are explicitly emptied so text from an earlier invoice written into the same
            ' document does not remain.
            For Each l In facture.Articles
                If l.HasCvo Then
                    is_cvo = True
                    Exit For
                End If
            Next
            If is_cvo Then
                .FormFieldSetValue("MentionATM_Titre", "CVO EQUARISSAGE ATM {0} :".ToFormatInvariant(facture.Annee.Notation4Chiffres))
                .FormFieldSetValue("MentionATM_1", "Factur� au nom et pour le compte de l�ATM Ruminants, sise Tour Mattei � 207 Rue de Bercy � 75012 PARIS.")
                .FormFieldSetValue("MentionATM_2", "N� TVA ATM Ruminants : FR41798936274.")
                .FormFieldSetValue("MentionATM_3", "Option pour les d�bits autorisant les �leveurs � d�duire la TVA.")
            Else
                .FormFieldSetValue("MentionATM_Titre", String.Empty)
                .FormFieldSetValue("MentionATM_1", String.Empty)
                .FormFieldSetValue("MentionATM_2", String.Empty)
                .FormFieldSetValue("MentionATM_3", String.Empty)
            End If

        End With
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Follows the same steps as Write_PrelNational, with these differences: it also requires a
    ''' mandate, prints the title number and its date separately, adds the mandate reference, writes
    ''' the accounting code into NumOctave, and builds the bank line from the mandate.
    ''' </summary>
    Private Shared Sub Write_Sepa(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        ' On r�cup�re les donn�es.
        Dim facture = e.DataEntity
        Dim prestation = facture.Prestation
        Dim mandat = facture.Sepa
        If facture.TauxRemiseFacture = 0 Then
            e.Cancel = True
            e.Handled = True
            Exit Sub
        End If
        ' The mandate is checked before any field is written, because the reference and bank line
        ' below read it without further checks.
        If mandat Is Nothing Then
            e.Cancel = True
            e.Handled = True
            Exit Sub
        End If

        Dim reference = facture.Tiers.FormattedNumeroTiers
        Dim cheptel As Cheptel = Nothing
        If facture.Tiers.NumeroTiers.TypeTiers = Core.Entities.TypeTiersEnum.Cheptel Then
            cheptel = TryCast(facture.Tiers, Cheptel)
        End If
        Dim beneficiaire = If(cheptel Is Nothing, DirectCast(facture, IAdresse), cheptel.AdresseCourrier)

        facture.RecalculTotaux()

        Dim date_edition = If(facture.EditionAvisPrelevement Is Nothing, Date.Now, facture.EditionAvisPrelevement.SuiviInitial.DateHeureEdition)
        With e.Document
            .FormFieldSetValue("NumAvis", facture.LibelleNumeroOrdreComplet)
            ' Unlike the national layout, this uses the short title label and puts the title date
            ' in its own field.
            .FormFieldSetValue("NumTitre", facture.LibelleNumeroTitre)
            .FormFieldSetValue("DtTitre", facture.LibelleDateTitre)
            Dim commande = facture.Commande
            If commande Is Nothing Then
                .FormFieldSetValue("NumCommande", " - ")
            Else
                .FormFieldSetValue("NumCommande", commande.LibelleNumeroCommandeComplet)
            End If
            .FormFieldSetValue("DtSaisie", facture.DateCreation.ToShortDateString)
            .FormFieldSetValue("NumRUM", mandat.ReferenceUniqueMandat)
            .FormFieldSetValue("NomEleveur", beneficiaire.Destinataire1)
            .FormFieldSetValue("Adresse", beneficiaire.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVille", beneficiaire.CodePostalCommune)
            .FormFieldSetValue("DtEdition", date_edition.ToShortDateString)
            .FormFieldSetValue("NumTiers", reference)
            If String.IsNullOrEmpty(facture.Tiers.CodeOctagri) Then
                .FormFieldSetValue("NumOctave", "")
            Else
                .FormFieldSetValue("NumOctave", "(" & facture.Tiers.CodeOctagri & ")")
            End If
            .FormFieldSetValue("NomEleveurFact", facture.Destinataire1)
            .FormFieldSetValue("AdresseFact", facture.AdresseSeuleFormatted.ToPrintString)
            .FormFieldSetValue("CPVilleFact", facture.CodePostalCommune)
            Dim typeAvis = If(String.IsNullOrEmpty(facture.LibelleAnneeMoisCL), prestation.LibellePrestationForPrint, prestation.LibellePrestationForPrint & " - " & facture.LibelleAnneeMoisCL)
            .FormFieldSetValue("TypeAvis", typeAvis)
            .FormFieldSetValue("Remise", "Remise {0:P2}".ToFormat(facture.TauxRemiseFacture))
            .FormFieldSetValue("MessageRemise", "Une remise de {0:P2} vous a �t� accord�e sur cette prestation car vous avez choisi de payer par pr�l�vement automatique.".ToFormat(facture.TauxRemiseFacture))
            .FormFieldSetValue("DtEcheance", facture.DemandeFacturation.DateReglement.ToShortDateString)
            ' Bank name, IBAN and BIC all come from the mandate, not from the debit adhesion used
            ' by the national layout.
            .FormFieldSetValue("InfoBanque", $"{mandat.NomBanque} IBAN : {mandat.Iban} - BIC : {mandat.Bic}.")
            Dim nomControleur = " "
            If (Not String.IsNullOrEmpty(facture.SecteurCL)) AndAlso prestation IsNot Nothing AndAlso prestation.CodeCategorie = "CLAIT" Then
                Dim secteurControle As Secteur = Nothing
                If Secteur.SecteurExists(facture.SecteurCL) Then secteurControle = Secteur.GetSecteur(facture.SecteurCL)
                If secteurControle IsNot Nothing Then
                    nomControleur = $"Votre contr�leur laitier : {secteurControle.NumeroSecteur} - {secteurControle.NomControleur}"
                End If
            End If
            .FormFieldSetValue("ControleurLaitier", nomControleur)

            ' Gestion des tableaux 

            NettoyageTableaux(e.Document)
            ' Same resizing rule as the national writer: one data row per article and per VAT
            ' group, starting from row 2.
            If facture.Articles.Count > 1 Then
                .TableauAjouterLignesDessous("Tableau_Articles", 2, facture.Articles.Count - 1)
            End If
            If facture.GroupesTva.Count > 1 Then
                .TableauAjouterLignesDessous("Tableau_TVA", 2, facture.GroupesTva.Count - 1)
            End If

            ' R�misage tableau articles
            Dim i = 0
            Dim format = If(facture.Articles.NombreElementsContainsDecimales, "N2", "N0")
            For Each article As Article In facture.Articles
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 1, article.NombreElement.ToCustomString(format))
                If String.IsNullOrEmpty(article.Observations) Or facture.CodeCategoriePrestation = "CLAIT" Then
                    .TableauSetValeurCellule("Tableau_Articles", 2 + i, 2, article.TarifArticleLibelle)
                Else
                    .TableauSetValeurCellule("Tableau_Articles", 2 + i, 2, ("{0}" & vbLf & "({1})").ToFormatInvariant(article.TarifArticleLibelle, article.Observations))
                End If
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 3, article.MontantUnitBrutHT.ToCurrencyString(2))
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 4, article.MontantUnitTotalHT.ToCurrencyString(3))
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 5, article.Net.HT.ToCurrencyString(2))
                .TableauSetValeurCellule("Tableau_Articles", 2 + i, 6, article.TarifArticleCodeTva)
                i += 1
            Next

            ' R�misage tableau TVA.
            Dim coll_tva As Generic.List(Of GroupeTva) = New Generic.List(Of GroupeTva)
            For Each kvp In facture.GroupesTva
                coll_tva.Add(kvp.Value)
            Next
            ' Sorted for the same reason as in the national writer, so VAT rows keep GroupeTva's
            ' ordering.
            coll_tva.Sort()

            i = 0
            For Each tva In coll_tva
                .TableauSetValeurCellule("Tableau_TVA", 2 + i, 1, tva.CodeTva)
                .TableauSetValeurCellule("Tableau_TVA", 2 + i, 2, tva.TotalHT.ToCurrencyString(2))
                .TableauSetValeurCellule("Tableau_TVA", 2 + i, 3, tva.TauxTva.ToPourcentString(2))
                .TableauSetValeurCellule("Tableau_TVA", 2 + i, 4, tva.TotalTva.ToCurrencyString(2))
                i += 1
            Next

            'R�misage tableau total.
            .TableauSetValeurCellule("Tableau_Total", 1, 2, facture.Net.HT.ToCurrencyString(2))
            .TableauSetValeurCellule("Tableau_Total", 2, 2, facture.Net.Tva.ToCurrencyString(2))
            .TableauSetValeurCellule("Tableau_Total", 3, 2, facture.Net.Ttc.ToCurrencyString(2))

            'On traite ensuite la mention de l'ATM.
            Dim is_cvo As Boolean = False
            For Each l In facture.Articles
                If l.HasCvo Then
                    is_cvo = True
                    Exit For
                End If
            Next
            ' Clearing the ATM fields in the else branch matters here too, because a reused
            ' document may still hold the mentions of a previous invoice.
            If is_cvo Then
                .FormFieldSetValue("MentionATM_Titre", "CVO EQUARISSAGE ATM {0} :".ToFormatInvariant(facture.Annee.Notation4Chiffres))
                .FormFieldSetValue("MentionATM_1", "Factur� au nom et pour le compte de l�ATM Ruminants, sise Tour Mattei � 207 Rue de Bercy � 75012 PARIS.")
                .FormFieldSetValue("MentionATM_2", "N� TVA ATM Ruminants : FR41798936274.")
                .FormFieldSetValue("MentionATM_3", "Option pour les d�bits autorisant les �leveurs � d�duire la TVA.")
            Else
                .FormFieldSetValue("MentionATM_Titre", String.Empty)
                .FormFieldSetValue("MentionATM_1", String.Empty)
                .FormFieldSetValue("MentionATM_2", String.Empty)
                .FormFieldSetValue("MentionATM_3", String.Empty)
            End If
        End With
        ' Reached only when the document was filled; both cancel paths have already returned with
        ' Handled set.
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A reset only reshapes the tables after the base reset; form fields are left as they are and
    ''' are overwritten by the next write.
    ''' </summary>
    Protected Overrides Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of Facture, WordDocument))
        ArgumentNullException.ThrowIfNull(e, NameOf(e))
        MyBase.OnDocumentResetWrittenData(e)
        NettoyageTableaux(e.Document)
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Shared by both writers and the reset, so every table write starts from row 1 as header and
    ''' row 2 as the only, empty, data row.
    ''' </summary>
    Private Shared Sub NettoyageTableaux(doc As WordDocument)
        With doc
            ' Rows are deleted from the last one down to row 3, so each deletion leaves the
            ' remaining indexes valid. For example, five rows delete 5, 4, then 3; a table with
            ' two rows or fewer skips the loop.
            For i = .TableauNombreLignes("Tableau_Articles") To 3 Step -1 ' G�re les lignes en trop.
                .TableauSupprimeLigne("Tableau_Articles", i)
            Next
            ' Row 2 is kept as the model for the rows inserted below it and is only emptied.
            .TableauEffaceContenuLigne("Tableau_Articles", 2) ' Nettoyage premi�re ligne tableau.

            For i = .TableauNombreLignes("Tableau_TVA") To 3 Step -1
                .TableauSupprimeLigne("Tableau_TVA", i)
            Next
            .TableauEffaceContenuLigne("Tableau_TVA", 2)

            .TableauEffaceContenuColonne("Tableau_Total", 2)
        End With
    End Sub

End Class
