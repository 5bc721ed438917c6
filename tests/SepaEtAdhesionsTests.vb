Imports Xunit

Public Class SepaEtAdhesionsTests

    Private Const Basculement = "Doc_LettreBasculementSEPA"
    Private Const Demarrage = "Doc_LettreDemarrageSEPA"
    Private Shared ReadOnly R As String = ChrW(&HFFFD)

    <Fact>
    Public Sub LettreBasculementPourUnBasculementPremierPrelevementAvantLaFinDe2014()
        Dim run As New Lancement(Basculement, 2014, "Editer", "sepa.json")

        Assert.True(run.Code = 0, run.Erreurs)
        Dim herd = run.Copie(Basculement, 1)
        ' The letter goes to the herd's mailing address and carries the fixed date 20/10/2014, not
        ' the run day.
        Assert.Contains("GAEC DE LA PLAINE (cheptel)" & vbLf & "BP 4" & vbLf & "67151 ERSTEIN CEDEX" & vbLf & "Le 20/10/2014", herd)
        Assert.Contains("Cheptel 67400001 - Code OCT401" & vbLf & "Référence unique de mandat : RUM-301", herd)
        ' The value date on the cut-off itself still gets the switch-over letter.
        Assert.Contains("Mme Julie Haas", run.Copie(Basculement, 6))
        ' Of the six invoices, only 1 and 6 get the switch-over letter.
        Assert.Equal({True, False, False, False, False, True}, Enumerable.Range(1, 6).Select(Function(n) run.Imprime(Basculement, n)))
    End Sub

    <Fact>
    Public Sub LettreDemarragePourUnPremierPrelevementApresLaFinDe2014OuUneCreation()
        Dim run As New Lancement(Demarrage, 2014, "Editer", "sepa.json")

        Assert.True(run.Code = 0, run.Erreurs)
        ' Standard output opens with the title; its é is read as U+FFFD, the Unicode replacement
        ' character held in R.
        Assert.StartsWith("Lettre d'information - D" & R & "marrage SEPA (TELBEVAN Elevage)", run.Sortie)
        ' Rank 2's letter goes to the person's own address.
        Assert.Contains("M. Marc Roth" & vbLf & "2 rue Haute" & vbLf & "67140 BARR", run.Copie(Demarrage, 2))
        Assert.Contains("Cheptel 67400003 - Code OCT403" & vbLf & "Référence unique de mandat : RUM-303", run.Copie(Demarrage, 3))
        ' Only ranks 2 and 3 get the start-up letter.
        Assert.Equal({False, True, True, False, False, False}, Enumerable.Range(1, 6).Select(Function(n) run.Imprime(Demarrage, n)))
    End Sub

    <Fact>
    Public Sub UnPremierPrelevementRecoitUneSeuleDesDeuxLettres()
        Dim bascule As New Lancement(Basculement, 2014, "Editer", "sepa.json")
        Dim demarre As New Lancement(Demarrage, 2014, "Editer", "sepa.json")

        ' Invoices 301, 302, 303 and 306 are first collections; 304 is not, 305 has no SEPA record.
        For Each numero In {1, 2, 3, 6}
            ' Xor requires exactly one of the two letters to be saved for each first collection;
            ' the message names the rank that fails.
            Assert.True(bascule.Imprime(Basculement, numero) Xor demarre.Imprime(Demarrage, numero), $"facture n° {numero}")
        Next
        For Each numero In {4, 5}
            ' Neither letter is saved for 304 or 305.
            Assert.False(bascule.Imprime(Basculement, numero) OrElse demarre.Imprime(Demarrage, numero))
        Next
    End Sub

    <Theory>
    <InlineData(2013)>
    <InlineData(2014)>
    Public Sub AvenantPourLeTitulaireActuelEleveur(annee As Integer)
        Const Avenant = "Doc_AvenantPrelevementAutoFenbeLor"
        Dim run As New Lancement(Avenant, annee, "Editer", "sepa.json")

        Assert.True(run.Code = 0, run.Erreurs)
        ' 2014 runs add " SEPA" to both the title and the letter heading; 2013 runs add nothing.
        Dim sepa = If(annee = 2013, "", " SEPA")
        Assert.StartsWith("Avenant " & R & " l'adh" & R & "sion au pr" & R & "l" & R & "vement automatique" & sepa & " (CARA Elevage)" & vbLf, run.Sortie)
        Dim eleveur = run.Copie(Avenant, 1)
        Assert.StartsWith("CARA Elevage - AVENANT À L'ADHÉSION AU PRÉLÈVEMENT AUTOMATIQUE" & sepa & vbLf, eleveur)
        ' The billing address, the number, the bank and the IBAN in groups of four.
        Assert.Contains("M. Marc Roth - Facturation" & vbLf & "Mairie annexe" & vbLf & "2 rue Haute" & vbLf & "67140 BARR", eleveur)
        ' The IBAN is printed in groups of four, with a last group of three.
        Assert.Contains("Banque : Banque de Barr" & vbLf & "RIB : 10011 00022 0000111122 33" & vbLf & "IBAN : FR76 1001 1000 2200 0011 1122 333" & vbLf & "BIC : BBARFRPP", eleveur)
        ' The herd's account is now held by a farmer: the letter is hers.
        Dim repris = run.Copie(Avenant, 2)
        ' A blank line separates the herd number from the holder's name.
        Assert.Contains("Cheptel 67400003" & vbLf & vbLf & "Mme Julie Haas", repris)
        Assert.Contains("Banque : Crédit de la Plaine", repris)
        ' For this document, adhesion AP3 is cancelled and leaves no copy.
        Assert.Contains("Adhésion AP3 : annulé", run.Sortie)
    End Sub

    <Theory>
    <InlineData("Doc_Info_AdhesionPrelevementAuto", "Adhérer au prélèvement automatique", "Tiers L4 : imprimé")>
    <InlineData("Doc_Info_AvenantPrelevementAuto", "Modifier votre prélèvement automatique", "Adhésion AP3 : imprimé")>
    Public Sub NoticeImprimeeTelleQuelleSelonLAnnee(document As String, texte As String, derniere As String)
        Dim nationale As New Lancement(document, 2013, "Editer", "sepa.json")
        ' The same notice is run for 2013 and for 2014; only the 2014 run mentions SEPA.
        Dim sepa As New Lancement(document, 2014, "Editer", "sepa.json")

        Assert.True(nationale.Code = 0 AndAlso sepa.Code = 0, nationale.Erreurs & sepa.Erreurs)
        Assert.DoesNotContain("SEPA", nationale.Sortie)
        Assert.Contains("automatique SEPA (TELBEVAN Elevage)", sepa.Sortie)
        ' The last status line checked differs by document: a third party for the adhesion notice,
        ' AP3 for the amendment notice.
        Assert.Contains(derniere, sepa.Sortie)
        Assert.Contains(texte & " : remplissez", nationale.Copie(document, 1))
        ' The 2013 check reads the copy at rank 1 and the 2014 check reads the one at rank 2.
        Assert.Contains(texte & " SEPA : remplissez", sepa.Copie(document, 2))
    End Sub

End Class
