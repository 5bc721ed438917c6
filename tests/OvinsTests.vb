Imports Xunit

''' <summary>
''' Letters and reminders are run on ovins.json; a missing history is checked on
''' sans-historique.json.
''' </summary>
Public Class OvinsTests

    Private Const Lettre = "Doc_Lettre_Cotis_OvineCaprine_FenbeLor"
    Private Const Rappel = "Doc_Lettre_Cotis_OvineCaprine_FenbeLor_Rappel"

    <Theory>
    <InlineData(2013)>
    <InlineData(2014)>
    <InlineData(2015)>
    Public Sub LettreSelonLeRecensement(annee As Integer)
        Dim run As New Lancement(Lettre, annee, "Editer", "ovins.json")

        Assert.True(run.Code = 0, run.Erreurs)
        ' Standard output opens with the run's title, which includes the year.
        Assert.StartsWith($"Lettre - Appel Cotisation Ovine/Caprine - Année {annee}", run.Sortie)
        Dim forfait = run.Copie(Lettre, 1)
        ' Rank 1 has no census, so its C.V.O is a flat amount: 3,00 € HT before 2015 and 5,00 € HT
        ' in 2015.
        Assert.Contains("aucun recensement ne nous a été transmis pour votre cheptel. Votre C.V.O Equarissage est par conséquent basée sur un forfait de " &
                        If(annee = 2015, "5,00", "3,00") & " € HT.", forfait)
        ' The due date stays 30/04/2014 whatever the year of the run.
        Assert.Contains($"l’appel de cotisation ovine/caprine pour l’année {annee} à régler avant le 30/04/2014, avec 1 document(s)", forfait)
        Dim recense = run.Copie(Lettre, 2)
        Assert.Contains($"l'avis de prélèvement de votre cotisation ovine/caprine {annee}, dont la somme sera prélevée sur votre compte le 05/05/2014", recense)
        Assert.Contains("correspond à l'année 2013. Le calcul du nombre d'UBE à partir de ce recensement est détaillé ci-dessous.", recense)
        ' The expected figures give 0,15 UBE per breeding animal and 0,03 per fattened one: 50 ×
        ' 0,15 = 7,50 and 50 × 0,03 = 1,50, total 9,00; 10 × 0,15 = 1,50 and 5 × 0,03 = 0,15,
        ' total 1,65.
        Assert.Contains("Ovins : reproducteurs lait 20, viande 30, total 50 (7,50 UBE) ; engraissés 50 (1,50 UBE) ; total 9,00 UBE" & vbLf &
                        "Caprins : reproducteurs lait 10, viande 0, total 10 (1,50 UBE) ; engraissés 5 (0,15 UBE) ; total 1,65 UBE", recense)
        ' A flat rate with a census: only 2015 lets the census alone decide.
        Dim forfaitRecense = run.Copie(Lettre, 3)
        ' Rank 3 has a flat rate and a 2012 census; before 2015 the letter explains why that
        ' census is set aside.
        Assert.Contains("correspond à l'année 2012. " & If(annee = 2015, "Le calcul du nombre d'UBE", "Cependant, ce recensement ne comportant ni reproducteurs"), forfaitRecense)
        Select Case annee
            Case 2013
                ' In 2013 the copy carries the herd line with its name and commune.
                Assert.Contains("Cheptel 68700002 - CHEVRERIE DE THANN - 68800 THANN", recense)
            Case 2015
                ' The establishment serving the herd's commune today.
                Assert.StartsWith("Equarrissage du Haut-Rhin" & vbLf, recense)
                Assert.StartsWith("Equarrissage de la Bruche" & vbLf, forfaitRecense)
        End Select
    End Sub

    <Fact>
    Public Sub LettreVisualiseeALaDateDeLHistoriqueEtReediteeAnnulee()
        ' With argument "0", rank 3 is dated from its history entry, 03/03/2014.
        Dim visualisation As New Lancement(Lettre, 2014, "Visualiser", "ovins.json", "0")
        Assert.Contains("Le 03/03/2014 ", visualisation.Copie(Lettre, 3))
        Dim reedition As New Lancement(Lettre, 2014, "Reediter", "ovins.json")
        Assert.True(reedition.Code = 0, reedition.Erreurs)
        ' A Reediter run of the letter prints nothing, unlike the Reediter run of the reminder
        ' below.
        Assert.DoesNotContain("imprimé", reedition.Sortie)
    End Sub

    <Fact>
    Public Sub RappelAuRangSuivantOuDuplique()
        Dim run As New Lancement(Rappel, 2014, "Reediter", "ovins.json")

        Assert.True(run.Code = 0, run.Erreurs)
        Dim premier = run.Copie(Rappel, 1)
        Assert.Contains("RAPPEL 1er - Cotisation ovine/caprine 2014", premier)
        Assert.Contains("envoyé le 01/03/2014." & vbLf, premier)
        ' The first ovine reminder gives 20 days from today, against 15 for the bovine one.
        Assert.Contains("avant le " & Date.Now.AddDays(20).ToString("dd/MM/yyyy"), premier)
        Dim deuxieme = run.Copie(Rappel, 2)
        Assert.Contains("RAPPEL 2ème", deuxieme)
        ' 48,50 € is what is still due on rank 2.
        Assert.Contains("envoyé le 02/03/2014 suivi d'un rappel le 10/05/2014." & vbLf & "Sauf erreur de notre part, la somme de 48,50 € reste due.", deuxieme)

        ' Dupliquer with "1" reprints rank 2's stored reminder: first rank, dated 10/05/2014, and
        ' 10/05/2014 + 20 days = 30/05/2014.
        Dim duplicata = New Lancement(Rappel, 2015, "Dupliquer", "ovins.json", "1").Copie(Rappel, 2)
        Assert.Contains("RAPPEL 1er", duplicata)
        Assert.Contains("Le 10/05/2014" & vbLf, duplicata)
        Assert.Contains("envoyé le 02/03/2014." & vbLf, duplicata)
        Assert.Contains("avant le 30/05/2014.", duplicata)
    End Sub

    <Fact>
    Public Sub RappelAnnuleEnEditionEtEnErreurSansHistorique()
        ' In 2013 an Editer run prints no reminder.
        Assert.DoesNotContain("imprimé", New Lancement(Rappel, 2013, "Editer", "ovins.json").Sortie)
        Dim sansHistorique As New Lancement(Rappel, 2013, "Reediter", "sans-historique.json")
        ' Exit code 1: the missing history stops the run, and the message goes to standard error.
        Assert.Equal(1, sansHistorique.Code)
        Assert.Contains("Aucun historique d'édition n'a été trouvé pour la facture ID=609.", sansHistorique.Erreurs)
    End Sub

End Class
