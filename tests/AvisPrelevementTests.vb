Imports System.IO
Imports Lordaren.Core
Imports Lordaren.Facturation.Objets
Imports Xunit

''' <summary>
''' Each test runs the program in-process through Lancement on a data file of tests/Donnees, then
''' reads back the text copies it saved in that run's own temporary folder; runs happen one at a
''' time because the assembly disables test parallelization while Lancement swaps the console
''' streams.
''' </summary>
Public Class AvisPrelevementTests

    ''' <summary>
    ''' The document name is Main's first argument, and it also prefixes every saved copy as
    ''' {document}_NNN_1.txt, where NNN is the entity's rank in the run starting at 001.
    ''' </summary>
    Private Const AvisFacture = "Doc_AvisPrelevementAuto_RemiseFenbeLor"
    Private Const AvisCotisation = "Doc_Cotis_AvisPrelevementAuto_RemiseFenbeLor"

    <Theory>
    <InlineData(2013)>
    <InlineData(2014)>
    Public Sub AvisFactureImprimeLesRemisesEtAnnuleLesAutres(annee As Integer)
        Dim run As New Lancement(AvisFacture, annee, "Editer", "avis.json")

        ' Code 0 is a successful run; the captured standard error becomes the assertion message,
        ' so a failure shows why the program stopped.
        Assert.True(run.Code = 0, run.Erreurs)
        Dim herd = run.Copie(AvisFacture, 1)
        ' A herd's notice goes to the herd's mailing address; the invoice's own address is printed apart.
        Assert.Contains("GAEC DU RIED (cheptel)" & vbLf & "Ferme du Ried" & vbLf & "67601 SELESTAT CEDEX", herd)
        Assert.Contains("Facturé à : GAEC DU RIED" & vbLf & "Service comptable", herd)
        ' A reprint keeps the first edition's date.
        Assert.Contains("Le 12/03/2014", herd)
        ' Each net unit price is the list price less the 3 % discount: 20,00 × 0,97 = 19,400, and
        ' 2,50 × 19,400 = 48,50.
        Assert.Contains("Remise 3,00 %", herd)
        ' Quantities with decimals print every row with two; rows added below row 2; VAT rows sorted by code.
        Assert.Contains("2,50|Frais de tenue" & vbLf & "(semestre)|20,00 €|19,400 €|48,50 €|R" & vbLf &
                        "3,00|Boucles|10,00 €|9,700 €|29,10 €|N" & vbLf & "1,00|CVO équarrissage|5,00 €|4,850 €|4,85 €|N" & vbLf, herd)
        ' The N base is 29,10 + 4,85 = 33,95, and 33,95 × 20 % = 6,79; the R base is 48,50, and
        ' 48,50 × 10 % = 4,85.
        Assert.Contains("Code TVA|Base HT|Taux|Montant TVA" & vbLf & "N|33,95 €|20,00 %|6,79 €" & vbLf & "R|48,50 €|10,00 %|4,85 €" & vbLf & vbLf, herd)
        ' 48,50 + 29,10 + 4,85 = 82,45 HT, 6,79 + 4,85 = 11,64 VAT, and 82,45 + 11,64 = 94,09.
        Assert.Contains("Total HT|82,45 €" & vbLf & "Total TVA|11,64 €" & vbLf & "Total TTC|94,09 €", herd)
        Assert.Contains("CVO EQUARISSAGE ATM 2014 :", herd)

        ' Rank 2 is another invoice in the same run; its single row is 100,00 less 5 %, so 1 ×
        ' 95,000 = 95,00.
        Dim clait = run.Copie(AvisFacture, 2)
        Assert.Contains("Contrôle laitier - mars 2014", clait)
        ' The copy holds U+FFFD, the Unicode replacement character, in place of the ô in this
        ' line, so the expected text is built with it.
        Assert.Contains("Votre contr" & ChrW(&HFFFD) & "leur laitier : 12 - Jean Martin", clait)
        ' The earlier invoice's rows are gone, the CLAIT observation is not shown, the ATM mention is blanked.
        Assert.Contains("Montant HT|TVA" & vbLf & "1|Contrôle mensuel|100,00 €|95,000 €|95,00 €|N" & vbLf & vbLf, clait)
        Assert.DoesNotContain("CVO EQUARISSAGE", clait)

        ' Rank 3 is reported as cancelled on standard output and saves no copy, so Imprime finds
        ' no file.
        Assert.Contains("Facture 203 : annulé", run.Sortie)
        Assert.False(run.Imprime(AvisFacture, 3))
        ' The 2013 notice prints the third party, the order reference and a bank account number;
        ' the 2014 notice prints the mandate reference, IBAN and BIC instead.
        If annee = 2013 Then
            Assert.Contains("Tiers : 67111111 (OCT111)", herd)
            Assert.Contains("n° 2014-201 - Titre n° T-201 du 10/03/2014 - Commande", herd)
            Assert.Contains("Compte prélevé : Banque du Ried n" & ChrW(&HFFFD) & " 10011 00022 0000333344 55.", herd)
            Assert.Contains("Compte prélevé : .", clait)
            ' Rank 4 prints in 2013; in 2014 the same invoice is cancelled.
            Assert.True(run.Imprime(AvisFacture, 4))
        Else
            Assert.Contains("Mandat (RUM) : RUM-0001", herd)
            Assert.Contains("Titre T-201 du 10/03/2014", herd)
            Assert.Contains("Compte prélevé : Banque du Ried IBAN : FR76 1001 1000 2200 0033 3344 555 - BIC : BRIEFRPP.", herd)
            ' No SEPA mandate: no SEPA notice.
            Assert.Contains("Facture 204 : annulé", run.Sortie)
        End If
    End Sub

    <Theory>
    <InlineData(2013)>
    <InlineData(2014)>
    Public Sub AvisCotisationImprimeLaFactureDeLaCotisation(annee As Integer)
        Dim run As New Lancement(AvisCotisation, annee, "Editer", "avis.json")

        Assert.True(run.Code = 0, run.Erreurs)
        ' Standard output opens with the run's title, which gains "SEPA" in 2014.
        Assert.StartsWith(If(annee = 2013, "Avis de prélèvement Chambre", "Avis de prélèvement SEPA Chambre"), run.Sortie)
        Dim herd = run.Copie(AvisCotisation, 1)
        Assert.Contains("EARL DES VOSGES (cheptel)" & vbLf & "Lieu-dit Hohrain", herd)
        ' 1,50 × 0,97 = 1,455 and 12 × 1,455 = 17,46; 4 × 19,400 = 77,60.
        Assert.Contains("4|Frais de tenue|20,00 €|19,400 €|77,60 €|R" & vbLf & "12|Cotisation par bovin|1,50 €|1,455 €|17,46 €|N", herd)
        ' With R at 10 % and N at 20 %: 77,60 + 17,46 = 95,06 HT, plus 7,76 and 3,49 of VAT, gives
        ' 106,31.
        Assert.Contains("Total TTC|106,31 €", herd)
        Assert.Contains("CVO EQUARISSAGE ATM 2014 :", herd)
        Assert.Contains("Votre contrôleur laitier : 12 - Jean Martin", run.Copie(AvisCotisation, 2))
        Assert.Contains("Cotisation 3 : annulé", run.Sortie)
        ' Rank 4 prints only in 2013.
        Assert.Equal(annee = 2013, run.Imprime(AvisCotisation, 4))
    End Sub

    <Fact>
    Public Sub RecalculTotauxSommeLesLignesParGroupeDeTva()
        Dim donnees = BaseDonnees.Charger(Path.Combine(AppContext.BaseDirectory, "Donnees", "avis.json"))
        Dim facture = donnees.Factures.First(Function(f) f.IdFacture = 201)

        ' As loaded, Net is zero; totals exist only once RecalculTotaux has run.
        Assert.Equal(0D, facture.Net.Ttc)
        ' It is called twice and the totals must still equal those of one pass, so each call has
        ' to start from zero instead of adding onto the previous result.
        facture.RecalculTotaux()
        facture.RecalculTotaux()

        Assert.Equal({82.45D, 11.64D, 94.09D}, {facture.Net.HT, facture.Net.Tva, facture.Net.Ttc})
        ' The keys come back as 2 then 1, so the dictionary's key order is not the order used for
        ' printing.
        Assert.Equal({2, 1}, facture.GroupesTva.Keys.ToArray())
        Dim groupes = facture.GroupesTva.Values.ToList()
        ' Sort uses the groups' own comparison, which puts N before R, matching the printed VAT
        ' table.
        groupes.Sort()
        Assert.Equal({"N", "R"}, groupes.Select(Function(g) g.CodeTva))
        Assert.Equal({33.95D, 6.79D}, {groupes(0).TotalHT, groupes(0).TotalTva})
        ' Invoice 201 holds the quantity 2,50, while invoice 202 is expected to hold whole
        ' quantities only.
        Assert.True(facture.Articles.NombreElementsContainsDecimales)
        Assert.False(donnees.Factures.First(Function(f) f.IdFacture = 202).Articles.NombreElementsContainsDecimales)
    End Sub

End Class
