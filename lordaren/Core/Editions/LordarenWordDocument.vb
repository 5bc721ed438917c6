Imports System.IO
Imports GallaTor.Objets.Editions
Imports GallaTor.Office.Interop

Namespace Core.Editions

    ''' <summary>
    ''' The settings that the host hands in through its services: the templates folder and the
    ''' folder where printed copies are saved.
    ''' </summary>
    Public NotInheritable Class ParametresEdition
        Public Property DossierModeles As String
        Public Property DossierSortie As String
    End Class

    Public Enum EtatEdition
        Imprime
        Annule
        NonEcrit
    End Enum

    ''' <summary>
    ''' What became of one entity: its printed copies, or why it was not printed.
    ''' </summary>
    Public NotInheritable Class ResultatEdition
        Public Property Entite As Object
        Public Property Etat As EtatEdition
        Public Property Fichiers As New List(Of String)
        Public Property Motif As String
    End Class

    ''' <summary>
    ''' A Word document as the host sees it, whatever its entity type.
    ''' </summary>
    Public MustInherit Class LordarenWordDocument

        ''' <summary>The title in the edition list.</summary>
        Public MustOverride ReadOnly Property Description As String

        Public MustOverride ReadOnly Property TypeEntite As Type

        ''' <summary>
        ''' Writes and prints each entity. In the modes that reprint, historique gives the
        ''' history entry of each entity.
        ''' </summary>
        Public MustOverride Function Editer(entites As IEnumerable, mode As ModeEditionDocument, historique As Func(Of Object, IEditHistoView)) As List(Of ResultatEdition)

    End Class

    ''' <summary>
    ''' The edition engine: loads the template the document names, raises the write of each
    ''' entity on it, prints its copies, then has the document reset before the next entity.
    ''' </summary>
    Public MustInherit Class LordarenWordDocument(Of T)
        Inherits LordarenWordDocument

        Private Shared ReadOnly ModesReedition As ModeEditionDocument() = {
            ModeEditionDocument.EditionRefactoHistorique, ModeEditionDocument.ReeditionOriginale,
            ModeEditionDocument.SuiviEditionOriginale, ModeEditionDocument.Visualiser, ModeEditionDocument.Dupliquer}

        Private ReadOnly _dossierSortie As String

        Protected Sub New(services As IServiceProvider, nombreExemplaires As Integer)
            ArgumentNullException.ThrowIfNull(services)
            Dim parametres = TryCast(services.GetService(GetType(ParametresEdition)), ParametresEdition)
            If parametres Is Nothing Then Throw New InvalidOperationException("Les paramètres d'édition ne sont pas fournis par l'hôte.")
            ModeleDirectory = New DirectoryInfo(parametres.DossierModeles)
            _dossierSortie = parametres.DossierSortie
            Me.NombreExemplaires = nombreExemplaires
        End Sub

        Protected ReadOnly Property ModeleDirectory As DirectoryInfo

        Public ReadOnly Property NombreExemplaires As Integer

        Public Overrides ReadOnly Property TypeEntite As Type
            Get
                Return GetType(T)
            End Get
        End Property

        ''' <summary>
        ''' Presets the template named after the document's class; a document sets its own.
        ''' </summary>
        Protected Overridable Sub OnLoadingDocuments(e As LoadingDocumentsInteropEventArgs)
            e.ModeleFileName = Path.Combine(ModeleDirectory.FullName, Me.GetType().Name & ".doc")
        End Sub

        ''' <summary>
        ''' Writes one entity. The base writes nothing: a document that writes sets Handled.
        ''' </summary>
        Protected Overridable Sub OnDocumentBeginWriteData(e As DocumentWriteDataEventArgs(Of T, WordDocument))
        End Sub

        ''' <summary>
        ''' Clears what was written before the next entity. Left unhandled, the engine opens the
        ''' template afresh.
        ''' </summary>
        Protected Overridable Sub OnDocumentResetWrittenData(e As DocumentWriteDataEventArgs(Of T, WordDocument))
        End Sub

        Public Overrides Function Editer(entites As IEnumerable, mode As ModeEditionDocument, historique As Func(Of Object, IEditHistoView)) As List(Of ResultatEdition)
            Dim chargement As New LoadingDocumentsInteropEventArgs
            OnLoadingDocuments(chargement)
            If Not File.Exists(chargement.ModeleFileName) Then Throw New FileNotFoundException("Modèle introuvable : " & chargement.ModeleFileName, chargement.ModeleFileName)
            Directory.CreateDirectory(_dossierSortie)
            Dim document = WordDocument.Ouvrir(chargement.ModeleFileName)
            Dim resultats As New List(Of ResultatEdition)
            For Each entite As T In entites
                Dim resultat As New ResultatEdition With {.Entite = entite}
                resultats.Add(resultat)
                Dim vue As IEditHistoView = Nothing
                If ModesReedition.Contains(mode) Then
                    If historique IsNot Nothing Then vue = historique(entite)
                    If vue Is Nothing Then
                        resultat.Etat = EtatEdition.NonEcrit
                        resultat.Motif = $"aucune entrée d'historique à rééditer en mode {mode}"
                        Continue For
                    End If
                End If
                Dim ecriture As New DocumentWriteDataEventArgs(Of T, WordDocument)(entite, document, mode, vue)
                OnDocumentBeginWriteData(ecriture)
                If ecriture.Cancel Then
                    resultat.Etat = EtatEdition.Annule
                    resultat.Motif = "annulé par le document"
                ElseIf Not ecriture.Handled Then
                    resultat.Etat = EtatEdition.NonEcrit
                    resultat.Motif = "le document n'a pas écrit les données"
                Else
                    resultat.Etat = EtatEdition.Imprime
                    For exemplaire = 1 To NombreExemplaires
                        Dim fichier = Path.Combine(_dossierSortie, $"{Me.GetType().Name}_{resultats.Count:000}_{exemplaire}.txt")
                        document.Imprimer(fichier)
                        resultat.Fichiers.Add(fichier)
                    Next
                End If
                Dim remise As New DocumentWriteDataEventArgs(Of T, WordDocument)(entite, document, mode, vue)
                OnDocumentResetWrittenData(remise)
                If Not remise.Handled Then document = WordDocument.Ouvrir(chargement.ModeleFileName)
            Next
            Return resultats
        End Function

    End Class

    ''' <summary>
    ''' The base of the documents shared by the départements.
    ''' </summary>
    Public MustInherit Class BaseMultiDepartementWordDocument(Of T)
        Inherits LordarenWordDocument(Of T)

        Protected Sub New(services As IServiceProvider, nombreExemplaires As Integer)
            MyBase.New(services, nombreExemplaires)
        End Sub

    End Class

End Namespace
