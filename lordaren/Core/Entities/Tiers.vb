Imports GallaTor.Domain.Entities
Imports GallaTor.Objets.References

Namespace Core.Entities

    Public Enum TypeTiersEnum
        Eleveur
        Cheptel
        BovinLait
        CheptelElevage
    End Enum

    ''' <summary>
    ''' A third party's number: its type and its holder number, whose first two digits are the
    ''' département (67123456 is in the Bas-Rhin).
    ''' </summary>
    Public Class NumeroTiers
        Public Property TypeTiers As TypeTiersEnum
        Public Property NumeroDetenteur As String

        Public Function ToDepartement() As Departement
            Return CType(Integer.Parse(NumeroDetenteur.Substring(0, 2)), Departement)
        End Function

        Public Overrides Function ToString() As String
            Return NumeroDetenteur
        End Function
    End Class

    ''' <summary>
    ''' A postal address: the addressee, an identity line, three address lines, postcode and
    ''' commune.
    ''' </summary>
    Public Class Adresse
        Implements IAdresse

        Public Property Destinataire1 As String Implements IAdresse.Destinataire1
        Public Property LigneIdentite As String
        Public Property Ligne1 As String
        Public Property Ligne2 As String
        Public Property Ligne3 As String
        Public Property CodePostal As String
        Public Property Commune As String

        Public ReadOnly Property AdresseSeuleFormatted As String Implements IAdresse.AdresseSeuleFormatted
            Get
                Return String.Join(vbCrLf, LigneIdentite, Ligne1, Ligne2, Ligne3)
            End Get
        End Property

        Public ReadOnly Property CodePostalCommune As String Implements IAdresse.CodePostalCommune
            Get
                Return CodePostal & " " & Commune
            End Get
        End Property
    End Class

    ''' <summary>
    ''' An entity known by its own address, which it gives as its IAdresse.
    ''' </summary>
    Public MustInherit Class EntiteAdressee
        Implements IAdresse

        Public Property Adresse As Adresse

        Public ReadOnly Property Destinataire1 As String Implements IAdresse.Destinataire1
            Get
                Return Adresse.Destinataire1
            End Get
        End Property

        Public ReadOnly Property AdresseSeuleFormatted As String Implements IAdresse.AdresseSeuleFormatted
            Get
                Return Adresse.AdresseSeuleFormatted
            End Get
        End Property

        Public ReadOnly Property CodePostalCommune As String Implements IAdresse.CodePostalCommune
            Get
                Return Adresse.CodePostalCommune
            End Get
        End Property
    End Class

End Namespace
