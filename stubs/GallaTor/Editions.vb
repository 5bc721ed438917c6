' Stand-in for the GallaTor framework (outside code, not part of this project): the edition
' modes, the edition history contracts and the event arguments of a document's write.

Namespace Objets.Editions

    ''' <summary>
    ''' How a document is edited. Each document cancels some modes and, in the modes that
    ''' reprint, reuses the history entry handed in as EditHistoView.
    ''' </summary>
    Public Enum ModeEditionDocument
        Editer
        Reediter
        Visualiser
        Dupliquer
        EditionBrouillonGGF
        EditionRefactoHistorique
        Liste_N_EditionOriginale
        ReeditionOriginale
        SuiviEditionOriginale
        Suivi_N_EditionFacture
    End Enum

    ''' <summary>
    ''' One follow-up of an edition: rank 0 is the first mailing, ranks 1 and up the reminders.
    ''' </summary>
    Public Interface IEditHistoSuivi
        ReadOnly Property DateHeureEdition As Date
        ReadOnly Property Rang As Byte
    End Interface

    ''' <summary>
    ''' A stored history entry, reused by a reprint for its date and rank.
    ''' </summary>
    Public Interface IEditHistoView
        Inherits IEditHistoSuivi
    End Interface

    ''' <summary>
    ''' The entity being written, the open document, the edition mode and, in the modes that
    ''' reprint, the history entry. Cancel: no output. Handled: a handler wrote (or reset) it.
    ''' </summary>
    Public Class DocumentWriteDataEventArgs(Of TEntity, TDocument)
        Inherits EventArgs

        Public Sub New(dataEntity As TEntity, document As TDocument, modeEdition As ModeEditionDocument, editHistoView As IEditHistoView)
            Me.DataEntity = dataEntity
            Me.Document = document
            Me.ModeEdition = modeEdition
            Me.EditHistoView = editHistoView
        End Sub

        Public ReadOnly Property DataEntity As TEntity
        Public ReadOnly Property Document As TDocument
        Public ReadOnly Property ModeEdition As ModeEditionDocument
        Public ReadOnly Property EditHistoView As IEditHistoView
        Public Property Cancel As Boolean
        Public Property Handled As Boolean
    End Class

End Namespace
