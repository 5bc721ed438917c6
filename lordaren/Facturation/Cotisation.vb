Imports System.Globalization
Imports System.Text.Json.Serialization
Imports GallaTor.Objets.References
Imports Lordaren.Core
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets

Namespace Facturation.Objets

    ''' <summary>
    ''' A type of contribution: its species, its sub-type ("FOIP" for a flat rate) and the
    ''' least share of electronic notifications that earns the discount, a percentage.
    ''' </summary>
    Public Class TypeCotisation
        Public Property Espece As EspeceReference
        Public Property CodeSousTypeCotisation As String
        Public Property TauxMinRemiseNotifElectronique As Decimal
    End Class

    ''' <summary>
    ''' A third party's yearly livestock contribution, invoiced by its Facture.
    ''' </summary>
    Public Class Cotisation

        Public Property IdCotisation As Integer
        Public Property IdFacture As Integer?
        Public Property IdTiers As String
        Public Property IdCotisationTransfertAtm As Integer?
        Public Property Annee As Annee
        Public Property TypeCotisation As TypeCotisation
        ''' <summary>"F" for an invoice, "P" for a direct debit.</summary>
        Public Property TypeFacture As String
        Public Property DateCreation As Date
        Public Property CodeOrganisme As String
        Public Property ArticlesTous As New Dictionary(Of Integer, CotisationArticle)

        ' Bovins
        Public Property NombreBovins As Integer
        Public Property NombreMouvementPapier As Integer
        Public Property NombreMouvementElectronique As Integer
        Public Property NombreMouvementIgnore As Integer
        Public Property AdherantNotificationElectronique As Boolean
        Public Property AvecRemiseNotifElectronique As Boolean
        Public Property AvecFactBouclesN10 As Boolean
        Public Property AvecFactBouclesR2Elec As Boolean

        ' Ovins / caprins
        Public Property NombreDocumentCirculationOC As Integer
        Public Property AvecForfaitCvoOC As Boolean
        ''' <summary>The year of the last census, Nothing when none was sent.</summary>
        Public Property AnneeRecensementOC As Annee
        Public Property OvinsLaitReproducteurs As Integer
        Public Property OvinsViandeReproducteurs As Integer
        Public Property OvinsEngraissesAnneePassee As Integer
        Public Property UbeOvinsReproducteurs As Decimal
        Public Property UbeOvinsEngraissement As Decimal
        Public Property CaprinsLaitReproducteurs As Integer
        Public Property CaprinsViandeReproducteurs As Integer
        Public Property CaprinsEngraissesAnneePassee As Integer
        Public Property UbeCaprinsReproducteurs As Decimal
        Public Property UbeCaprinsEngraissement As Decimal

        <JsonIgnore>
        Public ReadOnly Property Facture As Facture
        <JsonIgnore>
        Public ReadOnly Property Tiers As Tiers
        <JsonIgnore>
        Public ReadOnly Property CotisationTransfertAtm As Cotisation

        Public ReadOnly Property NumeroTiers As NumeroTiers
            Get
                Return Tiers.NumeroTiers
            End Get
        End Property

        Public ReadOnly Property EstPrelevement As Boolean
            Get
                Return TypeFacture = "P"
            End Get
        End Property

        ''' <summary>The editions of the contribution's call and its reminders.</summary>
        Public ReadOnly Property Editions As IEnumerable(Of EditHistoViewFact)
            Get
                Dim historique = Facture?.EditionAppelCotisation
                Return If(historique Is Nothing, Enumerable.Empty(Of EditHistoViewFact)(), historique.EditHistoViewCollection)
            End Get
        End Property

#Region " Montants "

        Private ReadOnly Property ArticlesSelectionnes As IEnumerable(Of CotisationArticle)
            Get
                Return ArticlesTous.Values.Where(Function(a) a.Selectionne)
            End Get
        End Property

        Public ReadOnly Property TotalHT As Decimal
            Get
                Return ArticlesSelectionnes.Sum(Function(a) a.Net.HT)
            End Get
        End Property

        Public ReadOnly Property TotalTtc As Decimal
            Get
                Return ArticlesSelectionnes.Sum(Function(a) a.Net.Ttc)
            End Get
        End Property

        ''' <summary>The selected lines subject to the CVO.</summary>
        Public ReadOnly Property CvoTotal As Montant
            Get
                Return Montant.Somme(ArticlesSelectionnes.Where(Function(a) a.HasCvo))
            End Get
        End Property

#End Region

#Region " Notifications "

        ''' <summary>The share of movements notified electronically, a fraction; ignored purchases left out.</summary>
        Public ReadOnly Property TauxMouvementElectronique As Decimal
            Get
                Dim total = NombreMouvementPapier + NombreMouvementElectronique
                Return If(total = 0, 0D, CDec(NombreMouvementElectronique) / total)
            End Get
        End Property

        Public ReadOnly Property LibelleTauxMouvementElectronique As String
            Get
                Return TauxMouvementElectronique.ToString("P0", CultureInfo.CurrentCulture)
            End Get
        End Property

        Public ReadOnly Property LibelleTauxMouvementPapier As String
            Get
                Dim total = NombreMouvementPapier + NombreMouvementElectronique
                Return If(total = 0, 0D, CDec(NombreMouvementPapier) / total).ToString("P0", CultureInfo.CurrentCulture)
            End Get
        End Property

#End Region

#Region " Ovins / caprins "

        Public ReadOnly Property TotalOvinsReproducteurs As Integer
            Get
                Return OvinsLaitReproducteurs + OvinsViandeReproducteurs
            End Get
        End Property

        Public ReadOnly Property UbeTotalOvins As Decimal
            Get
                Return UbeOvinsReproducteurs + UbeOvinsEngraissement
            End Get
        End Property

        Public ReadOnly Property TotalCaprinsReproducteurs As Integer
            Get
                Return CaprinsLaitReproducteurs + CaprinsViandeReproducteurs
            End Get
        End Property

        Public ReadOnly Property UbeTotalCaprins As Decimal
            Get
                Return UbeCaprinsReproducteurs + UbeCaprinsEngraissement
            End Get
        End Property

#End Region

        ''' <summary>
        ''' The payment delay in days given by a reminder of this rank, from the loaded data.
        ''' </summary>
        Public Shared Function DonneDelaiPaiementRappel(rang As Byte) As Integer
            Dim delai As Integer
            If Not BaseDonnees.Courante.DelaisPaiementRappel.TryGetValue(rang, delai) Then Throw New InvalidOperationException($"Aucun délai de paiement pour un rappel de rang {rang}.")
            Return delai
        End Function

        Friend Sub Lier(donnees As BaseDonnees)
            _Tiers = donnees.TrouverTiers(IdTiers)
            If IdFacture.HasValue Then _Facture = donnees.Factures.First(Function(f) f.IdFacture = IdFacture.Value)
            If IdCotisationTransfertAtm.HasValue Then _CotisationTransfertAtm = donnees.TrouverCotisation(IdCotisationTransfertAtm.Value)
        End Sub

    End Class

End Namespace
