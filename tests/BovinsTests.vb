Imports System.IO
Imports Lordaren.Core
Imports Lordaren.Facturation.Objets
Imports Xunit

''' <summary>
''' The letters come from bovins.json; the history checks also read cvo.json and
''' sans-historique.json.
''' </summary>
Public Class BovinsTests

    ''' <summary>
    ''' Each document name is also the prefix of its saved copies.
    ''' </summary>
    Private Const Lettre = "Doc_Lettre_Cotis_Bovine_FenbeLor"
    Private Const Rappel = "Doc_Lettre_Cotis_Bovine_FenbeLor_Rappel"
    Private Const SansAvis = "Doc_Lettre_Cotis_Bovine_SansAvisPrel_FenbeLor"
    ''' <summary>
    ''' U+FFFD, the Unicode replacement character, appears in the copies in place of some accented
    ''' letters, so the expected strings are built with this field.
    ''' </summary>
    Private Shared ReadOnly R As String = ChrW(&HFFFD)

    ''' <summary>The letter of the year for the four contributions; the third herd has no UBE data.</summary>
    Private Shared Function LettreDeLAnnee(annee As Integer) As Lancement
        ' Every Lettre test goes through this helper, so these checks hold for 2013, 2014 and 2015
        ' alike.
        Dim run As New Lancement(Lettre, annee, "Editer", "bovins.json")
        Assert.True(run.Code = 0, run.Erreurs)
        ' Rank 3 fails its C.V.O load, yet the run still ends with code 0: the contribution is
        ' reported as not written, and the reason goes to standard error.
        Assert.Contains("Cotisation 3 : non écrit", run.Sortie)
        Assert.Contains("Erreur chargement C.V.O : Aucune donn" & R & "e C.V.O d" & R & "taill" & R & "e n'a pu " & R & "tre charg" & R & "e pour le cheptel 67600003.", run.Erreurs)
        Dim premiere = run.Copie(Lettre, 1)
        Assert.Contains("Cheptel 67600001" & vbLf & "EARL DU KOCHERSBERG (courrier)" & vbLf & "BP 01", premiere)
        ' The percentages are out of the 40 notified movements (30 + 10); the 2 purchases stay
        ' outside that base.
        Assert.Contains("Mouvements notifiés : 30 sur papier (75 %), 10 par internet (25 %) + 2 achats", premiere)
        ' The averages equal the day counts over 365,25, so 14 610 / 365,25 = 40,00, 7 305 /
        ' 365,25 = 20,00 and 1 461 / 365,25 = 4,00; 40,00 cows give 40,00 UBE, and 40,00 + 14,40 =
        ' 54,40.
        Assert.Contains("Jours de présence : vaches 14 610, génisses 7 305, mâles 1 461" & vbLf &
                        "Effectifs moyens : vaches 40,00, génisses 20,00, mâles 4,00" & vbLf &
                        "UBE : vaches 40,00, autres bovins 14,40, total 54,40", premiere)
        ' The run is returned so that each year's test can check its own paragraphs on it.
        Return run
    End Function

    <Fact>
    Public Sub Lettre2013()
        Dim run = LettreDeLAnnee(2013)

        Dim premiere = run.Copie(Lettre, 1)
        ' The full-year book of the year before, the exceptional discount, then three numbered enclosures from 3.
        Assert.StartsWith("Env.Ret. - LB 2013 (pg: 6)" & vbLf, premiere)
        ' The reduction is 24,00 € HT in 2013, against 12,00 € HT in the 2014 letter.
        Assert.Contains("exceptionnellement de la r" & R & "duction de cotisation qui repr" & R & "sente 24,00 € HT", premiere)
        Assert.Contains(vbLf & "3." & vbTab & "Votre livre des bovins", premiere)
        Assert.Contains(vbLf & "4." & vbTab & "Un nouveau mode de paiement", premiere)
        ' Enclosure 4's deadline is a fixed date, the same whatever day the test runs.
        Assert.Contains("avant le 24/03/2014. Vous recevrez", premiere)
        Assert.Contains(vbLf & "5." & vbTab & "La liste des boucles", premiere)
        Assert.Contains("Dans l" & R & "attente de la r" & R & "ception de votre cotisation et restant " & ChrW(&HE0) & " votre", premiere)
        ' Rank 2 is herd 68600002 (see the 2015 test); it gets the not-registered paragraph and a
        ' phone number of its own.
        Dim hautRhin = run.Copie(Lettre, 2)
        Assert.Contains("N'" & R & "tant pas inscrit", hautRhin)
        Assert.Contains("contacter au 01.02.03.04.08", hautRhin)
        Assert.Contains(vbLf & "Restant à votre disposition", hautRhin)
        ' Rank 3 wrote no copy and ranks are not renumbered, so the next herd is still read at
        ' rank 4.
        Dim adherent = run.Copie(Lettre, 4)
        ' A part-year book is not the year's book; an active agreement of the herd turns the offer.
        Assert.DoesNotContain("LB 2013", adherent)
        ' Here the reduction is 16,00 € HT and is worded as one the herd already has, unlike rank
        ' 1's exceptional 24,00 € HT.
        Assert.Contains("vous b" & R & "n" & R & "ficiez de la r" & R & "duction de cotisation qui repr" & R & "sente 16,00 € HT", adherent)
        ' Enclosure numbers follow the blocks each herd gets, so the payment offer is number 3
        ' here.
        Assert.Contains(vbLf & "3." & vbTab & "Payer cette cotisation par pr" & R & "l" & R & "vement automatique, c'est encore possible !", adherent)
    End Sub

    <Fact>
    Public Sub Lettre2014()
        Dim run = LettreDeLAnnee(2014)

        Dim premiere = run.Copie(Lettre, 1)
        ' In 2014 the reduction drops to 12,00 € HT, and the dashboard of the year before becomes
        ' enclosure 2.
        Assert.Contains("qui repr" & R & "sente 12,00 € HT", premiere)
        Assert.Contains(vbLf & "2." & vbTab & "Votre tableau de bord I.P.G pour l" & R & "ann" & R & "e 2013.", premiere)
        ' The tag list stays enclosure 5 in both years.
        Assert.Contains(vbLf & "5." & vbTab & "La liste des boucles", premiere)
        Dim hautRhin = run.Copie(Lettre, 2)
        ' Reminded contributions get no dashboard; a farmer without notification gets the leaflet.
        Assert.StartsWith("Info. Internet" & vbLf, hautRhin)
        Assert.DoesNotContain("tableau de bord", hautRhin)
        ' For rank 4 in 2014, the payment offer is enclosure 2.
        Assert.Contains(vbLf & "2." & vbTab & "Payer cette cotisation", run.Copie(Lettre, 4))
    End Sub

    <Fact>
    Public Sub Lettre2015EtSesModes()
        Dim run = LettreDeLAnnee(2015)

        ' The 2015 dashboard refers to 2014, one year behind the letter.
        Assert.Contains(vbLf & "2." & vbTab & "Votre tableau de bord I.P.G pour l" & R & "ann" & R & "e 2014.", run.Copie(Lettre, 4))
        Assert.DoesNotContain("Service I.P.G", run.Copie(Lettre, 1))
        ' A herd with no mailing address apart gets its letter at its own address.
        Assert.Contains("Cheptel 68600002" & vbLf & "GAEC DU SUNDGAU" & vbLf & "Ferme Sundgau", run.Copie(Lettre, 2))
        ' A draft run reports no "imprimé" status on standard output.
        Dim brouillon As New Lancement(Lettre, 2015, "EditionBrouillonGGF", "bovins.json")
        Assert.DoesNotContain("imprimé", brouillon.Sortie)
        ' The extra "0" is passed to Main after the six standard arguments; the copy is dated
        ' 16/02/2014 from the history, not from today.
        Dim refacto As New Lancement(Lettre, 2015, "EditionRefactoHistorique", "bovins.json", "0")
        Assert.Contains("Le 16/02/2014 ", refacto.Copie(Lettre, 2))
    End Sub

    <Fact>
    Public Sub RappelAuRangSuivantAvecLesEnvoisPrecedents()
        ' Each reminder comes one rank after the follow-ups already stored: rank 1 of the run gets
        ' RAPPEL 1er, and rank 2 gets RAPPEL 2ème.
        Dim run As New Lancement(Rappel, 2014, "Editer", "bovins.json")

        Assert.True(run.Code = 0, run.Erreurs)
        ' Today is read once because the deadlines count from the run day: 15 days at the first
        ' rank and 10 at the second.
        Dim aujourdhui = Date.Now
        Dim premier = run.Copie(Rappel, 1)
        Assert.Contains("RAPPEL 1er - Cotisation bovine 2014", premier)
        ' With no earlier reminder, the list of sendings ends at the initial call.
        Assert.Contains("envoyé le 15/02/2014." & vbLf, premier)
        Assert.Contains("250,00 € reste due. Merci de la régler avant le " & aujourdhui.AddDays(15).ToString("dd/MM/yyyy"), premier)
        Dim deuxieme = run.Copie(Rappel, 2)
        Assert.Contains("RAPPEL 2" & R & "me", deuxieme)
        Assert.Contains("envoyé le 16/02/2014 suivi d'un rappel le 20/04/2014." & vbLf, deuxieme)
        ' What is left to pay, and the delay of the second rank.
        Assert.Contains("130,00 € reste due. Merci de la régler avant le " & aujourdhui.AddDays(10).ToString("dd/MM/yyyy"), deuxieme)
        ' Two earlier reminders are joined by "et".
        Assert.Contains("suivi d'un rappel le 22/04/2014 et le 30/05/2014.", run.Copie(Rappel, 4))
    End Sub

    <Fact>
    Public Sub RappelReeditePuisAnnuleOuEnErreur()
        ' With argument "1", rank 2 is reprinted as stored; its first rank and its date 20/04/2014
        ' come from that entry.
        Dim reedition As New Lancement(Rappel, 2015, "SuiviEditionOriginale", "bovins.json", "1")
        Dim reedite = reedition.Copie(Rappel, 2)
        ' The stored entry's rank and date: the list stops before it, the deadline counts from it.
        Assert.Contains("RAPPEL 1er", reedite)
        Assert.Contains("Le 20/04/2014", reedite)
        Assert.Contains("envoyé le 16/02/2014." & vbLf, reedite)
        ' 20/04/2014 + 15 days, the first-rank delay, gives 05/05/2014.
        Assert.Contains("avant le 05/05/2014." & vbLf & "Passé le 05/05/2014,", reedite)
        ' Rank 1 has no history entry to reissue, so it is skipped and the reason goes to standard
        ' output.
        Assert.Contains("Cotisation 1 : non écrit (aucune entrée d'historique", reedition.Sortie)

        Dim liste As New Lancement(Rappel, 2013, "Liste_N_EditionOriginale", "bovins.json")
        Assert.DoesNotContain("imprimé", liste.Sortie)
        Dim sansHistorique As New Lancement(Rappel, 2013, "Editer", "sans-historique.json")
        ' Exit code 1: with no history for invoice 609 the run stops, and the message goes to
        ' standard error.
        Assert.Equal(1, sansHistorique.Code)
        Assert.Contains("trouv" & R & " pour la facture ID=609.", sansHistorique.Erreurs)
    End Sub

    <Fact>
    Public Sub RangEtDelaiDesRappelsViennentDesDonnees()
        Dim donnees = BaseDonnees.Charger(Path.Combine(AppContext.BaseDirectory, "Donnees", "cvo.json"))
        ' The last follow-up of invoice 501 has rank 2, and the initial one was edited on
        ' 01/02/2014 at 9:00.
        Dim historique = donnees.Factures.First(Function(f) f.IdFacture = 501).EditionAppelCotisation
        Assert.Equal(CByte(2), historique.DernierSuivi.Rang)
        Assert.Equal(New Date(2014, 2, 1, 9, 0, 0), historique.SuiviInitial.DateHeureEdition)

        ' The delays checked next are expected from bovins.json, so this load has to come before
        ' the shared DonneDelaiPaiementRappel calls.
        BaseDonnees.Charger(Path.Combine(AppContext.BaseDirectory, "Donnees", "bovins.json"))
        ' Rank 2 gives 10 days, the same delay as the second-rank deadline above; rank 4 has no
        ' delay and throws InvalidOperationException.
        Assert.Equal(10, Cotisation.DonneDelaiPaiementRappel(2))
        Assert.Throws(Of InvalidOperationException)(Function() Cotisation.DonneDelaiPaiementRappel(4))
    End Sub

    <Fact>
    Public Sub LettreSansAvisPourLesCotisationsPrelevees()
        Dim run As New Lancement(SansAvis, 2014, "Editer", "bovins.json")

        Assert.True(run.Code = 0, run.Erreurs)
        ' Of the four cotisations, only rank 2 gets this letter.
        Assert.Equal({False, True, False, False}, Enumerable.Range(1, 4).Select(Function(n) run.Imprime(SansAvis, n)))
        Dim lettre = run.Copie(SansAvis, 2)
        Assert.StartsWith("Info. Internet" & vbLf, lettre)
        ' Haut-Rhin (68): the reorganisation block, then the notification block.
        Assert.Contains(vbLf & "2." & vbTab & "Une information concernant la r" & R & "organisation", lettre)
        Assert.Contains(vbLf & "3." & vbTab & "Une information concernant la notification", lettre)
        Assert.Contains("Service I.P.G : 03.00.00.00.00", lettre)
        ' The original reissue with "0" keeps the history date 16/02/2014.
        Assert.Contains("Le 16/02/2014 ", New Lancement(SansAvis, 2014, "ReeditionOriginale", "bovins.json", "0").Copie(SansAvis, 2))
        ' An original list edition of an invoice with a title, and follow-ups, print nothing.
        Assert.DoesNotContain("imprimé", New Lancement(SansAvis, 2014, "Liste_N_EditionOriginale", "bovins.json").Sortie)
        Assert.DoesNotContain("imprimé", New Lancement(SansAvis, 2014, "Suivi_N_EditionFacture", "bovins.json").Sortie)
    End Sub

End Class
