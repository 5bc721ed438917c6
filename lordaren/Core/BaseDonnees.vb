' The product's database is not part of this plug-in: its plainest working form here is one
' JSON data file, loaded once; the business objects and every load or lookup read it.
Imports System.IO
Imports System.Text.Json
Imports System.Text.Json.Serialization
Imports Lordaren.Elevage.Objets.Belterex
Imports Lordaren.Elevage.Objets.References
Imports Lordaren.Elevage.Objets.Statistiques
Imports Lordaren.Facturation.Objets
Imports Lordaren.InterServices.Objets

Namespace Core

    Public NotInheritable Class BaseDonnees

        Private Shared ReadOnly Options As New JsonSerializerOptions With {
            .PropertyNameCaseInsensitive = True,
            .AllowOutOfOrderMetadataProperties = True}

        ''' <summary>The data loaded last.</summary>
        Public Shared ReadOnly Property Courante As BaseDonnees

        Public Property Tiers As New List(Of Tiers)
        Public Property Factures As New List(Of Facture)
        Public Property Cotisations As New List(Of Cotisation)
        Public Property AdhesionsPrelAuto As New List(Of AdhesionPrelAuto)
        Public Property Secteurs As New List(Of Secteur)
        Public Property SecteursTva As New List(Of SecteurTva)
        Public Property CalculsUbe As New List(Of CalculUbe)
        Public Property EquarissagesCommunes As New List(Of EquarissageCommune)
        ''' <summary>The payment delay in days of a reminder, by rank.</summary>
        Public Property DelaisPaiementRappel As New Dictionary(Of Byte, Integer)

        Shared Sub New()
            Options.Converters.Add(New JsonStringEnumConverter())
        End Sub

        Public Shared Function Charger(fichier As String) As BaseDonnees
            Dim donnees = JsonSerializer.Deserialize(Of BaseDonnees)(File.ReadAllText(fichier), Options)
            For Each t In donnees.Tiers
                t.Lier(donnees)
            Next
            For Each a In donnees.AdhesionsPrelAuto
                a.Lier(donnees)
            Next
            For Each c In donnees.Cotisations
                c.Lier(donnees)
            Next
            For Each f In donnees.Factures
                f.Lier(donnees)
            Next
            _Courante = donnees
            Return donnees
        End Function

        ''' <summary>The entities that a document of this entity type is edited for.</summary>
        Public Function Entites(type As Type) As IEnumerable
            If type Is GetType(Facture) Then Return Factures
            If type Is GetType(Cotisation) Then Return Cotisations
            If type Is GetType(Tiers) Then Return Tiers
            If type Is GetType(AdhesionPrelAuto) Then Return AdhesionsPrelAuto
            Throw New ArgumentException($"Aucune donnée de type {type.Name}.", NameOf(type))
        End Function

        Friend Function TrouverTiers(id As String) As Tiers
            Dim trouve = Tiers.FirstOrDefault(Function(t) t.IdTiers = id)
            If trouve Is Nothing Then Throw New InvalidDataException($"Tiers {id} inconnu.")
            Return trouve
        End Function

        Friend Function TrouverCotisation(id As Integer) As Cotisation
            Dim trouvee = Cotisations.FirstOrDefault(Function(c) c.IdCotisation = id)
            If trouvee Is Nothing Then Throw New InvalidDataException($"Cotisation {id} inconnue.")
            Return trouvee
        End Function

    End Class

End Namespace
