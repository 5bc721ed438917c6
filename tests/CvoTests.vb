Imports System.IO
Imports Lordaren.Core
Imports Lordaren.Facturation.Objets
Imports Xunit

Public Class CvoTests

    Private Const Appel = "Doc_AppelCotisationTransfertDetteCvoFenbeLor"
    Private Const Abandon = "Doc_LettreAbandonCvo"

    <Fact>
    Public Sub CopieAnnuleeDeLAppelListeLesArticlesSelectionnesEtLaPartAtm()
        ' Every copy of this run comes from cvo.json; rank 3 has a sector printed as #ERROR#.
        Dim run As New Lancement(Appel, 2014, "Editer", "cvo.json")

        Assert.True(run.Code = 0, run.Erreurs)
        Dim bovin = run.Copie(Appel, 1)
        Assert.Contains("Cheptel 67500001 - Facture n° 2014-501", bovin)
        ' The call's first edition date, even with its follow-ups stored out of order.
        Assert.Contains("67140 LE HOHWALD" & vbLf & "Le 01/02/2014", bovin)
        ' 141,80 € is the TTC total traced below.
        Assert.Contains("Cotisation Bovins (Forfait) 2014" & vbLf & "Appel de la cotisation bovine 2014 : 141,80 €", bovin)
        ' The unselected article is left out of every table and total.
        Assert.Contains("TVA" & vbLf & "40|Cotisation IPG" & vbLf & "(40 bovins)|2,50 €|100,00 €|R" & vbLf & "2|Boucles|3,25 €|6,50 €|N" & vbLf & "40|CVO équarrissage|0,50 €|20,00 €|N" & vbLf & vbLf, bovin)
        ' The rows are 40 × 2,50 = 100,00 at R, and 2 × 3,25 = 6,50 plus 40 × 0,50 = 20,00 at N;
        ' this gives 26,50 × 20 % = 5,30 and 100,00 × 10 % = 10,00.
        Assert.Contains("Montant TVA" & vbLf & "N|26,50 €|20,00 %|5,30 €" & vbLf & "R|100,00 €|10,00 %|10,00 €" & vbLf & vbLf, bovin)
        ' 100,00 + 6,50 + 20,00 = 126,50 HT, 5,30 + 10,00 = 15,30 VAT, and 126,50 + 15,30 =
        ' 141,80.
        Assert.Contains("Total HT|126,50 €" & vbLf & "Total TVA|15,30 €" & vbLf & "Total TTC|141,80 €", bovin)
        Assert.Contains("CVO EQUARISSAGE ATM 2014 :", bovin)
        Assert.Contains("À régler avant le 31/03/2014 - Bovine 2014 - Facture 2014-501", bovin)

        ' The next invoice starts from clean tables.
        Dim ovin = run.Copie(Appel, 2)
        ' 1,50 × 10,00 = 15,00 and 1,50 × 2,00 = 3,00, both at N, so 18,00 × 20 % = 3,60, with no
        ' R row or R group left over from rank 1.
        Assert.Contains("TVA" & vbLf & "1,50|Cotisation ovine|10,00 €|15,00 €|N" & vbLf & "1,50|CVO équarrissage|2,00 €|3,00 €|N" & vbLf & vbLf, ovin)
        Assert.Contains("Montant TVA" & vbLf & "N|18,00 €|20,00 %|3,60 €" & vbLf & vbLf, ovin)
        Assert.Contains("Cotisation Ovins / Caprins 2014", ovin)
        Assert.Contains("Ovi./Cap. 2014", ovin)

        ' A sector with no known label prints #ERROR# and has no ATM mention.
        Dim inconnue = run.Copie(Appel, 3)
        Assert.Contains("Cotisation #ERROR# 2014" & vbLf & "Appel de la cotisation #ERROR# 2014 : 24,00 €", inconnue)
        Assert.DoesNotContain("CVO EQUARISSAGE", inconnue)
    End Sub

    <Fact>
    Public Sub LettreAbandonCvoReprendLesMontantsEtLesRappels()
        Dim run As New Lancement(Abandon, 2014, "Editer", "cvo.json")

        Assert.True(run.Code = 0, run.Erreurs)
        ' The C.V.O's 20,00 HT at 20 % is 24,00 TTC, and 141,80 − 24,00 = 117,80.
        Dim bovin = run.Copie(Abandon, 1)
        Assert.Contains("Le 01/02/2014, nous vous avons adressé l'appel de votre cotisation bovine 2014," & vbLf &
                        "d'un montant de 141,80 €, dont 20,00 € HT (24,00 € TTC) de C.V.O." & vbLf &
                        "Malgré 2 rappel(s) (01/04/2014, 15/05/2014)", bovin)
        ' The stored net less the CVO lines.
        Assert.Contains("Reste à nous régler, hors C.V.O : 117,80 €." & vbLf & "Merci de nous adresser votre règlement de 117,80 € ; la C.V.O de 24,00 €", bovin)
        Dim ovin = run.Copie(Abandon, 2)
        ' The letter was edited before: its first edition date stays.
        Assert.Contains("WILLER-SUR-THUR" & vbLf & "Le 01/09/2014", ovin)
        ' With no reminder, the count is 0 and the brackets are empty.
        Assert.Contains("Malgré 0 rappel(s) ()", ovin)
        ' The ovine call's 21,60 TTC less its C.V.O of 3,00 × 1,20 = 3,60 leaves 18,00.
        Assert.Contains("Reste à nous régler, hors C.V.O : 18,00 €.", ovin)
        Dim inconnue = run.Copie(Abandon, 3)
        Assert.Contains("cotisation #ERROR# 2014", inconnue)
        Assert.Contains("Malgré 1 rappel(s) (05/04/2014)", inconnue)
        Assert.Contains("Reste à nous régler, hors C.V.O : 24,00 €.", inconnue)
    End Sub

    <Fact>
    Public Sub SeulsLesArticlesSelectionnesComptentEtLesGroupesCumulentParSecteur()
        Dim donnees = BaseDonnees.Charger(Path.Combine(AppContext.BaseDirectory, "Donnees", "cvo.json"))
        Dim cotisation = donnees.Cotisations.First(Function(c) c.IdCotisation = 11)

        ' The cotisation's own totals leave the C.V.O out: 100,00 + 6,50 = 106,50 HT, and 110,00 +
        ' 7,80 = 117,80 TTC at 10 % and 20 %.
        Assert.Equal({106.5D, 117.8D}, {cotisation.TotalHT, cotisation.TotalTtc})
        ' The C.V.O of 20,00 HT, 24,00 TTC, sits in the ATM transfer, so the cotisation's own
        ' CvoTotal is zero.
        Assert.Equal(24D, cotisation.CotisationTransfertAtm.CvoTotal.Ttc)
        Assert.Equal(0D, cotisation.CvoTotal.Ttc)
        Dim groupes As New GroupeTvaDictionary
        ' The ArticlesTous of the cotisation and of its transfer feed one dictionary, so articles
        ' sharing a key are summed across both.
        For Each article In cotisation.ArticlesTous.Values.Concat(cotisation.CotisationTransfertAtm.ArticlesTous.Values)
            groupes.AddArticle(article)
        Next
        ' 41,50 × 20 % = 8,30.
        Assert.Equal({41.5D, 8.3D}, {groupes(1).TotalHT, groupes(1).TotalTva})
        Dim total As New Montant
        ' Add sums HT, Tva and Ttc field by field: 100 + 20 = 120, 20 + 4 = 24 and 120 + 24 = 144.
        total.Add(New Montant With {.HT = 100D, .Tva = 20D, .Ttc = 120D})
        total.Add(New Montant With {.HT = 20D, .Tva = 4D, .Ttc = 24D})
        Assert.Equal({120D, 24D, 144D}, {total.HT, total.Tva, total.Ttc})
        ' The invoice reports the C.V.O that the cotisation's own CvoTotal does not, at the same
        ' 24,00 TTC.
        Dim facture = cotisation.Facture
        Assert.True(facture.HasCvo)
        Assert.Equal(24D, facture.CvoTotal.Ttc)
    End Sub

End Class
