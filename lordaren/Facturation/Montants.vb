Imports Lordaren.Core

Namespace Facturation.Objets

    ''' <summary>
    ''' An amount before tax, its VAT and its total with tax.
    ''' </summary>
    Public Class Montant
        Public Property HT As Decimal
        Public Property Tva As Decimal
        Public Property Ttc As Decimal

        ''' <summary>Adds an amount: HT 100.00 and 20.00 give HT 120.00.</summary>
        Public Sub Add(montant As Montant)
            HT += montant.HT
            Tva += montant.Tva
            Ttc += montant.Ttc
        End Sub

        ''' <summary>The sum of the lines' Net.</summary>
        Public Shared Function Somme(articles As IEnumerable(Of Article)) As Montant
            Dim total As New Montant
            For Each article In articles
                total.Add(article.Net)
            Next
            Return total
        End Function
    End Class

    ''' <summary>
    ''' A VAT sector of the tariff: its code and its rate, a fraction (0.2 for 20 %).
    ''' </summary>
    Public Class SecteurTva
        Public Property Id As Integer
        Public Property CodeTva As String
        Public Property TauxTva As Decimal

        Friend Shared Function Trouver(id As Integer) As SecteurTva
            Dim secteur = BaseDonnees.Courante.SecteursTva.FirstOrDefault(Function(s) s.Id = id)
            If secteur Is Nothing Then Throw New InvalidOperationException($"Secteur de TVA {id} inconnu.")
            Return secteur
        End Function
    End Class

    ''' <summary>
    ''' An invoice line: a quantity of a tariff article at a unit price before tax, whose VAT
    ''' comes from the article's VAT sector.
    ''' </summary>
    Public Class Article
        Public Property NombreElement As Decimal
        Public Property Observations As String
        Public Property TarifArticleLibelle As String
        Public Property TarifArticleCodeIdSecteurTva As Integer
        Public Property MontantUnitBrutHT As Decimal
        ''' <summary>The unit price charged, after any discount.</summary>
        Public Property MontantUnitTotalHT As Decimal
        Public Property HasCvo As Boolean

        Public ReadOnly Property TarifArticleCodeTva As String
            Get
                Return SecteurTva.Trouver(TarifArticleCodeIdSecteurTva).CodeTva
            End Get
        End Property

        ''' <summary>Quantity times unit price, and its VAT, each rounded to the cent.</summary>
        Public ReadOnly Property Net As Montant
            Get
                Dim ht = Math.Round(NombreElement * MontantUnitTotalHT, 2, MidpointRounding.AwayFromZero)
                Dim tva = Math.Round(ht * SecteurTva.Trouver(TarifArticleCodeIdSecteurTva).TauxTva, 2, MidpointRounding.AwayFromZero)
                Return New Montant With {.HT = ht, .Tva = tva, .Ttc = ht + tva}
            End Get
        End Property
    End Class

    ''' <summary>
    ''' A contribution line; only a selected line is charged.
    ''' </summary>
    Public Class CotisationArticle
        Inherits Article

        Public Property Selectionne As Boolean

        Public Property TarifArticleMontantUnitHT As Decimal
            Get
                Return MontantUnitTotalHT
            End Get
            Set(value As Decimal)
                MontantUnitTotalHT = value
            End Set
        End Property
    End Class

    Public Class ArticleCollection
        Inherits List(Of Article)

        ''' <summary>True when a quantity has decimals, so the whole column prints with two.</summary>
        Public ReadOnly Property NombreElementsContainsDecimales As Boolean
            Get
                Return Me.Any(Function(a) a.NombreElement <> Decimal.Truncate(a.NombreElement))
            End Get
        End Property
    End Class

    ''' <summary>
    ''' The lines of one VAT sector: code, rate and totals.
    ''' </summary>
    Public Class GroupeTva
        Implements IComparable(Of GroupeTva)

        Public Sub New(secteur As SecteurTva)
            CodeTva = secteur.CodeTva
            TauxTva = secteur.TauxTva
        End Sub

        Public ReadOnly Property CodeTva As String
        Public ReadOnly Property TauxTva As Decimal
        Public ReadOnly Property TotalHT As Decimal
        Public ReadOnly Property TotalTva As Decimal

        Friend Sub Ajouter(net As Montant)
            _TotalHT += net.HT
            _TotalTva += net.Tva
        End Sub

        ''' <summary>Groups sort by VAT code.</summary>
        Public Function CompareTo(other As GroupeTva) As Integer Implements IComparable(Of GroupeTva).CompareTo
            Return String.CompareOrdinal(CodeTva, other.CodeTva)
        End Function
    End Class

    ''' <summary>
    ''' The VAT groups of a set of lines, keyed by VAT sector id.
    ''' </summary>
    Public Class GroupeTvaDictionary
        Inherits Dictionary(Of Integer, GroupeTva)

        Public Sub AddArticle(article As Article)
            Dim groupe As GroupeTva = Nothing
            If Not TryGetValue(article.TarifArticleCodeIdSecteurTva, groupe) Then
                groupe = New GroupeTva(SecteurTva.Trouver(article.TarifArticleCodeIdSecteurTva))
                Add(article.TarifArticleCodeIdSecteurTva, groupe)
            End If
            groupe.Ajouter(article.Net)
        End Sub
    End Class

End Namespace
