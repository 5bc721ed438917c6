Imports GallaTor.Objets.Editions

Namespace Facturation.Objets

    ''' <summary>
    ''' One edition of a document for an invoice: rank 0 the first mailing, ranks 1 and up the
    ''' reminders.
    ''' </summary>
    Public Class EditHistoSuiviFact
        Implements IEditHistoSuivi

        Public Property Rang As Byte Implements IEditHistoSuivi.Rang
        Public Property DateHeureEdition As Date Implements IEditHistoSuivi.DateHeureEdition
    End Class

    ''' <summary>
    ''' A follow-up as the history view shows it, with the code of the model printed.
    ''' </summary>
    Public Class EditHistoViewFact
        Inherits EditHistoSuiviFact
        Implements IEditHistoView

        Public Property CodeModele As Integer
    End Class

    Public Class EditHistoSuiviFactCollection
        Inherits List(Of EditHistoSuiviFact)

        ''' <summary>A collection of the follow-ups, in the order given.</summary>
        Public Shared Function NewInstance(suivis As IEnumerable(Of EditHistoSuiviFact)) As EditHistoSuiviFactCollection
            Dim collection As New EditHistoSuiviFactCollection
            collection.AddRange(suivis)
            Return collection
        End Function
    End Class

    ''' <summary>
    ''' The edition history of one document for an invoice: its follow-ups.
    ''' </summary>
    Public Class EditHistoFact

        Public Sub New(vues As IEnumerable(Of EditHistoViewFact))
            EditHistoViewCollection = vues.ToList()
            Suivis = EditHistoSuiviFactCollection.NewInstance(EditHistoViewCollection)
        End Sub

        Public ReadOnly Property EditHistoViewCollection As List(Of EditHistoViewFact)
        Public ReadOnly Property Suivis As EditHistoSuiviFactCollection

        Public ReadOnly Property SuiviInitial As EditHistoSuiviFact
            Get
                Return Suivis.OrderBy(Function(s) s.Rang).First()
            End Get
        End Property

        Public ReadOnly Property DernierSuivi As EditHistoSuiviFact
            Get
                Return Suivis.OrderBy(Function(s) s.Rang).Last()
            End Get
        End Property

    End Class

End Namespace
