Imports Lordaren.Core
Imports Lordaren.Core.Entities
Imports Lordaren.InterServices.Objets
Imports GallaTor.Objets.References

Namespace Elevage.Objets.Belterex

    ''' <summary>
    ''' A herd, as the dairy recording service knows it: a third party whose mailing address
    ''' is the herd's.
    ''' </summary>
    Public Class Cheptel
        Inherits Tiers

        Private _adresseCourrier As Adresse

        ''' <summary>The mailing address; the herd's own address when it has none apart.</summary>
        Public Overrides Property AdresseCourrier As Adresse
            Get
                Return If(_adresseCourrier, Adresse)
            End Get
            Set(value As Adresse)
                _adresseCourrier = value
            End Set
        End Property
    End Class

    ''' <summary>
    ''' A dairy recording sector and its controller, looked up by code in the loaded data.
    ''' </summary>
    Public Class Secteur
        Public Property Code As String
        Public Property NumeroSecteur As String
        Public Property NomControleur As String

        Public Shared Function SecteurExists(code As String) As Boolean
            Return GetSecteur(code) IsNot Nothing
        End Function

        Public Shared Function GetSecteur(code As String) As Secteur
            Return BaseDonnees.Courante.Secteurs.FirstOrDefault(Function(s) s.Code = code)
        End Function
    End Class

End Namespace

Namespace Elevage.Objets.Arsoe

    ''' <summary>
    ''' A herd, as the identification service knows it: the same herd, with its editions.
    ''' </summary>
    Public Class Cheptel
        Inherits Belterex.Cheptel

        Public Property EditionsArsoe As New EditionsArsoeCollection
    End Class

    ''' <summary>
    ''' One edition made for a herd, such as its cattle book (TypeEdition "LivreBovin") of a
    ''' year, the whole calendar year or a part of it.
    ''' </summary>
    Public Class HistoArsoeEdit
        Public Property TypeEdition As String
        Public Property Annee As Integer
        Public Property AnneeComplete As Boolean
        Public Property DateEdition As Date
        Public Property NombrePages As Integer
    End Class

    Public Class EditionsArsoeCollection
        Inherits List(Of HistoArsoeEdit)

        ''' <summary>
        ''' The last cattle book edited for the year, only among those of the whole year when
        ''' anneeComplete is True; Nothing when there is none.
        ''' </summary>
        Public Function GetLastEditionLivreBovin(annee As Annee, anneeComplete As Boolean) As HistoArsoeEdit
            Return Me.Where(Function(h) h.TypeEdition = "LivreBovin" AndAlso annee = h.Annee AndAlso (h.AnneeComplete OrElse Not anneeComplete)) _
                     .OrderBy(Function(h) h.DateEdition).LastOrDefault()
        End Function
    End Class

    ''' <summary>
    ''' A herd's identifier, from its third-party number.
    ''' </summary>
    Public Class IdentifiantCheptel
        Public Sub New(numeroTiers As NumeroTiers)
            Numero = numeroTiers.NumeroDetenteur
        End Sub

        Public ReadOnly Property Numero As String
    End Class

End Namespace

Namespace Elevage.Objets.Statistiques

    ''' <summary>
    ''' A herd's yearly days of presence by category and its UBEs (livestock units).
    ''' </summary>
    Public Class CalculUbe
        Public Property NumeroDetenteur As String
        Public Property Annee As Integer
        Public Property NombreJoursVache As Integer
        Public Property NombreJoursGenisse As Integer
        Public Property NombreJoursMale As Integer
        Public Property UbeVache As Decimal
        Public Property UbeAutresBovins As Decimal

        ''' <summary>The herd's calculation for the year; Nothing when none is loaded.</summary>
        Public Shared Function Load(identifiant As Arsoe.IdentifiantCheptel, annee As Annee) As CalculUbe
            Return BaseDonnees.Courante.CalculsUbe.FirstOrDefault(Function(c) c.NumeroDetenteur = identifiant.Numero AndAlso annee = c.Annee)
        End Function
    End Class

End Namespace

Namespace Elevage.Objets.References

    ''' <summary>
    ''' The rendering establishment that serves a commune over a period.
    ''' </summary>
    Public Class EquarissageCommune
        Public Property Commune As String
        Public Property DateDebut As Date
        Public Property DateFin As Date?
        Public Property NomEtablissementEquarissage As String

        ''' <summary>
        ''' The establishment serving the commune of the herd's own address at the date.
        ''' </summary>
        Public Shared Function Load(identifiant As Arsoe.IdentifiantCheptel, dateRef As Date) As EquarissageCommune
            Dim donnees = BaseDonnees.Courante
            Dim commune = donnees.Tiers.First(Function(t) t.NumeroTiers.NumeroDetenteur = identifiant.Numero).Adresse.Commune
            Dim equarissage = donnees.EquarissagesCommunes.FirstOrDefault(Function(eq) eq.Commune = commune AndAlso eq.DateDebut <= dateRef AndAlso (Not eq.DateFin.HasValue OrElse dateRef <= eq.DateFin.Value))
            If equarissage Is Nothing Then Throw New InvalidOperationException($"Aucun équarrisseur ne dessert la commune {commune} au {dateRef:d}.")
            Return equarissage
        End Function
    End Class

End Namespace
