Imports Xunit

Public Class RenvoiChequeTests

    Private Const Document = "Doc_Lettre_Renvoi_ChequeFenbeLor"

    <Fact>
    Public Sub ImprimeLaLettreDeChaqueFactureDeLExemple()
        Dim run As New Lancement(Document, 2014, "Editer", "exemple.json")

        Assert.True(run.Code = 0, run.Erreurs)
        Assert.StartsWith("Renvoi chèque - Organisme Valbrume", run.Sortie)
        Dim avecCommande = run.Copie(Document, 1)
        ' Without a mailing address the third party's own address is used, empty lines dropped.
        Assert.Contains("EARL DU MOULIN" & vbLf & "M. Paul Meyer" & vbLf & "3 rue du Moulin" & vbLf & "67600 SELESTAT", avecCommande)
        Assert.Contains("Facture n° 2014-00101 - Tiers 67100200 - Commande CMD-0456 du 20/02/2014", avecCommande)
        Assert.Contains("Saisi le 05/03/2014", avecCommande)
        Assert.Contains("63,00 €", avecCommande)
        Dim sansCommande = run.Copie(Document, 2)
        Assert.Contains("GAEC DES PRES - Courrier" & vbLf & "Mme Anne Klein" & vbLf & "BP 12" & vbLf & "68001 COLMAR CEDEX", sansCommande)
        Assert.Contains("Commande  - ", sansCommande)
        ' The anomaly letter was already edited: its first edition date is kept.
        Assert.Contains("Le 02/05/2014", sansCommande)
        Assert.Contains("148,32 €", sansCommande)
    End Sub

End Class
