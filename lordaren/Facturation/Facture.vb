Imports System.Text.Json.Serialization
Imports GallaTor.Objets.References
Imports Lordaren.Core
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets

Namespace Facturation.Objets

    ''' <summary>
    ''' An invoice ("F") or a direct-debit notice ("P") of a third party, addressed to its own
    ''' billing address.
    ''' </summary>
    Public Class Facture
        Inherits EntiteAdressee

        ''' <summary>
        ''' The key of this invoice; nothing in this class reads it.
        ''' </summary>
        Public Property IdFacture As Integer
        ''' <summary>
        ''' Lier resolves this id into Tiers, so NumeroTiers depends on it.
        ''' </summary>
        Public Property IdTiers As String
        ''' <summary>
        ''' Lier resolves this into ComplementCotisation only when it has a value; Nothing leaves
        ''' that property Nothing.
        ''' </summary>
        Public Property IdCotisation As Integer?
        ''' <summary>
        ''' Lier resolves this into AdhesionPrelevement only when it is not Nothing.
        ''' </summary>
        Public Property IdAdhesion As String
        ''' <summary>
        ''' Read by EstFacture ("F") and EstPrelevement ("P"); any other value makes both False, and
        ''' LibelleNumeroOrdreComplet then says "Facture n° ".
        ''' </summary>
        Public Property TypeFacture As String
        Public Property NumeroOrdre As String
        ''' <summary>
        ''' Nothing or empty both count as having no titre, through HasTitre.
        ''' </summary>
        Public Property NumeroTitre As String
        Public Property DateTitre As Date?
        ''' <summary>The month of dairy recording invoiced, if any.</summary>
        Public Property MoisCL As Date?
        Public Property Annee As Annee
        Public Property DateCreation As Date
        Public Property DateValeur As DateOnly
        Public Property DateLimitePaiement As Date
        Public Property DemandeFacturation As DemandeFacturation
        Public Property Prestation As Prestation
        Public Property Commande As Commande
        Public Property Sepa As SepaMuse
        ''' <summary>The discount for automatic payment, a fraction (0.03 for 3 %).</summary>
        Public Property TauxRemiseFacture As Decimal
        Public Property SecteurCL As String
        Public Property Articles As New ArticleCollection
        ''' <summary>The totals as last calculated; RecalculTotaux sets them from the lines.</summary>
        Public Property Net As New Montant
        ''' <summary>
        ''' Subtracted from Net.Ttc by RestePayer.
        ''' </summary>
        Public Property MontantRegle As Decimal
        ''' <summary>The edition histories, by document: AppelCotisation, AvisPrelevement, LettreAbandonCvo, LettreAnomalie.</summary>
        Public Property Historiques As New Dictionary(Of String, List(Of EditHistoViewFact))

        ''' <summary>
        ''' This and the two properties below are set only by Lier and left out of JSON, so they
        ''' stay Nothing until Lier runs.
        ''' </summary>
        <JsonIgnore>
        Public ReadOnly Property Tiers As Tiers
        <JsonIgnore>
        Public ReadOnly Property ComplementCotisation As Cotisation
        <JsonIgnore>
        Public ReadOnly Property AdhesionPrelevement As AdhesionPrelAuto
        ''' <summary>
        ''' Filled only by RecalculTotaux and empty until it runs.
        ''' </summary>
        Public ReadOnly Property GroupesTva As New GroupeTvaDictionary

        Public ReadOnly Property NumeroTiers As NumeroTiers
            Get
                ' Tiers is Nothing until Lier runs, so reading this earlier throws a
                ' NullReferenceException.
                Return Tiers.NumeroTiers
            End Get
        End Property

#Region " Libellés "

        Public ReadOnly Property EstFacture As Boolean
            Get
                Return TypeFacture = "F"
            End Get
        End Property

        Public ReadOnly Property EstPrelevement As Boolean
            Get
                Return TypeFacture = "P"
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroOrdre As String
            Get
                Return NumeroOrdre
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroOrdreComplet As String
            Get
                ' With NumeroOrdre "123", type "P" gives "Avis de prélèvement n° 123" and any
                ' other type gives "Facture n° 123".
                Return If(EstPrelevement, "Avis de prélèvement n° ", "Facture n° ") & NumeroOrdre
            End Get
        End Property

        Public ReadOnly Property HasTitre As Boolean
            Get
                Return Not String.IsNullOrEmpty(NumeroTitre)
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroTitre As String
            Get
                Return If(NumeroTitre, String.Empty)
            End Get
        End Property

        Public ReadOnly Property LibelleDateTitre As String
            Get
                ' The short date pattern of the current culture.
                Return If(DateTitre.HasValue, DateTitre.Value.ToShortDateString(), String.Empty)
            End Get
        End Property

        Public ReadOnly Property LibelleNumeroTitreComplet As String
            Get
                ' When NumeroTitre is set but DateTitre is not, LibelleDateTitre is empty, so the
                ' text ends with "du ".
                Return If(HasTitre, $"Titre n° {NumeroTitre} du {LibelleDateTitre}", String.Empty)
            End Get
        End Property

        Public ReadOnly Property LibelleAnneeMoisCL As String
            Get
                ' The full month name and the four-digit year, in the current culture.
                Return If(MoisCL.HasValue, MoisCL.Value.ToString("MMMM yyyy"), String.Empty)
            End Get
        End Property

        Public ReadOnly Property CodeCategoriePrestation As String
            Get
                ' Nothing when there is no Prestation.
                Return Prestation?.CodeCategorie
            End Get
        End Property

#End Region

#Region " Montants "

        Public ReadOnly Property HasCvo As Boolean
            Get
                ' False for an invoice with no lines.
                Return Articles.Any(Function(a) a.HasCvo)
            End Get
        End Property

        ''' <summary>The lines subject to the CVO.</summary>
        Public ReadOnly Property CvoTotal As Montant
            Get
                ' Sums the Net of the CVO lines only; with none it returns a Montant of zeros.
                Return Montant.Somme(Articles.Where(Function(a) a.HasCvo))
            End Get
        End Property

        Public ReadOnly Property RestePayer As Decimal
            Get
                ' Uses Net as last set, so it holds only after RecalculTotaux. With Ttc 120.00 and
                ' 50.00 paid, the result is 70.00; it is negative when more was paid than owed.
                Return Net.Ttc - MontantRegle
            End Get
        End Property

        ''' <summary>
        ''' Recalculates Net and the VAT groups from the lines.
        ''' </summary>
        Public Sub RecalculTotaux()
            ' Cleared first so that a second run does not add every line into its group again.
            GroupesTva.Clear()
            For Each article In Articles
                GroupesTva.AddArticle(article)
            Next
            ' Replaces Net with a new Montant instead of adding to the old one.
            Net = Montant.Somme(Articles)
        End Sub

#End Region

#Region " Historiques "

        Public ReadOnly Property EditionAppelCotisation As EditHistoFact
            Get
                ' Each read builds a new EditHistoFact from the stored list.
                Return Historique("AppelCotisation")
            End Get
        End Property

        Public ReadOnly Property EditionAvisPrelevement As EditHistoFact
            Get
                Return Historique("AvisPrelevement")
            End Get
        End Property

        Public ReadOnly Property EditionLettreAbandonCvo As EditHistoFact
            Get
                Return Historique("LettreAbandonCvo")
            End Get
        End Property

        Public ReadOnly Property EditionLettreAnomalie As EditHistoFact
            Get
                Return Historique("LettreAnomalie")
            End Get
        End Property

        ''' <summary>The document's history; Nothing when it was never edited.</summary>
        Private Function Historique(document As String) As EditHistoFact
            Dim vues As List(Of EditHistoViewFact) = Nothing
            ' A missing key and an empty list both give Nothing. EditHistoFact is therefore always
            ' built with at least one entry, so its SuiviInitial and DernierSuivi calls to First
            ' and Last have a follow-up to return.
            If Historiques.TryGetValue(document, vues) AndAlso vues.Count > 0 Then Return New EditHistoFact(vues)
            Return Nothing
        End Function

#End Region

        ''' <summary>
        ''' Resolves the stored ids against the database. Tiers, NumeroTiers, ComplementCotisation
        ''' and AdhesionPrelevement depend on it.
        ''' </summary>
        Friend Sub Lier(donnees As BaseDonnees)
            _Tiers = donnees.TrouverTiers(IdTiers)
            If IdCotisation.HasValue Then _ComplementCotisation = donnees.TrouverCotisation(IdCotisation.Value)
            ' First throws InvalidOperationException when no adhesion has this id.
            If IdAdhesion IsNot Nothing Then _AdhesionPrelevement = donnees.AdhesionsPrelAuto.First(Function(a) a.IdAdhesion = IdAdhesion)
        End Sub

    End Class

End Namespace
