Imports System.Text.Json.Serialization
Imports Lordaren.Core
Imports Lordaren.Core.Entities

Namespace InterServices.Objets

    ''' <summary>
    ''' A third party: a farmer, or a herd (Cheptel). Its own address is the one it is known by.
    ''' </summary>
    <JsonDerivedType(GetType(Elevage.Objets.Arsoe.Cheptel), "Cheptel")>
    Public Class Tiers
        Inherits EntiteAdressee

        Private _adresseFacturation As Adresse

        Public Property IdTiers As String
        Public Property NumeroTiers As NumeroTiers
        Public Property CodeOctagri As String
        ''' <summary>The mailing address, Nothing when the third party has none.</summary>
        Public Overridable Property AdresseCourrier As Adresse
        Public Property IdTiersActuel As String

        ''' <summary>The billing address; its own address when it has none apart.</summary>
        Public Property AdresseFacturation As Adresse
            Get
                Return If(_adresseFacturation, Adresse)
            End Get
            Set(value As Adresse)
                _adresseFacturation = value
            End Set
        End Property

        ''' <summary>The account's current holder; itself unless the account changed hands.</summary>
        <JsonIgnore>
        Public ReadOnly Property TiersActuel As Tiers

        Public ReadOnly Property FormattedNumeroTiers As String
            Get
                Return NumeroTiers.ToString()
            End Get
        End Property

        Friend Sub Lier(donnees As BaseDonnees)
            _TiersActuel = If(IdTiersActuel Is Nothing, Me, donnees.TrouverTiers(IdTiersActuel))
        End Sub

    End Class

End Namespace
