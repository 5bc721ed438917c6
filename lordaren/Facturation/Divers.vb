Imports System.Text.Json.Serialization
Imports Lordaren.Core
Imports Lordaren.InterServices.Objets

Namespace Facturation.Objets

    Public Class Commande
        Public Property NumeroCommande As String
        Public Property DateCommande As Date

        Public ReadOnly Property LibelleNumeroCommandeComplet As String
            Get
                Return $"{NumeroCommande} du {DateCommande:d}"
            End Get
        End Property
    End Class

    Public Class Prestation
        Public Property LibellePrestationForPrint As String
        Public Property CodeCategorie As String
    End Class

    Public Class DemandeFacturation
        ''' <summary>The debit or settlement date.</summary>
        Public Property DateReglement As Date
    End Class

    Public Enum TypeInitSepa
        Creation
        Basculement
    End Enum

    ''' <summary>
    ''' The SEPA mandate of an invoice: created as such, or switched over from a national
    ''' direct-debit agreement; IsFirst for its first collection.
    ''' </summary>
    Public Class SepaMuse
        Public Property ReferenceUniqueMandat As String
        Public Property NomBanque As String
        Public Property Iban As String
        Public Property Bic As String
        Public Property TypeInitialisationSepa As TypeInitSepa
        Public Property IsFirst As Boolean
    End Class

    ''' <summary>
    ''' A third party's automatic direct-debit agreement with one organisation.
    ''' </summary>
    Public Class AdhesionPrelAuto
        Public Property IdAdhesion As String
        Public Property IdTiers As String
        Public Property NomBanque As String
        Public Property RibComplet As String
        Public Property Iban As String
        Public Property Bic As String
        Public Property EstActif As Boolean
        Public Property CodeOrganisme As String
        Public Property NumeroDetenteur As String

        <JsonIgnore>
        Public ReadOnly Property Tiers As Tiers

        ''' <summary>The IBAN in groups of four: FR76 3000 ...</summary>
        Public ReadOnly Property IbanFormatted As String
            Get
                Dim iban = Me.Iban.Replace(" ", "")
                Return String.Join(" ", Enumerable.Range(0, (iban.Length + 3) \ 4).Select(Function(i) iban.Substring(i * 4, Math.Min(4, iban.Length - i * 4))))
            End Get
        End Property

        Friend Sub Lier(donnees As BaseDonnees)
            _Tiers = donnees.TrouverTiers(IdTiers)
        End Sub
    End Class

    Public Class AdhesionPrelAutoCollection
        Inherits List(Of AdhesionPrelAuto)

        ''' <summary>The third party's agreements, active or not.</summary>
        Public Shared Function Load(tiers As Tiers) As AdhesionPrelAutoCollection
            Dim adhesions As New AdhesionPrelAutoCollection
            adhesions.AddRange(BaseDonnees.Courante.AdhesionsPrelAuto.Where(Function(a) a.Tiers Is tiers))
            Return adhesions
        End Function
    End Class

End Namespace
